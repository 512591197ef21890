Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form
    ''' <summary>
    ''' Gives the generic facade a dynamic form link DAL taken from the session and adds a lookup of
    ''' the template linked to an object.
    ''' </summary>
    Public Class DynamicFormLinkFacade
        Inherits Facades(Of IDynamicFormLinkDAL, DynamicFormLink)

        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of DynamicFormLink)
            Get
                ' The factory result is cast so that only a DAL implementing IDynamicFormLinkDAL
                ' passes; any other object throws InvalidCastException here.
                Return CType(DALFactory.GetDAL(session, "DynamicFormLink"), IDynamicFormLinkDAL)
            End Get
        End Property

        ''' <summary>
        ''' Returns the template ID the DAL links to idObject; DAL exceptions reach the caller
        ''' unwrapped.
        ''' </summary>
        Public Function GetIDTemplate(ByVal idObject As Int64, objSession As DALSession) As Int64
            ' The cast is needed because GetIDTemplate is declared on IDynamicFormLinkDAL.
            Return CType(CreateDal(objSession), IDynamicFormLinkDAL).GetIDTemplate(idObject)
        End Function
    End Class
End Namespace
