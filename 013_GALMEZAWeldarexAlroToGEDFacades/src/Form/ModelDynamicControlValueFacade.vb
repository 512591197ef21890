' Supplies the facade for ModelDynamicControlValue entities. Its one override resolves the data
' access object for a given session by the key "ModelDynamicControlValue" and returns it as the
' IModelDynamicControlValueDAL interface.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Newtonsoft.Json
Namespace Form
    Public Class ModelDynamicControlValueFacade
        Inherits Facades(Of IModelDynamicControlValueDAL, ModelDynamicControlValue)

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' Gets the specific dal for the current facade
        ''' </summary>
        ''' <value>The proper IModelDynamicControlValueDAL</value>
        ''' <returns>The proper IModelDynamicControlValueDAL</returns>
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of ModelDynamicControlValue)
            Get
                ' Because the property is Default, callers can read it as facade(session); a
                ' factory result that does not implement IModelDynamicControlValueDAL makes CType
                ' throw InvalidCastException.
                Return CType(DALFactory.GetDAL(session, "ModelDynamicControlValue"), IModelDynamicControlValueDAL)
            End Get

        End Property


    End Class
End Namespace
