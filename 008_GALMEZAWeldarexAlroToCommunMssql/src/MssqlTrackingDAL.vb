' Records user sessions in the User_LogTime table. LogIN inserts one row per login with the user,
' user type, session id, user GUID and the current time. LogOUT deletes the rows that match a user
' and GUID pair. Both methods run on the inherited Session connection, join the caller's
' transaction when there is one, and otherwise open and settle their own.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient

Public Class MssqlTrackingDAL
    Inherits BaseDAL
    Implements ITrackingDAL

    ''' <summary>
    ''' The {0} placeholder receives the method name, and the caught exception's message is appended
    ''' after the colon. For example, a LogOUT failure gives "...execute the 'LogOUT' command..."
    ''' followed by that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#Region "Private Fields"

    'Tracking Insert
    Private Const INSERER_LOGTIME As String = "INSERT INTO User_LogTime (userid, LoginTime, usertype, sessionid,userguid) " & _
                                              "VALUES (@userid, @logintime, @usertype, @sessionid, @userguid) SET @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' Removes every row for the user and GUID pair, so several logins recorded with the same pair
    ''' are all cleared at once.
    ''' </summary>
    Private Const DETRUIRE_LOGTIME As String = "Delete User_LogTime where userid = @userid and userguid = @userguid"


    Private Shared m_logger As Logger = LoggingManager.GetLogger()


#End Region

#Region "Constructeurs"

#End Region

#Region "Méthodes Act"


    Public Sub LogIN(ByVal userID As String, ByVal userType As String, ByVal sessionID As String, ByVal userGUID As String) Implements ITrackingDAL.LogIN
        Dim isInternalTransaction As Boolean
        Dim theCmd As SqlCommand = Nothing
        ' Commit and rollback below happen only when this method opened the transaction itself.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInternalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            theCmd = New SqlCommand()
            theCmd.CommandType = CommandType.Text
            theCmd.CommandText = INSERER_LOGTIME
            theCmd.Connection = Me.Session.Connection

            Me.Session.BindToTransaction(theCmd)

            MssqlCommun.AddParamToCommand(theCmd, "userid", SqlDbType.NVarChar, userID)
            ' The login time is Now on the machine running this code, not on the database server.
            MssqlCommun.AddParamToCommand(theCmd, "logintime", SqlDbType.DateTime, Now)
            MssqlCommun.AddParamToCommand(theCmd, "usertype", SqlDbType.NVarChar, userType)
            MssqlCommun.AddParamToCommand(theCmd, "sessionid", SqlDbType.NVarChar, sessionID)
            MssqlCommun.AddParamToCommand(theCmd, "userguid", SqlDbType.NVarChar, userGUID)
            ' The row identity comes back through this output parameter, which the SET @Id =
            ' SCOPE_IDENTITY() in INSERER_LOGTIME fills.
            Dim idOutputParam As New SqlParameter("@Id", SqlDbType.BigInt)
            idOutputParam.Direction = ParameterDirection.Output
            theCmd.Parameters.Add(idOutputParam)
            theCmd.ExecuteNonQuery()
            Dim id As Long = CLng(idOutputParam.Value)

            If isInternalTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rollback happens before logging and wrapping, so a transaction this method opened is
            ' never left pending when the DALException propagates.
            If isInternalTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.[Error]("Erreur à l'exécution de la fonction 'LogIN'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "LogIN") & ex.Message, ex)
        Finally
            If theCmd IsNot Nothing Then
                theCmd.Dispose()
            End If
        End Try


    End Sub
    Public Sub LogOUT(ByVal userID As String, ByVal userGUID As String) Implements ITrackingDAL.LogOUT

        ' With no userID, the method returns without starting a transaction or sending any
        ' command.
        If userID IsNot Nothing Then
            Dim isInternalTransaction As Boolean
            Dim theCmd As SqlCommand = Nothing
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isInternalTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try
                theCmd = New SqlCommand()
                theCmd.CommandType = CommandType.Text
                theCmd.CommandText = DETRUIRE_LOGTIME
                theCmd.Connection = Me.Session.Connection

                Me.Session.BindToTransaction(theCmd)

                MssqlCommun.AddParamToCommand(theCmd, "userid", SqlDbType.NVarChar, userID)
                MssqlCommun.AddParamToCommand(theCmd, "userguid", SqlDbType.NVarChar, userGUID)
                ' If no row matches the pair, the delete affects nothing and no error is raised.
                theCmd.ExecuteNonQuery()

                If isInternalTransaction Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isInternalTransaction Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.[Error]("Erreur à l'exécution de la fonction 'LogOUT'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "LogOUT") & ex.Message, ex)
            Finally
                If theCmd IsNot Nothing Then
                    theCmd.Dispose()
                End If
            End Try
        End If
    End Sub
#End Region

End Class
