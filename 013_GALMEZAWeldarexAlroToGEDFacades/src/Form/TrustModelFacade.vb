' Handles TrustModel persistence: the indexed property resolves the DAL through the factory with
' the key "trustmodel". Save checks its three required arguments, copies the convention's ID onto
' the entity and stores it through the session's DAL. Any exception raised inside Save, its own
' argument checks included, is logged and rethrown as a DALException, so a caller catching
' DALException sees every failure of this method.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form
    Public Class TrustModelFacade
        Inherits Facades(Of ITrustModelDAL, TrustModel)

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' Gets the specific dal for the current facade
        ''' </summary>
        ''' <value>The proper ITrustModelDAL</value>
        ''' <returns>The proper ITrustModelDAL</returns>
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of TrustModel)
            Get
                Return CType(DALFactory.GetDAL(session, "trustmodel"), ITrustModelDAL)
            End Get

        End Property
        ''' <summary>
        ''' Save a TrustModel
        ''' </summary>
        ''' <param name="entity"></param>
        ''' <param name="convention"></param>
        ''' <param name="user"></param>
        ''' <param name="session"></param>
        ''' <exception cref="ArgumentNullException"></exception>
        ''' <exception cref="DALException"></exception>
        Public Overloads Sub Save(entity As TrustModel, convention As Convention, user As AlrotoPrincipal, session As DALSession)
            ' Because the null checks sit inside the Try, an ArgumentNullException thrown here is
            ' caught below and reaches the caller as the inner exception of a DALException.
            Try
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If

                If convention Is Nothing Then
                    Throw New ArgumentNullException("convention")
                End If

                If user Is Nothing Then
                    Throw New ArgumentNullException("user")
                End If

                If entity.Id = Nothing Then
                    entity.Id = Nothing
                End If

                ' The convention argument replaces any IdConvention already on the entity, so the
                ' record is saved under the passed convention.
                entity.IdConvention = convention.ID
                CreateDal(session).Save(entity)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Save'", ex)
                ' For example, an inner failure with message "timeout" yields "...execute the
                ' 'Save' command on the facade class : timeout", with the original exception kept
                ' as InnerException.
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            End Try
        End Sub
    End Class
End Namespace
