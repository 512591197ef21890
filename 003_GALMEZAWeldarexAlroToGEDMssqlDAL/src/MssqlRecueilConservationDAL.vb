' Reads and writes RECUEILCONSERVATION rows (NOM, NORECUEIL) through the session inherited from
' BaseDAL. Both fetch methods hand each row to one private mapper, which also loads the row's rule
' list through RecueilConservationRegles on a separately opened session. The insert reads the new
' identity back into the caller's object, update and delete locate rows by Id, and delete wraps
' itself in a transaction only when the session has none. Errors are logged and surfaced as
' DALException, except a single fetch with no matching row, which returns Nothing.
Imports System.Data.SqlTypes
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlRecueilConservationDAL
    Inherits BaseDAL
    Implements IRecueilConservationDAL

#Region "Constants"
    ''' <summary>
    ''' Formatted with the method name and followed by the caught exception's message when building
    ''' the DALException text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const INSERER_SQL As String = "insert into RECUEILCONSERVATION ( NOM, NORECUEIL) values (@Nom, @NoRecueil)"
    Private Const UPDATE_SQL As String = "update RECUEILCONSERVATION set NOM=@Nom, NORECUEIL=@NoRecueil where Id = @Id"
    ''' <summary>
    ''' Unfiltered; used by the list fetch, which maps every row it returns.
    ''' </summary>
    Private Const FETCH_SQL As String = "select ID, NOM, NORECUEIL from RECUEILCONSERVATION"
    Private Const DELETE_SQL As String = "delete from RECUEILCONSERVATION where Id = @Id"
#End Region
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Gets the <c>SqlConnection</c> object associated with the Mssql DAL session.
    ''' </summary>
    ''' <value>An <c>SqlConnection</c> object.</value>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session's connection is not a
            ' SqlConnection.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#Region "IRecueilConservationDAO"
    ''' <summary>
    ''' The object created on the next line is never returned when no row matches: the thrown
    ''' RecordInexistantException makes the method return Nothing instead.
    ''' </summary>
    Public Function FetchRecueilConservation(ByVal recId As Long) As RecueilConservation Implements IRecueilConservationDAL.FetchRecueilConservation
        Dim newRecueil As New RecueilConservation
        ' Selects the same columns in the same order as FETCH_SQL, because
        ' CreateInstanceFromDataReader reads them by ordinal.
        Dim strSQL As String = "select ID, NOM, NORECUEIL from RECUEILCONSERVATION WHERE ID = @ID"
        Dim recueilReader As SqlDataReader = Nothing
        Dim cmdRecueil As SqlCommand = Nothing
        Try
            cmdRecueil = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmdRecueil)
            MssqlCommun.AddParamToCommand(cmdRecueil, "ID", SqlDbType.BigInt, recId)

            recueilReader = cmdRecueil.ExecuteReader()
            If recueilReader.Read() Then
                newRecueil = CreateInstanceFromDataReader(recueilReader)
            Else
                'No valid records.
                Throw New Commun.DAL.RecordInexistantException("No record")
            End If
        Catch ex As Commun.DAL.RecordInexistantException
            ' Finally still runs before this Nothing reaches the caller, releasing the command and
            ' reader.
            Return Nothing
        Catch ex As Commun.DAL.DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservation'", ex)
            ' A bare Throw keeps the original stack and avoids wrapping a DALException twice.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservation'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservation") + ex.Message, ex)
        Finally
            If (Not (cmdRecueil) Is Nothing) Then
                cmdRecueil.Dispose()
            End If
            If (Not (recueilReader) Is Nothing) Then
                If (Not recueilReader.IsClosed) Then
                    recueilReader.Close()
                End If
            End If
        End Try
        Return newRecueil
    End Function

    ''' <summary>
    ''' An empty table yields an empty list, not Nothing; with N rows the mapper makes N calls to
    ''' FetchRecueilConservationReglesListByRecueilID, each on its own new session.
    ''' </summary>
    Public Function FetchRecueilConservationList() As SortableBindingList(Of RecueilConservation) Implements IRecueilConservationDAL.FetchRecueilConservationList
        Dim newRecueilList As New SortableBindingList(Of RecueilConservation)
        Dim recueilReader As SqlDataReader = Nothing
        Dim cmdRecueil As SqlCommand = Nothing
        Try
            cmdRecueil = MssqlCommun.CreateMssqlTextCommand(FETCH_SQL, DataSourceConnection)
            Session.BindToTransaction(cmdRecueil)
            'process
            recueilReader = cmdRecueil.ExecuteReader()
            ' The reader stays open on this connection while each row's rules are loaded by the
            ' mapper.
            While recueilReader.Read()
                newRecueilList.Add(CreateInstanceFromDataReader(recueilReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationList'", ex)
            ' Rows added before a failure are discarded, because the exception replaces the return
            ' value.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationList") + ex.Message, ex)
        Finally
            If (Not (cmdRecueil) Is Nothing) Then
                cmdRecueil.Dispose()
            End If
            If (Not (recueilReader) Is Nothing) Then
                If (Not recueilReader.IsClosed) Then
                    recueilReader.Close()
                End If
            End If
        End Try
        Return newRecueilList
    End Function

    ''' <summary>
    ''' Changes NOM and NORECUEIL of the row whose Id equals .Id; if no row matches, nothing changes
    ''' and no error is raised. ListeRegles is not written here.
    ''' </summary>
    Public Sub UpdateRecueilConservation(ByVal objRecueil As RecueilConservation) Implements IRecueilConservationDAL.UpdateRecueilConservation
        Dim insertRecueilCmd As SqlCommand = Nothing
        Try
            With objRecueil
                insertRecueilCmd = MssqlCommun.CreateMssqlTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(insertRecueilCmd)
                MssqlCommun.AddParamToCommand(insertRecueilCmd, "Id", SqlDbType.BigInt, .Id)
                MssqlCommun.AddParamToCommand(insertRecueilCmd, "NOM", SqlDbType.VarChar, .Nom)
                MssqlCommun.AddParamToCommand(insertRecueilCmd, "NORECUEIL", SqlDbType.VarChar, .NoRecueil)
                insertRecueilCmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRecueilConservation'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateRecueilConservation") + ex.Message, ex)
        Finally
            If (Not (insertRecueilCmd) Is Nothing) Then
                insertRecueilCmd.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' objRecueil is ByRef and its Id is overwritten after the insert; for example, if the new row
    ''' receives identity 42, pID.Value is 42 and objRecueil.Id becomes 42.
    ''' </summary>
    Public Sub SaveRecueilConservation(ByRef objRecueil As RecueilConservation) Implements IRecueilConservationDAL.SaveRecueilConservation
        Dim insertRecueilCmd As SqlCommand = Nothing
        Try
            With objRecueil
                insertRecueilCmd = MssqlCommun.CreateMssqlTextCommand(INSERER_SQL + " SET @Id = SCOPE_IDENTITY()", DataSourceConnection)
                Session.BindToTransaction(insertRecueilCmd)
                MssqlCommun.AddParamToCommand(insertRecueilCmd, "NOM", SqlDbType.VarChar, .Nom)
                MssqlCommun.AddParamToCommand(insertRecueilCmd, "NORECUEIL", SqlDbType.VarChar, .NoRecueil)
                ' Output parameter filled by SCOPE_IDENTITY(), which returns the identity from the
                ' insert in this batch and scope, not one created by a trigger.
                Dim pID As New SqlParameter("@Id", SqlDbType.BigInt)
                pID.Direction = ParameterDirection.Output
                insertRecueilCmd.Parameters.Add(pID)
                insertRecueilCmd.ExecuteNonQuery()
                ' The output value is read only after ExecuteNonQuery has returned, which is when
                ' it holds the new identity.
                .Id = CType(pID.Value, Int64)
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveRecueilConservation'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveRecueilConservation") + ex.Message, ex)
        Finally
            If (Not (insertRecueilCmd) Is Nothing) Then
                insertRecueilCmd.Dispose()
            End If
        End Try
    End Sub

    Public Sub DeleteRecueilConservation(ByVal recId As Long) Implements IRecueilConservationDAL.DeleteRecueilConservation
        Dim cmdDeleteRecueil As SqlCommand = Nothing
        Dim ownTransaction As Boolean
        ' ownTransaction records whether this call began the transaction; when a caller already
        ' has one open, the caller decides whether to commit.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            ownTransaction = True
            Session.BeginTransaction()
        End If
        Try
            cmdDeleteRecueil = MssqlCommun.CreateMssqlTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(cmdDeleteRecueil)
            MssqlCommun.AddParamToCommand(cmdDeleteRecueil, "Id", SqlDbType.BigInt, recId)
            cmdDeleteRecueil.ExecuteNonQuery()

            If ownTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (ownTransaction) Then
                ' Rolls back only a transaction begun here; a caller's transaction stays open for
                ' the caller to end after the DALException propagates.
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRecueilConservation'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteRecueilConservation") + ex.Message, ex)
        Finally
            If (Not (cmdDeleteRecueil) Is Nothing) Then
                cmdDeleteRecueil.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Columns are read by ordinal: 0 is Id, 1 is NOM, 2 is NORECUEIL. A NULL text column leaves
    ''' its property at the default; non-null text passes through BaseDAL.EncodeString.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As SqlDataReader) As RecueilConservation
        Dim instance As New RecueilConservation
        With objReader
            instance.Id = .GetInt64(0)
            If Not (.IsDBNull(1)) Then instance.Nom = BaseDAL.EncodeString(.GetString(1))
            If Not (.IsDBNull(2)) Then instance.NoRecueil = BaseDAL.EncodeString(.GetString(2))
            ' The rules are fetched with a new session from DALFactory rather than this DAL's
            ' Session, and Finally disposes that session even when the rule fetch throws.
            Dim tmpSession As DALSession = DALFactory.GetInstance.OpenSession()
            Try
                instance.ListeRegles = RecueilConservationRegles.FetchRecueilConservationReglesListByRecueilID(tmpSession, instance.Id)
            Finally
                tmpSession.Dispose()
            End Try
        End With
        Return instance
    End Function
#End Region
End Class
