' Persists URL documents in two parts: a base GED object row handled by the inherited object
' routines, and a row in the Url table keyed by objetid that holds the address. Insert, update and
' permanent delete pair the base-object call with the Url statement inside one session
' transaction. They open that transaction only when the caller has none, so they can also join a
' larger transaction the caller owns. Soft delete and restore go straight to the inherited
' routines, and fetch reads the Url row and lets FetchObjet fill the inherited fields on request.
' Failures are logged and surface as DALException, except a missing record on fetch.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlURLDAL
    Inherits MssqlObjetDAL
    Implements IURLDAL

    ''' <summary>
    ''' String.Format puts the failing method's name in {0}, and the inner exception's message is
    ''' then appended. For example, FetchURL yields "...execute the 'FetchURL' command on the Mssql
    ''' data source: " followed by that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQLFETCHURL As String = "SELECT objetID, url FROM Url"
    ''' <summary>
    ''' Shared by every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Every command in this class runs on this shared session connection, so each one sees the
    ''' session transaction once BindToTransaction has been called on it.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#Region " IURLDAL Members "

    ''' <summary>
    ''' A DALException from DeleteObjet is rethrown untouched so that it is not wrapped twice. Any
    ''' other exception is logged and wrapped.
    ''' </summary>
    Public Sub DeleteURL(ByVal obj As GEDObjet) Implements IURLDAL.DeleteURL
        Try
            Me.DeleteObjet(obj)
        Catch de As DALException
            Throw
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteURL") & ex.Message, ex)
        End Try
    End Sub

    Public Sub DeleteURLPermanently(obj As GEDObjet) Implements IURLDAL.DeleteURLPermanently
        Dim transactionStartedHere As Boolean

        ' A transaction is opened only when none is active. The flag later decides whether this
        ' method commits or rolls back, so a caller's transaction is left for the caller to
        ' finish.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            ' The linked ObjetRef is removed before the object itself. Only the first entry of the
            ' list is deleted, and a missing or empty list skips this step.
            Dim list As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            If list IsNot Nothing AndAlso list.Count > 0 Then
                Dim item As ObjetRef = list.Item(0)
                If item IsNot Nothing Then
                    item.Delete(Session)
                End If
            End If

            DeleteObjetPermanently(obj)

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The rollback runs only if this method opened the transaction. Otherwise the caller's
            ' transaction stays open, and the caller sees the DALException and decides.
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteURLPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteURLPermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DeleteURL, this method logs every exception, a DALException included, and wraps it in
    ''' a new DALException.
    ''' </summary>
    Public Sub RestoreURL(ByVal obj As GEDObjet) Implements IURLDAL.RestoreURL
        Try
            Me.RestoreObjet(obj)
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'RestoreURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreURL") & ex.Message, ex)
        End Try
    End Sub

    Public Function FetchURL(ByVal URLID As Long, ByVal loadAllInfos As Boolean) As URL Implements IURLDAL.FetchURL
        Dim fetchedURL As URL = Nothing
        Dim cmdFetchURL As New SqlCommand()
        Dim reader As SqlDataReader = Nothing

        ' The command is configured before the Try, so an exception raised while binding it leaves
        ' this method without being logged or wrapped.
        cmdFetchURL.CommandType = CommandType.Text
        cmdFetchURL.Connection = ConnexionMssql
        Me.Session.BindToTransaction(cmdFetchURL)

        cmdFetchURL.CommandText = "SELECT objetID, url FROM Url WHERE objetid = @dataid"

        AddParamToCommand(cmdFetchURL, "dataId", SqlDbType.BigInt, URLID)

        Try
            ' SingleRow asks for at most one row. When no row comes back,
            ' RecordInexistantException is raised and rethrown as-is, so callers can tell "not
            ' found" apart from a data-source error.
            reader = cmdFetchURL.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read() Then
                fetchedURL = Me.CreateURLObjectFromDataReader(reader, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à l'URL ID #" & URLID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchURL") & ex.Message, ex)
        Finally
            ' These cleanup steps run on success and on failure, disposing the command and closing
            ' the reader if it is still open.
            If cmdFetchURL IsNot Nothing Then
                cmdFetchURL.Dispose()
            End If

            If reader IsNot Nothing AndAlso reader.IsClosed = False Then
                reader.Close()
            End If
        End Try

        Return fetchedURL
    End Function

    Public Function InsertURL(ByVal newURL As URL) As URL Implements IURLDAL.InsertURL
        Dim cmdInsertURL As SqlCommand = Nothing
        Dim transactionStartedHere As Boolean

        ' This method follows the same transaction rule as DeleteURLPermanently: it opens a
        ' transaction only when none is active, and it commits or rolls back only one it opened
        ' itself.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        ' The base object is saved before the Url row, whose objetid is taken from newURL.ID. Both
        ' writes share one transaction, so when this method opened it, a failing Url insert also
        ' undoes the base save.
        Try

            'on enregistre d'abord l'objet en base de données
            SaveObjet(newURL)

            'ensuite, on le sauvegarde enfin, son extension...
            cmdInsertURL = New SqlCommand()
            cmdInsertURL.CommandType = CommandType.Text
            cmdInsertURL.Connection = ConnexionMssql
            Me.Session.BindToTransaction(cmdInsertURL)
            cmdInsertURL.CommandText = "INSERT INTO url (objetid, url) VALUES (@DataId, @url)"
            AddParamToCommand(cmdInsertURL, "dataId", SqlDbType.BigInt, newURL.ID)
            AddParamToCommand(cmdInsertURL, "url", SqlDbType.VarChar, newURL.vm)

            cmdInsertURL.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.[Error]("Erreur à l'exécution de la fonction 'InsertURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertURL") & ex.Message, ex)
        Finally
            If cmdInsertURL IsNot Nothing Then
                cmdInsertURL.Dispose()
            End If
        End Try

        ' The same instance that was passed in is returned, after both writes have run.
        Return newURL
    End Function

    Public Sub UpdateURL(ByVal objURL As URL) Implements IURLDAL.UpdateURL
        Dim cmdUpdateURL As SqlCommand = Nothing
        Dim transactionStartedHere As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            ' The base object is updated before the Url row is rewritten, inside the same
            ' transaction. An UPDATE that matches no Url row changes nothing and raises no error.
            UpdateObjet(objURL, True, True)

            cmdUpdateURL = New SqlCommand()
            cmdUpdateURL.CommandType = CommandType.Text
            cmdUpdateURL.Connection = ConnexionMssql
            Me.Session.BindToTransaction(cmdUpdateURL)
            cmdUpdateURL.CommandText = "UPDATE Url SET url = @url WHERE objetid = @dataId"

            AddParamToCommand(cmdUpdateURL, "url", SqlDbType.VarChar, objURL.vm)
            AddParamToCommand(cmdUpdateURL, "dataId", SqlDbType.BigInt, objURL.ID)

            cmdUpdateURL.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.[Error]("Erreur à l'exécution de la fonction 'UpdateURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateURL") & ex.Message, ex)
        Finally
            If cmdUpdateURL IsNot Nothing Then
                cmdUpdateURL.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region " Méthodes privées "

    ''' <summary>
    ''' Columns are read by position: 0 as Int64 and 1 as a string, matching the SELECT in FetchURL.
    ''' A NULL url makes GetString throw, and FetchURL wraps that exception. FetchObjet adds the
    ''' inherited fields only when loadAllInfos is True.
    ''' </summary>
    Private Function CreateURLObjectFromDataReader(ByRef objReader As SqlDataReader, ByVal loadAllInfos As Boolean) As URL
        Dim returnedURL As New URL()

        returnedURL.ID = objReader.GetInt64(0)
        returnedURL.vm = EncodeString(objReader.GetString(1))

        If loadAllInfos Then
            Me.FetchObjet(returnedURL)
        End If

        Return returnedURL
    End Function

#End Region

End Class
