' Stores URL records in Oracle on top of the generic object storage that this class inherits. Each
' URL has an object entry, handled by the inherited SaveObjet, UpdateObjet, DeleteObjet,
' RestoreObjet and FetchObjet, and a row in the Url table with the same objet ID that holds the
' link text. Methods that write to more than one place open a session transaction only when none
' is active, so a caller's transaction still decides commit and rollback. Failures are logged and
' rethrown as DALException, except for exception types that are deliberately passed through
' unchanged.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Public Class OracleURLDAL

    Inherits OracleObjetDAL
    Implements IURLDAL

#Region "Declarations"
    ''' <summary>
    ''' String.Format puts the failing method's name in {0}, and each catch block then appends the
    ''' inner exception's message, so the text reads as one sentence naming the command and the
    ''' cause.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute " & _
                                   "the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' There is no WHERE clause here because FetchURL adds its own filter. The column order,
    ''' objetID then url, is what CreateURLObjectFromDataReader reads by index 0 and 1.
    ''' </summary>
    Private Const SQLFETCHURL As String = "SELECT objetID, url FROM Url"


    ''' <summary>
    ''' Shared by every instance of the class, so all URL operations log through one logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' The session's connection must be an OracleConnection; any other connection type
            ' makes this cast throw InvalidCastException.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Permet de supprimer un URL de la dataSource (soft delete)
    ''' </summary>
    ''' <param name="obj">L'URL à supprimer (soft delete)</param>
    ''' <remarks></remarks>
    Public Sub DeleteURL(ByVal obj As GEDObjet) Implements IURLDAL.DeleteURL
        Try
            ' The soft delete is handed entirely to the inherited object logic, and the Url row is
            ' left in place so that RestoreURL can bring it back.
            DeleteObjet(obj)
        Catch ex As DALException
            ' A DALException already carries its context, so it is rethrown as it is rather than
            ' being logged and wrapped a second time.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteURL") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Permet de supprimer un URL de façon permanente de la dataSource (hard delete)
    ''' </summary>
    ''' <param name="obj">L'URL à supprimer</param>
    ''' <remarks></remarks>
    Public Sub DeleteURLPermanently(ByVal obj As GEDObjet) Implements IURLDAL.DeleteURLPermanently
        Dim transactionStartedHere As Boolean
        ' The transaction is owned only if this method opened it. That flag controls the commit
        ' and the rollback below, so a caller's surrounding transaction is never ended here.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If
        Try
            ' Fetches the reference links whose first object is this URL. These links are removed
            ' before the object itself is deleted.
            Dim listObjetRefListe As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)

            ' At most one reference is deleted: only the first item in the list, and only when the
            ' list is non-empty.
            If listObjetRefListe IsNot Nothing And listObjetRefListe.Count > 0 Then
                Dim objRefObjet As ObjetRef = listObjetRefListe.Item(0)
                If objRefObjet IsNot Nothing Then
                    objRefObjet.Delete(Session)
                End If
            End If

            ' The hard delete of the object runs after the reference delete, inside the same
            ' transaction, so both are committed or rolled back together.
            DeleteObjetPermanently(obj)

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transactionStartedHere Then
                ' Rolls back only a transaction opened here. When the caller owns the transaction,
                ' the caller's own rollback decides what happens to the reference delete.
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteURLPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteURLPermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Permet de restaurer un URL de la dataSource (undelete)
    ''' </summary>
    ''' <param name="obj">Le URL à restaurer (sa propriété "Deleted" doit être indiquée à false)</param>
    ''' <remarks></remarks>
    Public Sub RestoreURL(ByVal obj As GEDObjet) Implements IURLDAL.RestoreURL
        Try
            ' Unlike DeleteURL, no DALException is passed through here, so a DALException thrown
            ' by RestoreObjet gets wrapped a second time.
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreURL") & ex.Message, ex)
        End Try
    End Sub

    Public Function FetchURL(ByVal URLID As Long, ByVal loadAllInfos As Boolean) As URL Implements IURLDAL.FetchURL
        Dim objURL As URL = Nothing
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        ' The read is bound to the session's current transaction, if there is one, so it runs in
        ' the same transaction as the caller's pending writes.
        Session.BindToTransaction(cmd)
        ' For example, URLID 42 gives "SELECT objetID, url FROM Url WHERE objetid = :dataId" with
        ' :dataId bound to 42.
        cmd.CommandText = SQLFETCHURL & " WHERE objetid = :dataId"
        AddParamToCommand(cmd, "dataId", OracleDbType.Int64, URLID)

        Try
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                objURL = CreateURLObjectFromDataReader(reader, loadAllInfos)
            Else
                ' A missing row is reported as an exception rather than as Nothing, so callers
                ' never receive a null URL from this method.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au URL ID #" & URLID)
            End If
        Catch ex As RecordInexistantException
            ' The not-found case reaches the caller as RecordInexistantException and is not logged
            ' or wrapped.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchURL") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed before the command is disposed.
            If (reader IsNot Nothing) AndAlso (reader.IsClosed = False) Then reader.Close() : reader.Dispose()
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return objURL
    End Function

    Public Function InsertURL(ByVal newURL As URL) As URL Implements IURLDAL.InsertURL
        Dim transactionStartedHere As Boolean
        Dim cmd As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            'D'abord, sauvegarder l'objet dans la table Objet.
            SaveObjet(newURL)

            ' The Url row uses newURL.ID, so this command is built only after SaveObjet has run on
            ' the same object.
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionOracle
            Session.BindToTransaction(cmd)
            cmd.CommandText = "INSERT INTO url (objetid, url) VALUES (:DataId, :url)"
            AddParamToCommand(cmd, "dataId", OracleDbType.Int64, newURL.ID)
            AddParamToCommand(cmd, "url", OracleDbType.Varchar2, newURL.vm)

            cmd.ExecuteNonQuery()

            If transactionStartedHere Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transactionStartedHere Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertURL") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        ' Returns the same instance that was passed in, in the state it has after SaveObjet.
        Return newURL
    End Function

    Public Sub UpdateURL(ByVal objURL As URL) Implements IURLDAL.UpdateURL
        Dim cmd As OracleCommand = Nothing
        Dim transactionStartedHere As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            ' The object part is updated first, in the same transaction as the Url row, so a
            ' failure in either part rolls both back when this method owns the transaction.
            UpdateObjet(objURL, True, True)

            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionOracle
            Session.BindToTransaction(cmd)

            cmd.CommandText = "UPDATE Url SET url = :url WHERE objetid = :dataId"
            AddParamToCommand(cmd, "url", OracleDbType.Varchar2, objURL.vm)
            AddParamToCommand(cmd, "dataId", OracleDbType.Int64, objURL.ID)

            ' The affected-row count is not checked, so an ID with no Url row updates nothing and
            ' raises no error.
            cmd.ExecuteNonQuery()

            If transactionStartedHere Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStartedHere Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateURL'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateURL") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Column 0 is the ID and column 1 the link.
    ''' </summary>
    Private Function CreateURLObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As URL
        Dim objURL As URL = New URL()
        objURL.ID = objReader.GetInt64(0)
        ' The link text goes through BaseDAL.EncodeString as it is read, so vm holds the encoded
        ' form and not the raw column value.
        objURL.vm = BaseDAL.EncodeString(objReader.GetString(1))

        If loadAllInfos Then
            ' Without loadAllInfos, only ID and vm are filled; the inherited object fields are
            ' loaded only when the flag is set.
            FetchObjet(objURL)
        End If

        Return objURL
    End Function

#End Region

End Class
