' Reads, lists, inserts and deletes event rows in the Oracle EVENEMENT table, and runs a filtered
' event-history search that joins each event to its object, convention and calendar data. Every
' public method follows the same path: it builds a command on the session's Oracle connection,
' enlists it in the session's current transaction, adds parameters, executes, and maps each row
' through one of two private mappers. Each mapper reads columns by position, so it is tied to the
' column order of its SELECT constant. The two writing methods open and end a transaction only
' when the session has none, and otherwise leave commit and rollback to the caller. Unexpected
' failures are logged and rethrown as DALException; a missing single row raises
' RecordInexistantException instead.
Imports System.Collections.Generic
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Data

Public Class OracleEvenementDAL
    Inherits BaseDAL
    Implements IEvenementDAL

    ''' <summary>
    ''' Format text for wrapped errors: {0} receives the calling method's name, and the original
    ''' exception message is appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String =
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Base query that callers extend with a WHERE clause. Column order (ID, TYPE, USAGER,
    ''' SURVENULE, IDENTITE, TYPEENTITE, TITREENTITE, hasHistory) must match the indexes 0 to 7 read
    ''' in CreateEvenementFromDataReader. hasHistory holds the first matching HISTORY id (ROWNUM =
    ''' 1), so it is non-null exactly when at least one history row exists.
    ''' </summary>
    Private Const SQLFETCHEVENEMENT As String =
        "SELECT ID, TYPE, USAGER, SURVENULE, IDENTITE, TYPEENTITE, TITREENTITE, " & _
        "(SELECT IDhistory FROM HISTORY WHERE EVENEMENT.ID = HISTORY.IDEVENEMENT and ROWNUM = 1) as hasHistory " & _
        "FROM EVENEMENT"

    ''' <summary>
    ''' History search query that GetHistoriqueEvenements extends with AND clauses, which is why it
    ''' ends in a WHERE with a trailing space. The inner join on CONVENTION drops events whose
    ''' entity has no object with a convention. Columns 0 to 25 are read by position in
    ''' CreateHistoriqueEvenementsFromDataReader, so inserting or reordering a column shifts every
    ''' later index there.
    ''' </summary>
    Private Const SQLFETCHHistEven As String =
        " SELECT	CONVENTION.OBJETID, CONVENTION.CODE, EVENEMENT.ID, EVENEMENT.IDENTITE, CODECLASSIFICATION.CODE, EVENEMENT.TITREENTITE, " & _
        "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
        "       CALENDRIER.ETAT, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, CALENDRIER.NUMEROSEQUENCE, EVENEMENT.TYPE, EVENEMENT.USAGER, EVENEMENT.SURVENULE, OBJET.TYPE, " & _
        "       FICHIER.DATEDUDOCUMENT, SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT, SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, " & _
        "       DOSSIER.DATEOUVERTURE, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, SYGID_CONTENANT.NOCONTENANT, " & _
        "       EMAIL.DATEDUDOCUMENT, WOFL_TASK.TRANSMITTEDDATE, " & _
        "(SELECT IDhistory FROM HISTORY WHERE EVENEMENT.ID = HISTORY.IDEVENEMENT and ROWNUM = 1) as hasHistory " & _
        "FROM	EVENEMENT " & _
        "       LEFT OUTER JOIN OBJET ON EVENEMENT.IDENTITE = OBJET.ID " & _
        "		INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
        "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
        "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
        "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " & _
        "       LEFT OUTER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID " & _
        "       LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & _
        "       LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & _
        "       LEFT OUTER JOIN DOSSIER ON OBJET.ID = DOSSIER.OBJETID " & _
        "       LEFT OUTER JOIN SYGID_CONTENUSOMMAIRE ON OBJET.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE " & _
        "       LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENUSOMMAIRE.IDCONTENANT = SYGID_CONTENANT.IDCONTENANT " & _
        "       LEFT OUTER JOIN EMAIL ON OBJET.ID = EMAIL.OBJETID " & _
        "       LEFT OUTER JOIN WOFL_TASK ON OBJET.ID = WOFL_TASK.IDTASK " & _
        "WHERE	OBJET.IDCONVENTION = :IdConvention AND EVENEMENT.TYPEENTITE = 1 "

    ''' <summary>
    ''' Shared by all instances; every method logs through it before wrapping an exception.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Public Sub New()
        'Constructeur par defaut (aucune instruction)
    End Sub

    ''' <summary>
    ''' Deletes one event by ID. ExecuteNonQuery's affected-row count is ignored, so an ID with no
    ''' row completes without error.
    ''' </summary>
    Public Sub DeleteEvenement(ByVal evenementID As Int64) Implements IEvenementDAL.DeleteEvenement
        Dim oCmd As OracleCommand = Nothing
        Dim bHasTransaction As Boolean

        ' Starts a local transaction only when the caller has none; bHasTransaction then records
        ' that this method owns it and must commit or roll it back.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bHasTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Oracle accepts DELETE without FROM. The command is enlisted in the session
            ' transaction before execution so it runs inside whichever transaction is active.
            oCmd = OracleCommon.CreateOracleTextCommand("DELETE EVENEMENT WHERE id = :ID", DataSourceConnection)
            Session.BindToTransaction(oCmd)

            OracleCommon.AddParamToCommand(oCmd, "ID", OracleDbType.Int64, evenementID)

            oCmd.ExecuteNonQuery()
            If bHasTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method opened; a caller-owned transaction is left
            ' for the caller to end after the DALException propagates.
            If bHasTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEvenement") & ex.Message, ex)
        Finally
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the event with the given ID, or raises RecordInexistantException when no row
    ''' matches.
    ''' </summary>
    Public Function GetEvenement(ByVal evenementID As Int64) As Evenement Implements IEvenementDAL.GetEvenement
        Dim oEvenement As Evenement
        Dim oCmd As OracleCommand = Nothing
        Dim oReader As OracleDataReader = Nothing

        ' The command is created before the Try block, so an exception raised while building it
        ' propagates unlogged and unwrapped.
        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHEVENEMENT & " WHERE ID = :ID", DataSourceConnection)
        Session.BindToTransaction(oCmd)

        OracleCommon.AddParamToCommand(oCmd, "ID", OracleDbType.Int64, evenementID)

        Try
            ' SingleRow limits the reader to the first row; ID is expected to be unique.
            oReader = oCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oReader.Read() Then
                oEvenement = CreateEvenementFromDataReader(oReader)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with Evenement ID #" & evenementID)
            End If
        Catch ex1 As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenement") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only if it was opened and is still open; the
            ' command is disposed in every case.
            If oReader IsNot Nothing AndAlso Not (oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
        End Try
        Return oEvenement
    End Function

    ''' <summary>
    ''' Looks up an event of type 23 attached to the given object ID; with SingleRow only the first
    ''' row the database returns is mapped, in no defined order.
    ''' </summary>
    Public Function GetEvenementApprobation(ByVal objectID As Int64) As Evenement Implements IEvenementDAL.GetEvenementApprobation
        Dim oEvenement As Evenement
        Dim oCmd As OracleCommand = Nothing
        Dim oReader As OracleDataReader = Nothing

        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHEVENEMENT & " WHERE IDENTITE = :objectID AND TYPE = 23", DataSourceConnection)
        Session.BindToTransaction(oCmd)

        OracleCommon.AddParamToCommand(oCmd, "objectID", OracleDbType.Int64, objectID)

        Try
            oReader = oCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oReader.Read() Then
                oEvenement = CreateEvenementFromDataReader(oReader)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with object ID #" & objectID)
            End If
        Catch ex1 As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenemenApprobation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenementApprobation") & ex.Message, ex)
        Finally
            If oReader IsNot Nothing AndAlso Not (oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
        End Try
        Return oEvenement
    End Function

    ''' <summary>
    ''' Returns the latest event of type 22 or 23 for the object: rows are sorted by SURVENULE
    ''' descending and SingleRow keeps only the first, which is the most recent.
    ''' </summary>
    Public Function GetEvenementApprobationDesapprovation(objectID As Int64) As Evenement Implements IEvenementDAL.GetEvenementApprobationDesapprovation
        Dim oEvenement As Evenement
        Dim oCmd As OracleCommand = Nothing
        Dim oReader As OracleDataReader = Nothing

        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHEVENEMENT & " WHERE IDENTITE = :objectID AND TYPE IN (22, 23) ORDER BY SURVENULE DESC", DataSourceConnection)
        Session.BindToTransaction(oCmd)

        OracleCommon.AddParamToCommand(oCmd, "objectID", OracleDbType.Int64, objectID)

        Try
            oReader = oCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oReader.Read() Then
                oEvenement = CreateEvenementFromDataReader(oReader)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with object ID #" & objectID)
            End If
        Catch ex1 As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetEvenemenApprobation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEvenementApprobation") & ex.Message, ex)
        Finally
            If oReader IsNot Nothing AndAlso Not (oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
        End Try
        Return oEvenement
    End Function

    Public Function GetListeEvenementConvention(conventionID As Long) As EvenementList Implements IEvenementDAL.GetListeEvenementConvention
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Lists events of one entity type, optionally narrowed by event type, and then either by a
    ''' single entity ID or by every task of a task group.
    ''' </summary>
    Public Function GetListeEvenement(ByVal IDEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal typeEventSelect As Integer, ByVal groupTask As Long) As EvenementList Implements IEvenementDAL.GetListeEvenement

        Dim oList As New EvenementList
        Dim oCmd As New OracleCommand
        Dim oReader As OracleDataReader = Nothing

        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHEVENEMENT & " WHERE TYPEENTITE = :typeEntite", Me.DataSourceConnection)
        Me.Session.BindToTransaction(oCmd)

        OracleCommon.AddParamToCommand(oCmd, "typeEntite", OracleDbType.Int32, CInt(typeEntite))

        ' For an Integer, Nothing is 0, so a typeEventSelect of 0 adds no event-type filter and
        ' any other value filters on TYPE.
        If typeEventSelect <> Nothing Then

            oCmd.CommandText = oCmd.CommandText & " AND TYPE= :typeEvenSelect"
            OracleCommon.AddParamToCommand(oCmd, "typeEvenSelect", OracleDbType.Int32, typeEventSelect)

        End If

        ' A negative groupTask selects the single-entity path. For example, groupTask = -1 and
        ' IDEntite = 42 append "AND IDENTITE = :idEntite" bound to 42. A groupTask of 0 or more
        ' matches every entity whose ID is a task of that group, and IDEntite is then ignored.
        If groupTask < 0 Then

            oCmd.CommandText = oCmd.CommandText & " AND IDENTITE = :idEntite"
            OracleCommon.AddParamToCommand(oCmd, "idEntite", OracleDbType.Int64, IDEntite)
        Else
            oCmd.CommandText = oCmd.CommandText & " AND IDENTITE IN (SELECT IDTASK FROM WOFL_TASK WHERE GROUPTASK = :groupTask)"
            OracleCommon.AddParamToCommand(oCmd, "groupTask", OracleDbType.Int64, groupTask)
        End If

        Try

            oReader = oCmd.ExecuteReader()

            While oReader.Read()
                oList.Add(CreateEvenementFromDataReader(oReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeEvenement'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeEvenement") & ex.Message, ex)
        Finally
            If Not (oReader Is Nothing) AndAlso (Not oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If (Not oCmd Is Nothing) Then
                oCmd.Dispose()
            End If
        End Try
        Return oList

    End Function

    ''' <summary>
    ''' Lists events of one entity type and one event type whose SURVENULE is strictly later than
    ''' date_, so an event at exactly date_ is excluded.
    ''' </summary>
    Public Function GetListEventAfterDate(ByVal date_ As Date, ByVal typeEvent As TypeEvenement, ByVal typeEntite As GEDEntiteTypes) As EvenementList Implements IEvenementDAL.GetListEventAfterDate
        Dim oList As New EvenementList
        Dim oCmd As New OracleCommand
        Dim oReader As OracleDataReader = Nothing
        ' The parameters are added in the same order as their placeholders appear, which keeps
        ' them correct whether ODP.NET binds by position (its default) or by name.
        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHEVENEMENT & " WHERE TYPEENTITE=:typeEntite AND TYPE=:typeEvent and SURVENULE > :survenule", Me.DataSourceConnection)
        Me.Session.BindToTransaction(oCmd)
        OracleCommon.AddParamToCommand(oCmd, "typeEntite", OracleDbType.Int16, CInt(typeEntite))
        OracleCommon.AddParamToCommand(oCmd, "typeEvent", OracleDbType.Int16, CInt(typeEvent))
        OracleCommon.AddParamToCommand(oCmd, "survenule", OracleDbType.Date, date_)

        Try
            oReader = oCmd.ExecuteReader()
            While oReader.Read()
                oList.Add(CreateEvenementFromDataReader(oReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListEventAfterDate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListEventAfterDate") & ex.Message, ex)
        Finally
            If Not (oReader Is Nothing) AndAlso (Not oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If (Not oCmd Is Nothing) Then
                oCmd.Dispose()
            End If
        End Try
        Return oList
    End Function

    Public Function GetListeEvenementUsager(ByVal usager As String) As EvenementList Implements IEvenementDAL.GetListeEvenementUsager
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Inserts the event and writes the generated primary key back into the same object it returns.
    ''' </summary>
    Public Function InsertEvenement(ByVal newEvenement As Evenement) As Evenement Implements IEvenementDAL.InsertEvenement
        Dim oCmd As OracleCommand = Nothing
        Dim bHasTransaction As Boolean

        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            bHasTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' An anonymous PL/SQL block is used so that RETURNING ... INTO can pass the new ID out
            ' through the :IDRETURN bind variable.
            oCmd = OracleCommon.CreateOracleTextCommand(" DECLARE IDRETURN NUMBER(16); " &
                                              "BEGIN " &
                                              "INSERT INTO Evenement (TYPE, USAGER, SURVENULE, IDENTITE, TYPEENTITE, TITREENTITE) " &
                                              "VALUES (:TYPE, :USAGER, :SURVENULE, :IDENTITE, :TYPEENTITE, :TITREENTITE) " &
                                              "returning ID into :IDRETURN; " &
                                              "END; ", Me.DataSourceConnection)

            Session.BindToTransaction(oCmd)

            OracleCommon.AddParamToCommand(oCmd, "TYPE", OracleDbType.Int32, CInt(newEvenement.TypeEvenement))
            OracleCommon.AddParamToCommand(oCmd, "USAGER", OracleDbType.Varchar2, newEvenement.Usager)
            OracleCommon.AddParamToCommand(oCmd, "SURVENULE", OracleDbType.Date, newEvenement.SurvenuLe)
            OracleCommon.AddParamToCommand(oCmd, "IDENTITE", OracleDbType.Int64, newEvenement.IdEntite)
            OracleCommon.AddParamToCommand(oCmd, "TYPEENTITE", OracleDbType.Int32, newEvenement.TypeEntite)
            OracleCommon.AddParamToCommand(oCmd, "TITREENTITE", OracleDbType.Varchar2, newEvenement.TitreEntite)

            ' Parametre de retour
            Dim returnOracleParameter As New OracleParameter
            ' Output parameter that receives the new ID. Its value is read only after
            ' ExecuteNonQuery, then converted to text and parsed into a Long.
            returnOracleParameter.OracleDbType = OracleDbType.Int64
            returnOracleParameter.ParameterName = "IDRETURN"
            returnOracleParameter.Direction = ParameterDirection.Output
            oCmd.Parameters.Add(returnOracleParameter)
            ' Runs the block inside the session transaction. The ID is assigned to newEvenement
            ' before any commit, so on failure the object may already carry an ID that was rolled
            ' back.
            oCmd.ExecuteNonQuery()

            'Recuperation de la clé primaire nouvellement créée :
            newEvenement.IdEvenement = Long.Parse(returnOracleParameter.Value.ToString())

            ' Commits only a transaction opened above; otherwise the insert stays pending in the
            ' caller's transaction.
            If bHasTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertEvenement'", ex)
            ' The error is logged before the rollback, and the rollback happens only when this
            ' method owns the transaction.
            If bHasTransaction Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertEvenement") & ex.Message, ex)
        Finally
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try

        Return newEvenement
    End Function

    ''' <summary>
    ''' Maps one row shaped like SQLFETCHEVENEMENT into a new Evenement. Nullable columns are
    ''' skipped when NULL, so the matching properties keep their defaults.
    ''' </summary>
    Private Function CreateEvenementFromDataReader(ByRef objReader As OracleDataReader) As Evenement
        Dim oEvenement As New Evenement

        With objReader
            ' The ID is read without a null check, so column 0 must be non-null for every row this
            ' mapper receives.
            oEvenement.IdEvenement = .GetInt64(0)
            If Not .IsDBNull(1) Then
                oEvenement.TypeEvenement = CType(.GetInt32(1), TypeEvenement)
            End If
            If Not .IsDBNull(2) Then
                oEvenement.Usager = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                oEvenement.SurvenuLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                oEvenement.IdEntite = .GetInt64(4)
            End If
            If Not .IsDBNull(5) Then
                oEvenement.TypeEntite = CType(.GetInt32(5), GEDEntiteTypes)
            End If
            If Not .IsDBNull(6) Then
                oEvenement.TitreEntite = EncodeString(.GetString(6))
            End If
            ' NumberHistoryItem is set to 1 as a has-history flag, not as a count, because
            ' hasHistory yields at most one history id.
            If Not .IsDBNull(7) Then
                oEvenement.NumberHistoryItem = 1
            End If
        End With

        Return oEvenement
    End Function

    ''' <summary>
    ''' Casts the session's connection to OracleConnection; every command in this class runs on it.
    ''' CType throws if the session holds any other connection type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Builds the history search from SQLFETCHHistEven, adding an AND clause for each filter that
    ''' is supplied, then an optional row cap and a fixed sort. Empty lists, an empty Usagers string
    ''' and two unset dates each add no clause.
    ''' </summary>
    Public Function GetHistoriqueEvenements(idConvention As Long, TypesObjet As List(Of Integer), TypesEven As List(Of Integer), Usagers As String, dateModifDe As Date, dateModifA As Date, maxResults As Long, idList As List(Of Long)) As SortableBindingList(Of Evenement) Implements IEvenementDAL.GetHistoriqueEvenements
        Dim oList As New SortableBindingList(Of Evenement)
        Dim oCmd As New OracleCommand
        Dim oReader As OracleDataReader = Nothing

        oCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHHistEven, Me.DataSourceConnection)
        Me.Session.BindToTransaction(oCmd)

        ' This is the first placeholder in the base text. Later parameters are added in the same
        ' order their placeholders are appended, so the text and parameters stay aligned.
        OracleCommon.AddParamToCommand(oCmd, "IdConvention", OracleDbType.Int64, idConvention)

        ' Traitement des types d'objets concernés
        If TypesObjet.Count > 0 Then
            ' Object types are written into the SQL as integer literals rather than parameters.
            ' For example, {3, 5} produces "3,5," and, once the trailing comma is removed, " AND
            ' OBJET.TYPE IN (3,5)".
            Dim typesList As New StringBuilder
            typesList.Append(" AND OBJET.TYPE IN (")
            For Each [type] As Long In TypesObjet
                typesList.Append([type].ToString + ",")
            Next
            typesList.Remove(typesList.Length - 1, 1)
            typesList.Append(")")
            oCmd.CommandText = oCmd.CommandText + typesList.ToString
        End If

        ' Traitement des types d'évènements concernés
        If TypesEven.Count > 0 Then
            ' Same literal IN-list technique for event types; the trailing comma is cut before the
            ' closing parenthesis.
            Dim typesEvList As New StringBuilder
            typesEvList.Append(" AND EVENEMENT.TYPE IN (")
            For Each typeEven As Long In TypesEven
                typesEvList.Append(typeEven.ToString + ",")
            Next
            typesEvList.Remove(typesEvList.Length - 1, 1)
            typesEvList.Append(")")
            oCmd.CommandText = oCmd.CommandText + typesEvList.ToString
        End If

        ' Gestion de "Usager"
        If Not String.IsNullOrEmpty(Usagers) Then
            ' Usagers is a comma-separated list. Entries are not trimmed, so "a, b" matches the
            ' user " b" with its leading space. Split on a non-empty string returns at least one
            ' entry.
            Dim usagersList() As String = Usagers.Split(",")
            If usagersList.Count > 0 Then
                Dim typesList As New StringBuilder()
                Dim usagerIndex As Integer = 0
                typesList.Append(" AND EVENEMENT.USAGER IN (")
                For Each usager As String In usagersList
                    ' Each user gets its own numbered bind variable. For example, "a,b" appends "
                    ' AND EVENEMENT.USAGER IN (:usager0,:usager1)" and binds "a" and "b".
                    typesList.Append(":usager" & usagerIndex.ToString() & ",")
                    OracleCommon.AddParamToCommand(oCmd, "usager" & usagerIndex.ToString(), OracleDbType.Varchar2, usager.ToString)
                    usagerIndex += 1
                Next
                typesList.Remove(typesList.Length - 1, 1)
                typesList.Append(")")
                oCmd.CommandText = oCmd.CommandText + typesList.ToString
            End If
        End If

        ' Gestion de la date de modification
        If dateModifDe <> Nothing Or dateModifA <> Nothing Then
            ' An unset Date equals Nothing (its minimum value). When only one bound is given, the
            ' missing one is replaced by a fixed far-past or far-future date so the BETWEEN clause
            ' stays valid.
            If dateModifDe = Nothing Then
                dateModifDe = New Date(1753, 1, 1)
            End If
            If dateModifA = Nothing Then
                dateModifA = New Date(3000, 12, 31)
            End If
            oCmd.CommandText += " and EVENEMENT.SURVENULE between :dateModifDe and :dateModifA"
            OracleCommon.AddParamToCommand(oCmd, "dateModifDe", OracleDbType.Date, dateModifDe)
            ' The end bound is pushed to the last second of its day. A dateModifA at midnight
            ' becomes 23:59:59 of that same day, so events from the whole end day are included.
            OracleCommon.AddParamToCommand(oCmd, "dateModifA", OracleDbType.Date, dateModifA.AddDays(1).AddSeconds(-1))
        End If

        ' Parcours des ID d'objets extraits de la recherche
        If idList.Count > 0 Then
            ' Object IDs are joined with OR inside one parenthesised AND group. For example, {7,
            ' 9} gives " AND (OBJET.ID=7 OR OBJET.ID=9)".
            Dim idListBuilder As New System.Text.StringBuilder

            ' Each Long in idList is converted to text by this loop variable and concatenated as a
            ' literal.
            For Each str_idObjet As String In idList
                If idListBuilder.Length > 0 Then
                    idListBuilder.Append(" OR ")
                Else
                    idListBuilder.Append(" AND (")
                End If

                idListBuilder.Append("OBJET.ID=" + str_idObjet.ToString)
            Next
            idListBuilder.Append(")")

            oCmd.CommandText = oCmd.CommandText + idListBuilder.ToString
        End If

        ' Oracle assigns ROWNUM before ORDER BY. The cap therefore keeps the first maxResults rows
        ' found, and only those rows are then sorted. A value of 0 or less applies no cap.
        If maxResults > 0 Then
            oCmd.CommandText = oCmd.CommandText + " AND ROWNUM <= " + maxResults.ToString
        End If
        ' Appended last because ORDER BY must follow every WHERE condition.
        oCmd.CommandText = oCmd.CommandText + " ORDER BY EVENEMENT.IDENTITE, EVENEMENT.SURVENULE "

        Try
            oReader = oCmd.ExecuteReader()

            While oReader.Read()
                oList.Add(CreateHistoriqueEvenementsFromDataReader(Session, oReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetHistoriqueEvenements'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetHistoriqueEvenements") & ex.Message, ex)
        Finally
            If Not (oReader Is Nothing) AndAlso (Not oReader.IsClosed) Then
                oReader.Close()
                oReader.Dispose()
            End If
            If (Not oCmd Is Nothing) Then
                oCmd.Dispose()
            End If
        End Try
        Return oList
    End Function

    ''' <summary>
    ''' Maps one row shaped like SQLFETCHHistEven into an Evenement that also keeps the session.
    ''' Convention ID, calendar subdivision IDs and sequence number are held in locals only to build
    ''' the full classification code at the end.
    ''' </summary>
    Private Function CreateHistoriqueEvenementsFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As Evenement
        Dim oEvenement As New Evenement
        Dim idConv As Int64 = 0
        Dim Serie As Int64 = 0
        Dim Sous_serie As Int64 = 0
        Dim Subdivision As Int64 = 0
        Dim numseq As String = String.Empty
        With objReader
            oEvenement.OSession = oSession

            If Not .IsDBNull(0) Then
                idConv = .GetInt64(0)
            End If
            If Not .IsDBNull(1) Then
                oEvenement.Convention = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                oEvenement.IdEvenement = .GetInt64(2)
            End If
            If Not .IsDBNull(3) Then
                oEvenement.IdEntite = .GetInt64(3)
            End If
            If Not .IsDBNull(4) Then
                oEvenement.CodeClassification = EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                oEvenement.TitreEntite = EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                oEvenement.CodeUA = EncodeString(.GetString(6))
            End If
            If Not .IsDBNull(7) Then
                oEvenement.DescriptionUA = EncodeString(.GetString(7))
            End If
            If Not .IsDBNull(8) Then
                ' The calendar state arrives as a Decimal, is converted to an
                ' InitialEtatsCalendrier value, and is stored as that enum's name; a value with no
                ' named member is stored as its number.
                oEvenement.Etat = CType(Convert.ToInt32(.GetDecimal(8)), InitialEtatsCalendrier).ToString
            End If
            If Not .IsDBNull(9) Then
                Serie = .GetInt64(9)
            End If
            If Not .IsDBNull(10) Then
                Sous_serie = .GetInt64(10)
            End If
            If Not .IsDBNull(11) Then
                Subdivision = .GetInt64(11)
            End If
            If Not .IsDBNull(12) Then
                numseq = EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                oEvenement.TypeEvenement = CType(Convert.ToInt32(.GetDecimal(13)), TypeEvenement)
            End If
            If Not .IsDBNull(14) Then
                oEvenement.Usager = EncodeString(.GetString(14))
            End If
            ' The event time fills both DateEven and SurvenuLe.
            If Not .IsDBNull(15) Then
                oEvenement.DateEven = .GetDateTime(15)
                oEvenement.SurvenuLe = oEvenement.DateEven
            End If
            If Not .IsDBNull(16) Then
                oEvenement.TypeObjet = .GetDecimal(16)
            End If
            If Not .IsDBNull(17) Then
                oEvenement.DateDocumentFichier = .GetDateTime(17)
            End If
            If Not .IsDBNull(18) Then
                oEvenement.DateDocumentDocPhysique = .GetDateTime(18)
            End If
            If Not .IsDBNull(19) Then
                oEvenement.DateOuvertureDossPhysique = .GetDateTime(19)
            End If
            If Not .IsDBNull(20) Then
                oEvenement.DateOuvertureDossier = .GetDateTime(20)
            End If
            If Not .IsDBNull(21) Then
                oEvenement.IdContenuSommaire = .GetInt64(21)
            End If
            ' Column 22 (container number) is skipped here and read only below, for convention
            ' objects.
            If Not .IsDBNull(23) Then
                oEvenement.DateEmail = .GetDateTime(23)
            End If
            If Not .IsDBNull(24) Then
                oEvenement.DateTransmissionTache = .GetDateTime(24)
            End If
            If Not .IsDBNull(25) Then
                oEvenement.NumberHistoryItem = 1
            End If

            'Selon le type d'objet on vas chercher la date
            Select Case oEvenement.TypeObjet
                ' DateAff takes the date column that belongs to the object's type; object types
                ' not listed leave DateAff unset.
                Case GEDObjetTypes.Fichier
                    oEvenement.DateAff = oEvenement.DateDocumentFichier
                Case GEDObjetTypes.Dossier
                    oEvenement.DateAff = oEvenement.dateOuvertureDossier
                Case GEDObjetTypes.DocumentPhysique
                    oEvenement.DateAff = oEvenement.dateDocumentDocPhysique
                Case GEDObjetTypes.DossierPhysique
                    oEvenement.DateAff = oEvenement.dateOuvertureDossPhysique
                Case GEDObjetTypes.Email
                    oEvenement.DateAff = oEvenement.DateEmail
                Case GEDObjetTypes.Task
                    oEvenement.DateAff = oEvenement.DateTransmissionTache
            End Select

            ' For convention objects, the container number replaces the classification code when
            ' present; when it is NULL, the code from column 4 is kept.
            If oEvenement.TypeObjet = GEDObjetTypes.Convention Then
                If Not .IsDBNull(22) Then
                    oEvenement.CodeClassification = EncodeString(.GetString(22))
                End If
            Else
                ' For other objects, a non-empty code is expanded by
                ' Calendrier.FormaterCodeClassComplet using the subdivision IDs, convention ID and
                ' sequence number read above, which default to 0 or an empty string when their
                ' columns are NULL.
                If Not String.IsNullOrEmpty(oEvenement.CodeClassification) Then
                    oEvenement.CodeClassification = Calendrier.FormaterCodeClassComplet(oEvenement.CodeClassification, Serie, Sous_serie, Subdivision, idConv, numseq, Me.Session)
                End If
            End If

        End With

        Return oEvenement
    End Function

End Class
