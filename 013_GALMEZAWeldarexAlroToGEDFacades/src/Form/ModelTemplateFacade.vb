' Gives access to ModelTemplate records: the indexed property picks the DAL by the key
' "ModelTemplate", and the two query methods forward their arguments unchanged to a DAL for the
' given session. Each obtains that DAL through the inherited CreateDal, casts it to
' IModelTemplateDAL and returns whatever it returns, with no checks or logging in the facade.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Newtonsoft.Json

Namespace Form
    Public Class ModelTemplateFacade
        Inherits Facades(Of IModelTemplateDAL, ModelTemplate)

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' Gets the specific dal for the current facade
        ''' </summary>
        ''' <value>The proper IModelTemplateDAL</value>
        ''' <returns>The proper IModelTemplateDAL</returns>
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of ModelTemplate)
            Get
                Return CType(DALFactory.GetDAL(session, "ModelTemplate"), IModelTemplateDAL)
            End Get

        End Property

        ''' <summary>
        ''' Recuperation des modeles par type et Convention
        ''' </summary>
        Public Function GetAllByTypeTemplate(listTypeTemplate As List(Of TemplateTypeEnum), idConvention As Int64, objSession As DALSession) As SortableBindingList(Of ModelTemplate)
            ' The cast exposes the IModelTemplateDAL query; the template type list and convention
            ' id pass through as given, so how they filter the templates is decided by the DAL.
            Return CType(CreateDal(objSession), IModelTemplateDAL).GetAllByTypeTemplate(listTypeTemplate, idConvention)
        End Function


        Public Function ModelExists(ByVal idObject As Int64, objSession As DALSession) As Boolean
            ' Hands the object id to the DAL and returns its Boolean answer directly; an exception
            ' from the DAL reaches the caller unwrapped.
            Return CType(CreateDal(objSession), IModelTemplateDAL).ModelExists(idObject)
        End Function
    End Class
End Namespace
