' Supplies the facade for ModelDynamicControl entities, whose only logic of its own is choosing
' the data access object: the indexed property passes the caller's session and the key
' "ModelDynamicControl" to the DAL factory. It returns the result typed as the specific DAL
' interface.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form
    Public Class ModelDynamicControlFacade
        Inherits Facades(Of IModelDynamicControlDAL, ModelDynamicControl)

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' Gets the specific dal for the current facade
        ''' </summary>
        ''' <value>The proper IModelDynamicControlDAL</value>
        ''' <returns>The proper IModelDynamicControlDAL</returns>
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of ModelDynamicControl)
            Get
                ' The factory result must implement IModelDynamicControlDAL, otherwise CType
                ' raises InvalidCastException here.
                Return CType(DALFactory.GetDAL(session, "ModelDynamicControl"), IModelDynamicControlDAL)
            End Get

        End Property
    End Class
End Namespace
