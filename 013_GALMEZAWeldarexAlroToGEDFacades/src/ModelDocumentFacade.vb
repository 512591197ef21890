Option Strict Off
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades

''' <summary>
''' Facade for document models. The generic base class gets its DAL through OnGetDal below.
''' </summary>
Public Class ModelDocumentFacade
    Inherits GALMEZA.Weldarex.AlroTo.Commun.Facades.Facades(Of GED.DAL.IModelDocumentDAL, GED.ModelDocument)
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Gets the specific DAL object for this entity.
    ''' </summary>
    ''' <remarks>This allow to have a specific DAL for a given entity and still keep the Facade class as generic as possible.</remarks>
    Public Overrides ReadOnly Property OnGetDal(ByVal session As Commun.DAL.DALSession) As Commun.DAL.IBaseDal(Of GED.ModelDocument)
        Get
            ' "ModelDocument" must match the DAL registration key. CType throws
            ' InvalidCastException if the DAL found does not implement IModelDocumentDAL, and
            ' it passes Nothing through as Nothing.
            Return CType(DALFactory.GetDAL(session, "ModelDocument"), GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL)
        End Get
    End Property
End Class
