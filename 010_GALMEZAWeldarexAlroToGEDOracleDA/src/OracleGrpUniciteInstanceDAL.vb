' Reads and writes rows of GED_INSTANCEGRPUNICITE, each pairing an owner id with a text list of
' model ids, through the Oracle connection held by the inherited Session. Every method builds a
' text command with CreateOracleTextCommand, enlists it in the session's current transaction with
' Session.BindToTransaction, adds its parameters and then executes it. Both fetch methods turn
' each row into an InstanceGrpUniciteMetadonnee through CreateInstanceFromDataReader. Failures are
' logged and rethrown as DALException, except that a missing owner gives Nothing. Only the delete
' opens and closes its own transaction, and only when the session has none open.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports OracleDataAccessConnection = Oracle.DataAccess.Client.OracleConnection
Imports OracleDataAccessCommand = Oracle.DataAccess.Client.OracleCommand

Public Class OracleGrpUniciteInstanceDAL
    Inherits BaseDAL
    Implements IGrpUniciteInstanceDAL

#Region " Constantes "
    ''' <summary>
    ''' Format string that takes the method name as {0}; each catch block appends the caught
    ''' exception's message to the result.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Id is left out of the insert column list, so the row's Id is whatever the database supplies.
    ''' </summary>
    Const INSERER_SQL As String = "insert into GED_INSTANCEGRPUNICITE (IdProprietaire, ListIdsModeles) values (:IdProprietaire, :ListIdsModeles)"
    ''' <summary>
    ''' Keyed on IdProprietaire rather than Id, so it rewrites the model list of every row of that
    ''' owner; the instance's Id is never bound.
    ''' </summary>
    Const UPDATE_SQL As String = "update GED_INSTANCEGRPUNICITE set ListIdsModeles=:ListIdsModeles where IdProprietaire = :IdProprietaire"
    ''' <summary>
    ''' The column order here is the order CreateInstanceFromDataReader reads by index: 0 Id, 1
    ''' IdProprietaire, 2 ListIdsModeles.
    ''' </summary>
    Const FETCH_SQL As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE"
    Const DELETE_SQL As String = "delete from GED_INSTANCEGRPUNICITE where Id = :Id"
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Shared by all instances of the class; every catch block logs here before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Casts the session's connection to the Oracle.DataAccess type; the cast throws if the session
    ''' holds a connection of another type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleDataAccessConnection
        Get
            Return CType(Session.Connection, OracleDataAccessConnection)
        End Get
    End Property

#Region " Fonctions "
    ''' <summary>
    ''' charger une instance de groupe d'unicité par son owner id
    ''' </summary>
    ''' <param name="ownerId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchInstanceGrpUnicite(ownerId As Long) As InstanceGrpUniciteMetadonnee Implements IGrpUniciteInstanceDAL.FetchInstanceGrpUnicite

        ' Replaced by the row that is read; with no row the method returns Nothing instead, so
        ' this empty default is never returned.
        Dim objInstance As New InstanceGrpUniciteMetadonnee
        Dim request As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE WHERE IdProprietaire = :ownerId"
        Dim dataReader As OracleDataReader = Nothing
        Dim cmd As OracleDataAccessCommand = Nothing

        Try
            cmd = CreateOracleTextCommand(request, DataSourceConnection)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "ownerId", OracleDbType.Int64, ownerId)
            dataReader = cmd.ExecuteReader()
            ' Only the first row is read; if several rows share the owner id, the rest are
            ' ignored.
            If dataReader.Read() Then
                objInstance = CreateInstanceFromDataReader(dataReader)
            Else
                ' Thrown only to reach the catch below, which turns a missing owner into a Nothing
                ' result instead of an error.
                Throw New RecordInexistantException("No record")
            End If

        Catch ex As RecordInexistantException
            ' Callers must test for Nothing, because a missing row is not reported as an
            ' exception.
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            ' A DALException is rethrown unchanged so that it is not wrapped a second time by the
            ' general catch.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then dataReader.Close()
        End Try

        Return objInstance
    End Function
    ''' <summary>
    ''' Mettre à jour une instance de groupe d'unicité par son owner id
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <remarks></remarks>
    Public Sub UpdatInstanceGrpUnicite(objInstance As InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.UpdatInstanceGrpUnicite
        Dim cmd As OracleDataAccessCommand = Nothing

        Try
            With objInstance
                ' Starts no transaction of its own, unlike DeleteInstanceGrpUnicite, so commit is
                ' left to the caller's transaction.
                cmd = CreateOracleTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "IdProprietaire", OracleDbType.Int64, .IdProprietaire)
                AddParamToCommand(cmd, "ListIdsModeles", OracleDbType.Varchar2, .ListIdsModeles)

                ' The affected row count is not checked, so an owner id with no row updates
                ' nothing and raises no error.
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    '''  enregistrer une instance de groupe d'unicité
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <remarks></remarks>
    Public Sub SaveInstanceGrpUnicite(objInstance As InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.SaveInstanceGrpUnicite
        Dim cmd As OracleDataAccessCommand = Nothing
        Try
            With objInstance
                ' Inserts with no prior lookup, so calling it for an owner that already has a row
                ' adds a second row unless a database constraint rejects it.
                cmd = CreateOracleTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "IdProprietaire", OracleDbType.Int64, .IdProprietaire)
                AddParamToCommand(cmd, "ListIdsModeles", OracleDbType.Varchar2, .ListIdsModeles)

                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' supprimer une instance de groupe d'unicité par son identifiant
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <remarks></remarks>
    Public Sub DeleteInstanceGrpUnicite(Id As Long) Implements IGrpUniciteInstanceDAL.DeleteInstanceGrpUnicite
        Dim cmd As OracleDataAccessCommand = Nothing
        Dim transactionStartedHere As Boolean

        ' When the caller already has a transaction open, the delete joins it and leaves commit or
        ' rollback to the caller; otherwise it wraps the single statement in its own transaction.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            cmd = CreateOracleTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "Id", OracleDbType.Int64, Id)

            ' Deletes by row Id, not by owner id; an unknown Id deletes nothing and is not an
            ' error.
            cmd.ExecuteNonQuery()

            ' The commit sits inside the Try so that a failed commit also reaches the rollback
            ' below.
            If transactionStartedHere Then Session.CommitTransaction()
        Catch ex As Exception
            ' Rolls back only a transaction this method began; a caller's transaction is left for
            ' the caller to undo.
            If transactionStartedHere Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceGrpUnicite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteInstanceGrpUnicite") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' charger les instances de groupe d'unicité dont la liste des modèles contient le modèle
    ''' </summary>
    ''' <param name="idModele"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchInstancecGrpUniciteListByModel(idModele As Long) As System.Collections.Generic.List(Of InstanceGrpUniciteMetadonnee) Implements IGrpUniciteInstanceDAL.FetchInstancecGrpUniciteListByModel

        Dim objInstanceList = New List(Of InstanceGrpUniciteMetadonnee)()
        ' idModele is a Long, so its text holds only digits and an optional minus sign; the LIKE
        ' narrows rows on the server and the regex below does the exact test.
        Dim request As String = "select Id, IdProprietaire, ListIdsModeles from GED_INSTANCEGRPUNICITE WHERE LISTIDSMODELES like '%" + idModele.ToString + "%'"
        Dim dataReader As OracleDataReader = Nothing
        Dim cmd As OracleDataAccessCommand = Nothing

        Try
            cmd = CreateOracleTextCommand(request, DataSourceConnection)
            Session.BindToTransaction(cmd)

            dataReader = cmd.ExecuteReader()

            ' LIKE also matches the id inside longer ids (12 in 112), so only rows where the id
            ' stands as a whole number are kept. When none match, the result is an empty list,
            ' not Nothing.
            While dataReader.Read()
                ' Null lists are skipped before GetString, which would throw on a database null.
                ' The lookarounds require a non-digit or the string edge on both sides of the id,
                ' so for idModele 12 a list holding 5 and 12 passes while one holding 120 and 312
                ' fails.
                If Not dataReader.IsDBNull(2) AndAlso Regex.IsMatch(dataReader.GetString(2), "(?<![0-9])" & Regex.Escape(idModele.ToString) & "(?![0-9])") Then
                    objInstanceList.Add(CreateInstanceFromDataReader(dataReader))
                End If
            End While

        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstancecGrpUniciteListByModel'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstancecGrpUniciteListByModel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstancecGrpUniciteListByModel") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then dataReader.Close()

        End Try

        Return objInstanceList
    End Function
#End Region
#End Region

#Region " Méthodes Privées "
    ''' <summary>
    ''' charger une instance de groupe d'unicité a partir du resultat du reader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateInstanceFromDataReader(ByRef objReader As OracleDataReader) As InstanceGrpUniciteMetadonnee
        ' Reads columns by position, so any query feeding it must select Id, IdProprietaire,
        ' ListIdsModeles in that order. Id is read without a null check; a null owner or list
        ' leaves that property at its default.
        Dim obj As InstanceGrpUniciteMetadonnee = New InstanceGrpUniciteMetadonnee

        With objReader
            obj.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then obj.IdProprietaire = .GetInt64(1)
            ' The list is stored after EncodeString, while the model regex above tests the raw
            ' column text.
            If Not .IsDBNull(2) Then obj.ListIdsModeles = EncodeString(.GetString(2))
        End With

        Return obj
    End Function

#End Region


End Class
