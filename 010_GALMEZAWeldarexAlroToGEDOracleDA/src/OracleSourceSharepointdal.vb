' Reads and writes SharePoint import sources in the Oracle table SP_SOURCE_IMPORTATION, and the
' links between those sources and users in SP_SOURCE_USAGER. Each method builds an OracleCommand
' on the session connection, binds it to the session transaction, adds its parameters and runs it.
' The write methods open a transaction and commit or roll it back only when none is active yet.
' The read methods just join whatever transaction is open. Rows become SourceSharePoint objects
' through CreateSourceSharePointFromDataReader, which relies on the column order of
' SQLFETCHSOURCESHAREPOINT. Failures are logged and rethrown as DALException, except the not-found
' case in FetchSourceSharePoint.
Option Explicit On
Option Strict On


Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Collections.Generic
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleSourceSharePointDAL
    Inherits BaseDAL
    Implements ISourceSharePointDAL
#Region "Constantes"
    ''' <summary>
    ''' Template for error messages: String.Format puts the method name into {0}, and the caught
    ''' exception's Message is then appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Shared by FetchSourceSharePoint, which appends " WHERE id = :id", and
    ''' FetchSourceSharePointList, which uses it unfiltered and unordered.
    ''' CreateSourceSharePointFromDataReader reads ordinals 0 to 10, so reordering or inserting
    ''' columns here also requires changing that method.
    ''' </summary>
    Private Const SQLFETCHSOURCESHAREPOINT As String = "SELECT ID, DESCRIPTION, ADRESSE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOMSITE, NOMDOSSIER, IDDOSSIER, IDDRIVE " _
                                                    & "FROM SP_SOURCE_IMPORTATION"
    ''' <summary>
    ''' One logger shared by every instance of the class.
    ''' </summary>
    Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Joins users to the source through SP_SOURCE_USAGER, keeping only users whose HiddenUser is
    ''' NULL or '0'. Any other value hides the user from the result.
    ''' </summary>
    Private Const FETCH_USERLIST_IN_SOURCE_SQL As String = "select PGDOC_Usager.Username from SP_SOURCE_IMPORTATION, PGDOC_Usager, SP_SOURCE_USAGER where PGDOC_Usager.Id = SP_SOURCE_USAGER.IdUsager and SP_SOURCE_IMPORTATION.Id = SP_SOURCE_USAGER.IdSource and SP_SOURCE_IMPORTATION.ID = :idsource and (PGDOC_Usager.HiddenUser is Null or PGDOC_Usager.HiddenUser = '0') "
    ''' <summary>
    ''' Anonymous PL/SQL block that looks up the user's Id by name and inserts the link in one round
    ''' trip. If no user has that name, SELECT INTO raises NO_DATA_FOUND, and if several do it
    ''' raises TOO_MANY_ROWS. Either error reaches AssignUserToSource's Catch.
    ''' </summary>
    Private Const ASSIGN_USER_TO_SOURCE_SQL As String = " DECLARE    userId NUMBER(16); " & _
                                                        " BEGIN    select Id into userId from PGDOC_Usager where Username = :username;" & _
                                                        "    insert into SP_SOURCE_USAGER(IdSource, IdUsager) values (:sourceid, userId); END;"
    ''' <summary>
    ''' Same lookup as the assign block, followed by a delete. An unknown username raises
    ''' NO_DATA_FOUND, but removing a link that does not exist deletes zero rows without an error.
    ''' </summary>
    Private Const REMOVE_USER_FROM_SOURCE_SQL As String = " DECLARE    usagerId NUMBER(16); " _
                                                        & " BEGIN    select Id into usagerId from PGDOC_Usager where username = :username;" _
                                                        & "    delete from SP_SOURCE_USAGER where IdSource = :sourceid and IdUsager = usagerId; END;"
#End Region

#Region "Proprietes"
    Private ReadOnly Property ConnexionOracle As OracleConnection
        Get
            ' Requires the session connection to be an OracleConnection; any other type makes
            ' CType throw InvalidCastException.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Supprimer une source sharepoint
    ''' </summary>
    Private Sub DeleteSourceSharePoint(id As Long) Implements ISourceSharePointDAL.DeleteSourceSharePoint
        Dim strSQL As String
        strSQL = "DELETE FROM SP_SOURCE_IMPORTATION WHERE id = :id"

        Dim Cmd As OracleCommand = Nothing
        Dim bHasStartedNewTransaction As Boolean

        ' Only when TransactionState is NoTransaction does this method open its own
        ' transaction, and only then does it commit or roll back. Otherwise the caller's
        ' transaction stays open and the caller decides its outcome.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasStartedNewTransaction = True
            Session.BeginTransaction()
        End If
        Try
            Cmd = OracleCommon.CreateOracleTextCommand(strSQL, ConnexionOracle)
            ' Binding to the session transaction before execution makes the delete part of the
            ' transaction opened above or of the caller's transaction.
            Session.BindToTransaction(Cmd)
            OracleCommon.AddParamToCommand(Cmd, "id", OracleDbType.Int64, id)
            ' The affected row count is not checked, so an id with no row completes without any
            ' error.
            Cmd.ExecuteNonQuery()

            If bHasStartedNewTransaction = True Then Session.CommitTransaction()
        Catch ex As Exception
            ' A rollback happens only for a transaction this call opened. An enclosing transaction
            ' is left for its owner to roll back.
            If bHasStartedNewTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSourceSharePoint'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSourceSharePoint") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Chercher une source sharepoint
    ''' </summary>
    Private Function FetchSourceSharePoint(id As Long) As SourceSharePoint Implements ISourceSharePointDAL.FetchSourceSharePoint

        Dim item As SourceSharePoint = Nothing
        Dim Reader As OracleDataReader = Nothing
        ' The command and parameter are created before the Try. A failure here therefore reaches
        ' the caller as the raw exception rather than as a DALException.
        Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSOURCESHAREPOINT & " WHERE id = :id", ConnexionOracle)
        Session.BindToTransaction(Cmd)
        OracleCommon.AddParamToCommand(Cmd, "id", OracleDbType.Int64, id)

        Try
            ' SingleRow suits a lookup by id: at most the first row is read.
            Reader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
            If Reader.Read() Then
                item = CreateSourceSharePointFromDataReader(Reader)
            Else
                ' Raised inside the Try on purpose. The next Catch rethrows it unchanged, so
                ' callers can tell "no such id" apart from the DALException used for other
                ' failures.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la source SharePoint ID #" & id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSourceSharePoint'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSourceSharePoint") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
        ' On a normal return item is never Nothing, because the no-row case throws instead.
        Return item

    End Function
    ''' <summary>
    ''' Obtenir la liste des sources sharepoint
    ''' </summary>
    Private Function FetchSourceSharePointList() As SortableBindingList(Of SourceSharePoint) Implements ISourceSharePointDAL.FetchSourceSharePointList
        ' An empty table yields an empty list, not Nothing.
        Dim result As New SortableBindingList(Of SourceSharePoint)()
        Dim Reader As OracleDataReader = Nothing
        Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHSOURCESHAREPOINT, ConnexionOracle)
        Session.BindToTransaction(Cmd)
        Try
            Reader = Cmd.ExecuteReader()
            While Reader.Read()
                result.Add(CreateSourceSharePointFromDataReader(Reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSourceSharePointList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSourceSharePointList") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Obtenir la liste des usagers d'une source
    ''' </summary>
    Function FetchUserListInSource(idSource As Long) As List(Of String) Implements ISourceSharePointDAL.FetchUserListInSource
        ' Unlike the other methods, this one builds its command by hand and leaves BindByName at
        ' the provider default. That is harmless here because the query has a single bind,
        ' :idsource.
        Dim Cmd As OracleCommand = Nothing
        Dim resultList As List(Of String) = New List(Of String)()
        Dim OraReader As OracleDataReader = Nothing
        Try
            Cmd = New OracleCommand()
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = FETCH_USERLIST_IN_SOURCE_SQL
            Cmd.Connection = CType(Session.Connection, OracleConnection)
            Session.BindToTransaction(Cmd)

            OracleCommon.AddParamToCommand(Cmd, "idsource", OracleDbType.Int64, idSource)

            OraReader = Cmd.ExecuteReader()
            While OraReader.Read()
                ' Usernames go through the inherited EncodeString, just like the text columns in
                ' CreateSourceSharePointFromDataReader.
                resultList.Add(EncodeString(OraReader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("impossible d'obtenir la liste des usagers pour la source ID: " & idSource.ToString(), ex)
            ' Unlike the source methods, this message does not use the ERRORMESSAGE template; it
            ' names only the source id.
            Throw New DALException("impossible d'obtenir la liste des usagers pour la source ID: " & idSource.ToString(), ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            If OraReader IsNot Nothing AndAlso Not OraReader.IsClosed Then OraReader.Close()
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Associer une source à un usager
    ''' </summary>
    Sub AssignUserToSource(username As String, sourceid As Long) Implements ISourceSharePointDAL.AssignUserToSource
        Dim bHasStartedNewTransaction As Boolean

        ' Same ownership rule as DeleteSourceSharePoint: commit and rollback below apply only when
        ' this call opened the transaction.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasStartedNewTransaction = True
            Session.BeginTransaction()
        End If
        Dim Cmd As OracleCommand = Nothing
        Try
            Cmd = New OracleCommand()
            Cmd.CommandText = ASSIGN_USER_TO_SOURCE_SQL
            ' Named binding matches each OracleParameter to its :placeholder by name rather than
            ' by the order in which parameters were added to the collection.
            Cmd.BindByName = True
            Cmd.Connection = CType(Session.Connection, OracleConnection)
            Session.BindToTransaction(Cmd)

            Cmd.CommandType = CommandType.Text

            OracleCommon.AddParamToCommand(Cmd, "username", OracleDbType.Varchar2, username)
            OracleCommon.AddParamToCommand(Cmd, "sourceid", OracleDbType.Int64, sourceid)

            ' Both the lookup and the insert run as one PL/SQL call, so a failed lookup inserts
            ' nothing.
            Cmd.ExecuteNonQuery()
            If bHasStartedNewTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bHasStartedNewTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Impossible d'assigner l'usager à la source (" & username & "," & sourceid.ToString() & ")", ex)
            ' The message includes both the username and the source id so a failing pair can be
            ' identified.
            Throw New DALException("Impossible d'assigner l'usager à la source (" & username & "," & sourceid.ToString() & ")", ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Enlever un usager d'une source
    ''' </summary>
    Sub RemoveUserFromSource(username As String, sourceid As Long) Implements ISourceSharePointDAL.RemoveUserFromSource
        Dim bHasStartedNewTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasStartedNewTransaction = True
            Session.BeginTransaction()
        End If
        Dim Cmd As OracleCommand = Nothing
        Try
            Cmd = New OracleCommand
            Cmd.CommandText = REMOVE_USER_FROM_SOURCE_SQL

            Cmd.CommandType = CommandType.Text
            Cmd.Connection = CType(Session.Connection, OracleConnection)
            Session.BindToTransaction(Cmd)
            ' Setting BindByName after BindToTransaction is fine because it only has to be in
            ' place before ExecuteNonQuery.
            Cmd.BindByName = True

            OracleCommon.AddParamToCommand(Cmd, "username", OracleDbType.Varchar2, username)
            OracleCommon.AddParamToCommand(Cmd, "sourceid", OracleDbType.Int64, sourceid)

            Cmd.ExecuteNonQuery()
            If bHasStartedNewTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bHasStartedNewTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("impossible d'enlever l'usager " & username & " de la source " & sourceid.ToString(), ex)
            Throw New DALException("impossible d'enlever l'usager " & username & " de la source " & sourceid.ToString(), ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserer une source sharepoint
    ''' </summary>
    Private Function InsertSourceSharePoint(newObj As SourceSharePoint) As SourceSharePoint Implements ISourceSharePointDAL.InsertSourceSharePoint

        Dim bHasStartedNewTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasStartedNewTransaction = True
            Session.BeginTransaction()
        End If

        Dim Cmd As OracleCommand = Nothing

        Try

            ' BindByName stays at the provider default here, so parameters bind by position. They
            ' must be added in the same order as the placeholders in the block: description
            ' through iddrive, then IDRETURN. That order is also why names like "Creele" still
            ' reach :creele despite the different case.
            Cmd = New OracleCommand With {
                .CommandType = CommandType.Text,
                .Connection = ConnexionOracle
                }

            Session.BindToTransaction(Cmd)

            ' RETURNING Id INTO :IDRETURN sends the newly generated key back through the output
            ' parameter added after the input values.
            Cmd.CommandText = " DECLARE    IDRETURN NUMBER(16); " &
                              "BEGIN    INSERT INTO SP_SOURCE_IMPORTATION (description, adresse, creele, creepar, modifiele, modifiepar, nomsite, nomdossier, iddossier, iddrive) " &
                              "     VALUES (:description, :adresse, :creele, :creepar, :modifiele, :modifiepar, :nomsite, :nomdossier, :iddossier, :iddrive) " &
                              "      returning Id into :IDRETURN; END;"

            With newObj
                OracleCommon.AddParamToCommand(Cmd, "description", OracleDbType.Varchar2, .Description)
                OracleCommon.AddParamToCommand(Cmd, "adresse", OracleDbType.Varchar2, .Adresse)
                ' Must stay before the four audit parameters, so that the values this call sets on
                ' newObj are the ones bound for creele, creepar, modifiele and modifiepar.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(Cmd, "Creele", OracleDbType.Date, .CreerLe)
                OracleCommon.AddParamToCommand(Cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(Cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(Cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(Cmd, "nomsite", OracleDbType.Varchar2, .NomSite)
                OracleCommon.AddParamToCommand(Cmd, "nomdossier", OracleDbType.Varchar2, .NomDossier)
                OracleCommon.AddParamToCommand(Cmd, "iddossier", OracleDbType.Varchar2, .IdDossier)
                OracleCommon.AddParamToCommand(Cmd, "iddrive", OracleDbType.Varchar2, .IdDrive)
            End With
            ' Added last so that, under positional binding, it lines up with :IDRETURN, the last
            ' placeholder in the text.
            Dim prmId As New OracleParameter("IDRETURN", OracleDbType.Int64) With {.Direction = ParameterDirection.Output}
            Cmd.Parameters.Add(prmId)
            Cmd.ExecuteNonQuery()

            If bHasStartedNewTransaction = True Then Session.CommitTransaction()

            ' The output value is a provider type, so it is converted through its string form: a
            ' returned key of 42 becomes "42" and then newObj.Id = 42.
            newObj.Id = Long.Parse(prmId.Value.ToString)
        Catch ex As Exception
            If bHasStartedNewTransaction = True Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSourceSharePoint'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSourceSharePoint") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try

        ' Returns the same instance that was passed in, now carrying the database Id and the audit
        ' values set above.
        Return newObj

    End Function

    ''' <summary>
    ''' Mise à jour d'une source sharepoint
    ''' </summary>
    Private Sub UpdateSourceSharePoint(obj As SourceSharePoint) Implements ISourceSharePointDAL.UpdateSourceSharePoint
        Dim Cmd As OracleCommand = Nothing

        Dim bHasStartedNewTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasStartedNewTransaction = True
            Session.BeginTransaction()
        End If

        Try

            Cmd = New OracleCommand With {
                .CommandType = CommandType.Text,
                .Connection = ConnexionOracle
            }
            Session.BindToTransaction(Cmd)
            ' creele and creepar are not in the SET list, so an update never changes creation
            ' data. The placeholder order here is also the order in which parameters are added
            ' below.
            Cmd.CommandText = "UPDATE SP_SOURCE_IMPORTATION SET description=:description, adresse=:adresse, modifiele=:modifiele, modifiepar=:modifiepar, nomsite=:nomsite, nomdossier=:nomdossier, iddossier=:iddossier, iddrive=:iddrive " _
                            & " WHERE id = :IdData"

            With obj
                OracleCommon.AddParamToCommand(Cmd, "description", OracleDbType.Varchar2, .Description)
                OracleCommon.AddParamToCommand(Cmd, "adresse", OracleDbType.Varchar2, .Adresse)
                ' Called before ModifieLe and ModifiePar are read, so the values it sets are the
                ' ones written.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(Cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(Cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(Cmd, "nomsite", OracleDbType.Varchar2, .NomSite)
                OracleCommon.AddParamToCommand(Cmd, "nomdossier", OracleDbType.Varchar2, .NomDossier)
                OracleCommon.AddParamToCommand(Cmd, "iddossier", OracleDbType.Varchar2, .IdDossier)
                OracleCommon.AddParamToCommand(Cmd, "iddrive", OracleDbType.Varchar2, .IdDrive)
                ' IdData is added last to match the WHERE placeholder. An Id with no row updates
                ' nothing, and no error is raised since the row count is not checked.
                OracleCommon.AddParamToCommand(Cmd, "IdData", OracleDbType.Int64, .Id)
            End With
            Cmd.ExecuteNonQuery()

            If bHasStartedNewTransaction = True Then Session.CommitTransaction()
        Catch ex As Exception
            If bHasStartedNewTransaction = True Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSourceSharePoint'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSourceSharePoint") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try

    End Sub

#Region "Méthodes privées"
    ''' <summary>
    ''' Composer un objet SourceSharePoint sur la base des informations transmises dans un DataReader
    ''' </summary>
    ''' <param name="objReader">DataReader à partir du quel on effectue la reconstitution de la classe</param>
    Private Function CreateSourceSharePointFromDataReader(ByRef objReader As OracleDataReader) As SourceSharePoint
        ' Maps one reader row to a SourceSharePoint by column ordinal, following the SELECT list
        ' in SQLFETCHSOURCESHAREPOINT. Columns 0 to 2 are read without a NULL check, so ID,
        ' DESCRIPTION and ADRESSE are expected to be non-NULL; a NULL in any of them makes the Get
        ' call throw.
        Dim newObj As New SourceSharePoint()


        With objReader
            newObj.Id = .GetInt64(0)
            newObj.Description = EncodeString(.GetString(1))
            newObj.Adresse = EncodeString(.GetString(2))
            ' From here on, a NULL column leaves the matching property at whatever value a new
            ' SourceSharePoint starts with.
            If Not .IsDBNull(3) Then newObj.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then newObj.CreerPar = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then newObj.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then newObj.ModifiePar = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then newObj.NomSite = EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then newObj.NomDossier = EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then newObj.IdDossier = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then newObj.IdDrive = EncodeString(.GetString(10))
        End With

        Return newObj
    End Function

#End Region

End Class
