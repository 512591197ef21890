' Records and looks up multi-factor login times for each pair of user ID and GUID in the Oracle
' table User_LogTimeMFA. The insert and delete methods open a session transaction and commit it
' themselves only when none is active; otherwise they join the caller's transaction. The two read
' methods only bind to whatever transaction exists. Both readers share one row-mapping helper that
' expects the columns in the order ID, IDUSAGER, LOGINTIMEMFA, USERGUID, the same order as the
' SELECT text. Every failure is logged through the shared logger and rethrown as DALException,
' carrying the method name and the inner message.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Classe d'accès à données permettant de persister un UserLogTimeMFA
''' </summary>
''' <remarks></remarks>
Public Class OracleUserLogTimeMFADAL
    Inherits OracleObjetDAL
    Implements IUserLogTimeMFADAL


#Region " Class Declaration "

    ''' <summary>
    ''' String.Format puts the failing method's name in {0}, and each catch block appends the inner
    ''' exception's message after this text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute " & _
                                    "the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' The column order must match CreateObjetUserLogTimeMFAFromDataReader, which reads by position
    ''' 0 to 3.
    ''' </summary>
    Private Const SQLFETCHUSERLOGTIMEMFA As String = "SELECT ID, IDUSAGER, LOGINTIMEMFA, USERGUID FROM User_LogTimeMFA"

    ''' <summary>
    ''' Shared by every instance of the class, so all operations here log through one logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' Créer une nouvelle instance de la classe <see cref="OracleUserLogTimeMFADAL"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

#End Region

#Region "Méthodes"


    ''' <summary>
    ''' Inserts one row for each call, even if a row for the same user and GUID already exists. The
    ''' ID column is left out of the INSERT, so its value is not set by this code.
    ''' </summary>
    Public Sub SaveUserLogTimeMFA(ByVal userId As Long, ByVal userGUID As String, ByVal dateLogIn As Date) Implements IUserLogTimeMFADAL.SaveUserLogTimeMFA
        ' The command is created before the transaction check so that the Finally block can always
        ' dispose it.
        Dim cmd As New OracleCommand
        Dim transactionStartedHere As Boolean
        ' The transaction is owned only if this method opens it. That flag decides whether the
        ' commit and rollback below happen here or are left to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            ' The placeholder names match the names passed to AddParamToCommand on the following
            ' lines.
            cmd.CommandText = "INSERT INTO User_LogTimeMFA (IDUSAGER, LOGINTIMEMFA, USERGUID) VALUES (:IDUSAGER, :LOGINTIMEMFA, :USERGUID)"
            AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, userId)
            ' The value is sent as an Oracle DATE, which holds date and time down to whole
            ' seconds; fractional seconds in dateLogIn are not kept.
            AddParamToCommand(cmd, "LOGINTIMEMFA", OracleDbType.Date, dateLogIn)
            AddParamToCommand(cmd, "USERGUID", OracleDbType.Varchar2, userGUID)
            cmd.ExecuteNonQuery()
            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transactionStartedHere Then
                ' Rolls back only a transaction opened here, so a caller's transaction stays open
                ' for the caller to handle.
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserLogTimeMFA'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserLogTimeMFA") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row matching both the user ID and the GUID. When no row matches, the statement
    ''' affects nothing and no error is raised.
    ''' </summary>
    Public Sub DeleteUserLogTimeMFA(ByVal userId As Long, userGUID As String) Implements IUserLogTimeMFADAL.DeleteUserLogTimeMFA
        Dim cmd As New OracleCommand
        Dim transactionStartedHere As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            ' Both conditions are required, so the other GUIDs of the same user are kept.
            cmd.CommandText = "DELETE FROM User_LogTimeMFA WHERE IDUSAGER = :IDUSAGER AND USERGUID = :USERGUID"
            AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, userId)
            AddParamToCommand(cmd, "USERGUID", OracleDbType.Varchar2, userGUID)
            cmd.ExecuteNonQuery()
            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUserLogTimeMFA'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUserLogTimeMFA") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Permet de récupérer tous les UserLogTimeMFA de la source de données
    ''' </summary>
    ''' <returns>Liste des UserLogTimeMFA stockés dans la source de données</returns>
    ''' <remarks></remarks>
    Public Function GetUserLogTimeMFAList() As UserLogTimeMFAList Implements IUserLogTimeMFADAL.GetUserLogTimeMFAList
        ' The list starts empty and is returned empty when the table has no rows.
        Dim list As New UserLogTimeMFAList
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        ' Reads run in the session's current transaction, if there is one, without opening a
        ' transaction of their own.
        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUSERLOGTIMEMFA

        Try
            reader = cmd.ExecuteReader

            ' Each row is mapped and added in the order the reader returns them; the query has no
            ' ORDER BY.
            While reader.Read = True
                list.Add(CreateObjetUserLogTimeMFAFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTimeMFAList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeMFAList") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            ' The reader is closed only if it was opened and is still open.
            If (reader IsNot Nothing) AndAlso (reader.IsClosed = False) Then reader.Close()
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Récupère dans la souce de données un UserLogTimeMFA défini grâce à l'usager et au guid passés en paramètre
    ''' </summary>
    ''' <param name="userId">Id de l'usager</param>
    ''' <param name="userGUID">Identifiant du guid associé à un usager</param>
    ''' <returns>Le <see cref="UserLogTimeMFA"/> correspondant au guid passé en paramètre sinon Null</returns>
    ''' <remarks></remarks>
    Public Function GetUserLogTimeMFA(ByVal userId As Long, ByVal userGUID As String) As UserLogTimeMFA Implements IUserLogTimeMFADAL.GetUserLogTimeMFA
        Dim objUserLogTimeMFA As UserLogTimeMFA = Nothing
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        ' A null or empty GUID skips the query entirely, and Nothing is returned.
        If Not String.IsNullOrEmpty(userGUID) Then

            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            ' The WHERE clause matches both the user and the GUID, so a GUID belonging to another
            ' user finds nothing.
            cmd.CommandText = "SELECT ID, IDUSAGER, LOGINTIMEMFA, USERGUID FROM User_LogTimeMFA WHERE IDUSAGER = :userID AND USERGUID = :guid"

            AddParamToCommand(cmd, "userID", OracleDbType.Int64, userId)
            AddParamToCommand(cmd, "guid", OracleDbType.Varchar2, userGUID)

            Try
                reader = cmd.ExecuteReader()
                ' Every matching row is read, so when several rows match, the last one read is the
                ' one returned; when none match, the result stays Nothing.
                While reader.Read
                    objUserLogTimeMFA = CreateObjetUserLogTimeMFAFromDataReader(reader)
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTimeMFA'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeMFA") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If (reader IsNot Nothing) AndAlso (reader.IsClosed = False) Then reader.Close()
            End Try
        End If
        Return objUserLogTimeMFA
    End Function

    ''' <summary>
    ''' Permet de créer un objet <see cref="UserLogTimeMFA"/> a partir d'un <see cref="OracleDataReader"/>
    ''' </summary>
    ''' <param name="objReader">Le <see cref="OracleDataReader"/> pointant sur un enregistrement de UserLogTimeMFA</param>
    ''' <returns>Le UserLogTimeMFA lu</returns>
    ''' <remarks></remarks>
    Private Function CreateObjetUserLogTimeMFAFromDataReader(ByRef objReader As OracleDataReader) As UserLogTimeMFA
        ' ID is read without a null check. The other three columns are assigned only when they are
        ' not DBNull, and a null column leaves that property at its default value.
        Dim objUserLogTimeMFA As New UserLogTimeMFA
        With objReader
            objUserLogTimeMFA.ID = .GetInt64(0)

            If Not (.IsDBNull(1)) Then
                objUserLogTimeMFA.UserID = .GetInt64(1)
            End If

            If Not (.IsDBNull(2)) Then
                objUserLogTimeMFA.LogInTime = .GetDateTime(2)
            End If

            If Not (.IsDBNull(3)) Then
                ' The GUID goes through BaseDAL.EncodeString as it is read, so the object holds
                ' the encoded form.
                objUserLogTimeMFA.UserGUID = BaseDAL.EncodeString(.GetString(3))
            End If

        End With
        Return objUserLogTimeMFA
    End Function

#End Region

#Region "Properties"
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The session's connection must be an OracleConnection; any other connection type
            ' makes this cast throw.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

End Class
