' Reads and writes rows of the OBJET_VERROU table through the SQL Server connection held by the
' inherited Session. Each row records a locked object's id, who locked it and when. Insert, update
' and delete open a transaction only when Session has none, and commit or roll back only that
' transaction, so they also run unchanged inside a caller's transaction. Every command is bound to
' the session's current transaction before it executes. Errors are logged and rethrown as
' DALException with the original exception kept as the inner exception.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Couche d'accès aux données pour les objets verrouillés (SQL Server)
''' </summary>
Public Class MssqlObjetVerrouDAL
    Inherits MssqlObjetDAL
    Implements IObjetVerrouDAL

#Region "Constantes"
    ''' <summary>
    ''' {0} receives the operation name, and the caught exception's message is appended after the
    ''' formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order matters because the readers use ordinals 0, 1 and 2 for id, locker and
    ''' date. GetListeObjetVerrouPar appends a WHERE clause to this text, so it must end without
    ''' one.
    ''' </summary>
    Private Const SQLFETCHObjetVerrou As String = "SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU"
    Private Const SQLInsertObjetVerrou As String = "INSERT INTO OBJET_VERROU (OBJETID, VERROUILLEPAR, VERROUILLELE) VALUES(@objetID, @verrouillePar, @verrouilleLe)"
#End Region


#Region "Fields"
    ''' <summary>
    ''' Reference to the logger instance
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region


#Region "Private Properties"
    ''' <summary>
    ''' CType throws InvalidCastException if the session's connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get

    End Property
#End Region

#Region "Methods"
    Public Sub DeleteObjetVerrou(ByVal objetid As Long) Implements Ged.DAL.IObjetVerrouDAL.DeleteObjetVerrou
        ' True only when this call opened the transaction, so only then does it commit or roll
        ' back.
        Dim dbTransaction As Boolean = False
        Dim command As SqlClient.SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            dbTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Casts Session.Connection directly, which gives the same connection as
            ' DataSourceConnection.
            command = MssqlCommun.CreateMssqlTextCommand("DELETE FROM OBJET_VERROU WHERE OBJETID = @ObjetID", CType(Session.Connection, SqlClient.SqlConnection))

            ' Binding happens before execution because SqlClient refuses to run a command without
            ' its Transaction set when the connection has a pending local transaction.
            Session.BindToTransaction(command)
            MssqlCommun.AddParamToCommand(command, "ObjetID", SqlDbType.BigInt, objetid)
            ' An id with no row deletes nothing and raises no error.
            command.ExecuteNonQuery()

            If dbTransaction Then
                Session.CommitTransaction()
            End If


        Catch ex As Exception
            ' A transaction opened by a caller is left open, so that caller decides whether to
            ' roll it back.
            If dbTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetRef'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetRef") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    Public Sub InsertObjetVerrou(ByVal NewObjetVerrou As ObjetVerrou) Implements Ged.DAL.IObjetVerrouDAL.InsertObjetVerrou
        Dim dbTransaction As Boolean = False
        Dim command As SqlClient.SqlCommand = Nothing
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            dbTransaction = True
            Session.BeginTransaction()
        End If

        Try
            command = MssqlCommun.CreateMssqlTextCommand(SQLInsertObjetVerrou, DataSourceConnection)
            Session.BindToTransaction(command)

            With NewObjetVerrou
                MssqlCommun.AddParamToCommand(command, "objetID", SqlDbType.BigInt, .ObjetID)
                MssqlCommun.AddParamToCommand(command, "verrouillePar", SqlDbType.VarChar, .VerrouillePar)
                MssqlCommun.AddParamToCommand(command, "verrouilleLe", SqlDbType.DateTime, .VerrouilleLe)
            End With

            ' Any SQL failure, such as a rejected value, lands in the Catch, which rolls back a
            ' transaction this method owns.
            command.ExecuteNonQuery()

            If dbTransaction Then
                Session.CommitTransaction()
            End If


        Catch ex As Exception
            If dbTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertObjetVerrou'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertObjetVerrou") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    Public Function IsLocked(ByVal objetId As Long) As Boolean Implements Ged.DAL.IObjetVerrouDAL.IsLocked
        Dim parResult As Boolean
        Dim command As SqlClient.SqlCommand = Nothing
        ' The command is created outside the Try, so failures while building it propagate
        ' unwrapped rather than as DALException.
        command = MssqlCommun.CreateMssqlTextCommand("SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU WHERE OBJETID = @objetId", DataSourceConnection)
        Session.BindToTransaction(command)

        MssqlCommun.AddParamToCommand(command, "objetId", SqlDbType.BigInt, objetId)
        ' The select text is cut at "FROM" and prefixed with a count, giving "SELECT COUNT(*) AS
        ' compte FROM OBJET_VERROU WHERE OBJETID = @objetId". The parameter added above stays
        ' valid.
        Dim nPos As Integer = command.CommandText.IndexOf("FROM")
        command.CommandText = "SELECT COUNT(*) AS compte " + command.CommandText.Substring(nPos)

        Try
            ' A count of 1 or more sets True. A count of 0 leaves parResult at its default False.
            If CLng(command.ExecuteScalar) > 0 Then
                parResult = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur IsLocked", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsLocked") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return parResult
    End Function

    ''' <summary>
    ''' Returns Nothing when no row exists for the id; otherwise returns the lock's details.
    ''' </summary>
    Public Function IsObjetLocked(ByVal objetId As Long) As ObjetVerrou Implements Ged.DAL.IObjetVerrouDAL.IsObjetLocked
        Dim parResult As ObjetVerrou = Nothing
        Dim command As SqlClient.SqlCommand = Nothing
        Dim dbdatareader As SqlClient.SqlDataReader = Nothing

        command = MssqlCommun.CreateMssqlTextCommand("SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU WHERE OBJETID = @objetId", DataSourceConnection)
        Session.BindToTransaction(command)

        MssqlCommun.AddParamToCommand(command, "objetId", SqlDbType.BigInt, objetId)

        Try
            ' SingleRow reads only the first row, so if several rows share the id, only one is
            ' returned.
            dbdatareader = command.ExecuteReader(CommandBehavior.SingleRow)
            If dbdatareader.Read Then
                With dbdatareader
                    parResult = New ObjetVerrou()
                    ' A NULL column leaves the matching property at its default value.
                    If Not .IsDBNull(0) Then
                        parResult.ObjetID = .GetInt64(0)
                    End If
                    If Not .IsDBNull(1) Then
                        ' The locker's name goes through BaseDAL.EncodeString before it is stored
                        ' on the object.
                        parResult.VerrouillePar = BaseDAL.EncodeString(.GetString(1))
                    End If
                    If Not .IsDBNull(2) Then
                        parResult.VerrouilleLe = .GetDateTime(2)
                    End If
                End With
            End If


        Catch ex As Exception
            m_logger.Error("Erreur IsObjetLocked", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsObjetLocked") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            ' The IsClosed check avoids closing a reader twice, and a reader that was never opened
            ' is skipped.
            If dbdatareader IsNot Nothing AndAlso Not dbdatareader.IsClosed Then
                dbdatareader.Close()
            End If
        End Try

        Return parResult
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the table has no rows.
    ''' </summary>
    Public Function GetListeObjetVerrou() As SortableBindingList(Of ObjetVerrou) Implements Ged.DAL.IObjetVerrouDAL.GetListeObjetVerrou
        Dim parResult As New SortableBindingList(Of ObjetVerrou)
        Dim command As SqlClient.SqlCommand = Nothing
        Dim dbdatareader As SqlClient.SqlDataReader = Nothing

        command = MssqlCommun.CreateMssqlTextCommand(SQLFETCHObjetVerrou, DataSourceConnection)
        Session.BindToTransaction(command)

        Try
            dbdatareader = command.ExecuteReader()

            While dbdatareader.Read
                parResult.Add(CreateObjectVerrouFromDataReader(dbdatareader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeObjetVerrou'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeObjetVerrou") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            If dbdatareader IsNot Nothing AndAlso Not dbdatareader.IsClosed Then
                dbdatareader.Close()
            End If
        End Try
        Return parResult
    End Function

    Public Function GetListeObjetVerrouPar(ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of ObjetVerrou) Implements Ged.DAL.IObjetVerrouDAL.GetListeObjetVerrouPar
        Dim parResult As New SortableBindingList(Of ObjetVerrou)
        Dim command As SqlClient.SqlCommand = Nothing
        Dim dbdatareader As SqlClient.SqlDataReader = Nothing

        ' Builds the command by hand so the text can be extended before execution.
        command = New SqlClient.SqlCommand()
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        Session.BindToTransaction(command)

        command.CommandText = SQLFETCHObjetVerrou

        ' Only the exact value "ID" adds a filter. lower() turns the numeric OBJETID into text so
        ' LIKE can do a prefix match on it.
        If typeSearch = "ID" Then
            command.CommandText &= " WHERE lower(OBJETID) like @textSearch"
        End If
        ' A non-empty typeSearch other than "ID" still adds the parameter, but the text has no
        ' WHERE clause, so every row is returned. An empty typeSearch also returns every row.
        If typeSearch <> "" Then
            ' A trailing % is added when missing. For example, "12" becomes "12%" and matches ids
            ' 12, 120 and 1234, while "12%" is passed as it is. This runs outside the Try, so a
            ' Nothing textSearch throws NullReferenceException here, unwrapped.
            If Not textSearch.EndsWith("%", StringComparison.Ordinal) Then
                MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, textSearch.ToLower & "%")
            Else
                MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, textSearch.ToLower)
            End If
        End If

        Try
            dbdatareader = command.ExecuteReader()

            While dbdatareader.Read
                parResult.Add(CreateObjectVerrouFromDataReader(dbdatareader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeObjetVerrouPar'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeObjetVerrouPar") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            If dbdatareader IsNot Nothing AndAlso Not dbdatareader.IsClosed Then
                dbdatareader.Close()
            End If
        End Try
        Return parResult
    End Function


    ''' <summary>
    ''' Maps the row the reader is positioned on, so the caller must call Read first. It relies on
    ''' the column order OBJETID, VERROUILLEPAR, VERROUILLELE, and NULL columns keep the object's
    ''' defaults.
    ''' </summary>
    Private Function CreateObjectVerrouFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As ObjetVerrou
        Dim parResult As New ObjetVerrou()
        With objReader
            If Not .IsDBNull(0) Then
                parResult.ObjetID = .GetInt64(0)
            End If
            If Not .IsDBNull(1) Then
                parResult.VerrouillePar = BaseDAL.EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                parResult.VerrouilleLe = .GetDateTime(2)
            End If
        End With
        Return parResult
    End Function

    'Ajout de la fonction pour mettre à jour une ligne de la table objet verrou
    'Utilisée pour changer le lecteur verrouillé 
    Private Sub iUpdateObjetVerrou(ByVal ObjVerrou As ObjetVerrou) Implements Ged.DAL.IObjetVerrouDAL.UpdateObjetVerrou
        Dim objSqlComm As SqlClient.SqlCommand = Nothing
        ' Left uninitialised, so Visual Basic gives it False until the session check sets it.
        Dim dbTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            dbTransaction = True
            Session.BeginTransaction()
        End If
        Try
            objSqlComm = New SqlClient.SqlCommand
            objSqlComm.CommandType = CommandType.Text
            objSqlComm.Connection = DataSourceConnection
            Session.BindToTransaction(objSqlComm)

            ' Changes the locker and the lock date of the row matching OBJETID. If no row matches,
            ' nothing changes and no error is raised. The method is Private but still reachable
            ' through IObjetVerrouDAL.UpdateObjetVerrou.
            objSqlComm.CommandText = "UPDATE OBJET_VERROU SET VERROUILLEPAR=@verrouillepar, VERROUILLELE=@verrouillele WHERE OBJETID =@objetid"
            With ObjVerrou
                MssqlCommun.AddParamToCommand(objSqlComm, "objetid", SqlDbType.BigInt, .ObjetID)
                MssqlCommun.AddParamToCommand(objSqlComm, "verrouillepar", SqlDbType.VarChar, .VerrouillePar)
                MssqlCommun.AddParamToCommand(objSqlComm, "verrouillele", SqlDbType.DateTime, .VerrouilleLe)
            End With

            objSqlComm.ExecuteNonQuery()

            If dbTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rollback happens only for a transaction this method opened, as in the insert and
            ' delete methods.
            If dbTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjVerrou'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateObjVerrou") & ex.Message, ex)
        Finally
            If Not objSqlComm Is Nothing Then
                objSqlComm.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
