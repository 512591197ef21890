' Reads and writes classification codes, which are rows of CODECLASSIFICATION forming a
' parent/child tree within a convention, and their links to retention rules in CODEREGLE, on the
' Oracle connection held by the session. Each CODECLASSIFICATION query repeats the same 17-column
' select list, and one position-based mapper turns each row into a CodeClassification. A second
' mapper reads the wide SQLFETCHREGLE list for linked rules. Insert, update and delete open a
' transaction only when the session has none, and commit or roll back only that one; otherwise
' they run inside the caller's transaction. Most failures are logged and wrapped in DALException,
' while not-found, duplicate-code and delete-refusal exceptions keep their own types.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports System.Runtime.CompilerServices
''' <summary>
''' Works against the connection and transaction of the Session it inherits. The instance keeps no
''' state of its own beyond the shared logger, so every method builds, runs and disposes its own
''' commands.
''' </summary>
Public Class OracleCodeClassificationDAL
    Inherits BaseDAL
    Implements ICodeClassificationDAL

    ''' <summary>
    ''' Composite format whose {0} receives the failing method's name. Callers append the caught
    ''' exception's message to it, so a failure reads as this prefix followed by the Oracle error
    ''' text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Shared select list with no WHERE clause, so callers append their own filter starting with
    ''' WHERE. Its 17 columns are in the order CreateCodeFromDataReader reads by position, the same
    ''' order that the inline CODECLASSIFICATION selects elsewhere in the class repeat.
    ''' </summary>
    Private Const SQLFETCHCODE As String = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION"
    ''' <summary>
    ''' Selects the retention rules linked to one code through CODEREGLE, filtered by
    ''' :IDCodeClassification. The left outer join keeps rules that have no administrative-unit
    ''' group, with IDGROUPEUNITEADM then NULL, but returns one row per group when a rule has
    ''' several. The 85 columns, positions 0 to 84, are read by position in
    ''' CreateRegleConservationFromDataReader, so any column added, removed or moved here must be
    ''' matched there.
    ''' </summary>
    Private Const SQLFETCHREGLE As String = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, U.IDGROUPEUNITEADM , R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI , R.TITRERECUEIL, R.RECUEILMANUEL, R.IDREGLERECUEIL, R.IDRECUEIL FROM REGLECONSERVATION R  LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE U ON U.IDREGLE = R.ID, CODEREGLE WHERE R.ID = CODEREGLE.IDREGLECONSERVATiON And CODEREGLE.IDCODECLASSIFICATION = :IDCodeClassification "
    ''' <summary>
    ''' One logger shared by every instance of the class.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

#Region "ICodeClassificationDAL Implementation"

    ''' <summary>
    ''' Returns True when at least one child row has a NULL INACTIVEDATE. A child whose inactive
    ''' date is set is not counted, even when that date is still in the future, unlike the active
    ''' filter in the list queries, which keeps future dates. Example: a parent with one active
    ''' child and one child whose inactive date falls next month gives a count of 1 and returns
    ''' True; with only the second child it returns False.
    ''' </summary>
    Public Function CodeAvecDesEnfants(ByVal CodeClassificationId As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.CodeAvecDesEnfants

        'Crée une commande pour accéder à la DB
        Dim cmd As OracleCommand = Nothing

        Try
            'Crée une commande avec une requete textuelle
            cmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM CODECLASSIFICATION WHERE IDPARENT = :ID AND INACTIVEDATE IS NULL", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            'Ajout d'un parametre de type long a la commande
            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, CodeClassificationId)
            ' ExecuteScalar hands back the COUNT(*) as an object, and CLng converts it before the
            ' comparison.
            Return (CLng(cmd.ExecuteScalar) > 0)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CodeAvecDesEnfants'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CodeAvecDesEnfants") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one code by ID. A missing row raises RecordInexistantException instead of returning
    ''' Nothing. Its dedicated catch rethrows it unchanged, so callers can tell not-found apart from
    ''' a database error, which is logged and wrapped in DALException. InsertCodeClassification and
    ''' UpdateCodeClassification use this method to check a parent, and DeleteCodeClassification
    ''' uses it to read the parent's convention.
    ''' </summary>
    Public Function FetchCodeClassification(ByVal CodeClassificationID As Long) As GALMEZA.Weldarex.AlroTo.GED.CodeClassification Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchCodeClassification
        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand

        cmd = OracleCommon.CreateOracleTextCommand("SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE ID = :ID", Me.DataSourceConnection)
        ' The command is created, bound and given its parameter before the Try, so a failure in
        ' these steps reaches the caller as raised, without logging or wrapping.
        Session.BindToTransaction(cmd)
        OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, CodeClassificationID)

        Try
            ' SingleRow lets the provider stop after the first row, and only that row is mapped.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                Return CreateCodeFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au code de classification ID #" & CodeClassificationID)
            End If
        Catch rie As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur de lecture: ", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassification") & ex.Message, ex)
        Finally
            ' This cleanup closes the reader before the command is disposed. It runs on success,
            ' on not-found and on error alike.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every non-specific code (SPECIFIQUE = '0') of one convention, active and inactive
    ''' alike, sorted by CODE. A convention with no such rows gives an empty list, not Nothing.
    ''' </summary>
    Public Function FetchCodeClassificationList(ByVal IDConvention As Long) As GALMEZA.Weldarex.AlroTo.GED.CodeClassificationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchCodeClassificationList
        Dim ccl As New CodeClassificationList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' AND IDCONVENTION = :IDConvention order by CODE"
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

        Try
            reader = cmd.ExecuteReader()
            Dim newCode As CodeClassification = Nothing
            While reader.Read
                newCode = CreateCodeFromDataReader(reader)
                ccl.Add(newCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ccl
    End Function

    ''' <summary>
    ''' Same filter as FetchCodeClassificationList but unsorted, and returned as a DataSet. Fill
    ''' creates one table, named "Table" by the adapter's default, holding the 17 columns under
    ''' their database names. No rows give that table empty, with its columns.
    ''' </summary>
    Public Function FetchDatasetOfCodeClassificationList(ByVal IDConvention As Long) As DataSet Implements ICodeClassificationDAL.FetchDatasetOfCodeClassificationList
        Dim result As DataSet = New DataSet
        Dim cmd As OracleCommand = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' AND IDCONVENTION = :IDConvention "
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

        Try
            Dim myDbAdapter As OracleDataAdapter = New OracleDataAdapter(cmd)
            myDbAdapter.Fill(result)
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists a convention's codes for copying a plan, leaving out rows titled 'Code Ajouter Par
    ''' Calendrier'. TITRE &lt;&gt; follows SQL null rules, so a row whose TITRE is NULL is left out
    ''' too. With ExclureSpecifique False, specific codes are included. In both cases inactive codes
    ''' are kept and the list is ordered by CODE.
    ''' </summary>
    Public Function FetchCodeClassListCopyPlan(ByVal IDConvention As Long, ByVal ExclureSpecifique As Boolean) As GALMEZA.Weldarex.AlroTo.GED.CodeClassificationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchCodeClassListCopyPlan
        Dim ccl As New CodeClassificationList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE IDCONVENTION = :IDConvention AND TITRE <> 'Code Ajouter Par Calendrier'"
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)
        ' The filter is appended after the parameter was added. This is sound because the appended
        ' text brings no new placeholder.
        If (ExclureSpecifique) Then
            cmd.CommandText = cmd.CommandText & " AND SPECIFIQUE = '0'"
        End If
        ' ORDER BY must stay the last clause, after any optional filter.
        cmd.CommandText = cmd.CommandText & "  order by CODE"
        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                ccl.Add(CreateCodeFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ccl
    End Function

    ''' <summary>
    ''' Returns the distinct trimmed codes of a convention as strings, sorted on the trimmed value.
    ''' Codes that differ only by leading or trailing spaces collapse into one entry, so 'A1 ' and
    ''' 'A1' give a single 'A1'. Inactive codes are included, and specific ones are too unless
    ''' exclureSpecifique is True. Each value passes through EncodeString before it is added.
    ''' </summary>
    Public Function GetAllCodeClass(ByVal IDConvention As Long, ByVal exclureSpecifique As Boolean) As List(Of String) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetAllCodeClass
        Dim ListeCode As New List(Of String)

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        'Create a command to access the DB
        cmd = OracleCommon.CreateOracleTextCommand("SELECT DISTINCT TRIM(CODE) FROM CODECLASSIFICATION WHERE IDCONVENTION = :IDConvention", Me.DataSourceConnection)
        Session.BindToTransaction(cmd)
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)
        If exclureSpecifique Then
            cmd.CommandText = cmd.CommandText & " AND SPECIFIQUE = '0'"
        End If
        ' With SELECT DISTINCT, Oracle only accepts ORDER BY expressions that appear in the select
        ' list, so the sort is on TRIM(CODE) rather than CODE.
        cmd.CommandText = cmd.CommandText & "  order by TRIM(CODE)"
        Try
            'Create a "firehouse cursor" for fast data retrieval 
            reader = cmd.ExecuteReader

            While reader.Read()
                ListeCode.Add(EncodeString(reader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetAllCodeClass", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllCodeClass") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ListeCode
    End Function

    ''' <summary>
    ''' Returns the direct, non-specific children of IdParent that also belong to IDConvention,
    ''' unsorted. A child stored under another convention is not returned. With loadOnlyActiveCode
    ''' left False, inactive children come back too, which DeleteCodeClassification relies on when
    ''' it removes a subtree.
    ''' </summary>
    Public Function FetchEnfantCodeClassificationList(ByVal IDConvention As Long, ByVal IdParent As Long, Optional ByVal loadOnlyActiveCode As Boolean = False) As GALMEZA.Weldarex.AlroTo.GED.CodeClassificationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchEnfantCodeClassificationList

        Dim ccl As New CodeClassificationList

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' And IDCONVENTION = :IDConvention And IDPARENT = :IdParent"
        ' SYSDATE carries the current time. Example: a child whose INACTIVEDATE is today at
        ' midnight is dropped once the clock passes midnight, while one dated tomorrow is kept.
        If loadOnlyActiveCode Then
            cmd.CommandText = cmd.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"
        End If

        ' These commands keep the provider's positional binding, so parameters are added in the
        ' order their placeholders appear, IDConvention before IdParent.
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

        OracleCommon.AddParamToCommand(cmd, "IdParent", OracleDbType.Int64, IdParent)

        Try
            reader = cmd.ExecuteReader()
            Dim newCode As CodeClassification = Nothing
            While reader.Read
                newCode = CreateCodeFromDataReader(reader)
                ccl.Add(newCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ccl
    End Function

    ''' <summary>
    ''' Returns True when another non-specific code of the same convention already has exactly this
    ''' CODE text. The comparison is case-sensitive and ignores specific codes. Excluding
    ''' codeClassificationId keeps an update from matching its own row. Example: saving code 'A1'
    ''' with ID 12 ignores row 12 but reports True if row 15 also holds 'A1'.
    ''' </summary>
    Public Function FetchNomCodeExistant(ByVal code As String, ByVal codeClassificationId As Long, ByVal conventionId As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchNomCodeExistant

        Dim cmd As OracleCommand = Nothing
        Dim FetchResult As Boolean = False

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE CODE = :CODE AND ID <> :ID AND IdConvention = :IdConvention And SPECIFIQUE = '0'"
        ' Parameters follow placeholder order: CODE, ID, then the convention.
        OracleCommon.AddParamToCommand(cmd, "CODE", OracleDbType.NVarchar2, code)
        OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, codeClassificationId)
        OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, conventionId)
        Dim reader As OracleDataReader = Nothing

        Try
            reader = cmd.ExecuteReader()

            ' Only whether a row exists matters, so the loop stops at the first row without
            ' reading any column.
            While reader.Read
                FetchResult = True
                Exit While
            End While
        Catch ex As Exception
            m_logger.Error("Erreur D'executeNonQuery", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CodeAvecDesEnfants") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return FetchResult
    End Function

    ''' <summary>
    ''' Efface un code de classification dans la DB
    ''' </summary>
    ''' <param name="CodeClassificationId">L'ID du code a effacer</param>
    ''' <remarks></remarks>
    Public Sub DeleteCodeClassification(ByVal CodeClassificationId As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.DeleteCodeClassification
        ' Children are deleted before the parent, depth first, each through its own recursive
        ' call. Only non-specific children are fetched for deletion, inactive ones included.
        ' When no transaction is active, one is begun before the children are removed; the
        ' recursive calls run inside it, so a refused or failed delete anywhere below rolls the
        ' children back with the parent.
        Dim sqlCmdText As String = String.Empty
        ' sqlCmdText and messageerrors are filled by reference by the two
        ' CanDeleteClassificationCode checks, then joined into the refusal exception's message.
        Dim messageerrors As String = String.Empty
        Dim startTran As Boolean

        ' startTran records whether this call opened the transaction, and only then does the call
        ' commit or roll back. In a recursive call the parent's transaction is already open, so
        ' the child leaves the outcome to the outermost call.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startTran = True
            Me.Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing

        Try
            'Si le code a des enfants on bloque
            ' Every child is counted, inactive ones too (CodeAvecDesEnfants counts only those
            ' with no inactive date), so that inactive children go with their parent too.
            cmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM CODECLASSIFICATION WHERE IDPARENT = :ID", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, CodeClassificationId)
            ' The count command is disposed straight away because cmd is reused for the DELETE
            ' further down.
            Dim avecDesEnfants As Boolean = CLng(cmd.ExecuteScalar) > 0
            cmd.Dispose()
            If avecDesEnfants Then
                'Import cote dossier physique, le code peut ne pas avoir d'enfant mais avoir un ou des parents
                'donc lorsque l'on delete un code avec des enfants il faut que l'on delete l'ensemble des enfants afin d'eviter les orphelins.
                Dim codeLeParent As CodeClassification = Me.FetchCodeClassification(CodeClassificationId)
                'On recherche de les enfants du code
                Dim listeEnfant As CodeClassificationList = Me.FetchEnfantCodeClassificationList(codeLeParent.IdConvention, CodeClassificationId)
                'On va faire le delete de chacun des enfants
                For Each codeEnfant As CodeClassification In listeEnfant
                    ' A refusal or failure in a child's call propagates out through this call's
                    ' catch blocks. The two refusal types pass through every level unchanged. A
                    ' DALException from a child falls into the general catch and is wrapped again,
                    ' once per level of depth.
                    Me.DeleteCodeClassification(codeEnfant.ID)
                Next
            End If

            ' The checks run after the children are gone and before this row is deleted. The
            ' calendar check runs first, so a code blocked by both checks reports only the
            ' CodeClassificationValidationException, whose message is messageerrors, a comma, then
            ' sqlCmdText.
            If Not Calendrier.CanDeleteClassificationCode(Me.Session, CodeClassificationId, sqlCmdText, messageerrors) Then
                m_logger.Error("Delete non permis car le code à des fichiers qui lui sont liés")
                Throw New CodeClassificationValidationException(messageerrors & "," & sqlCmdText)
            End If
            If Not ContenuSommaire.CanDeleteClassificationCode(Me.Session, CodeClassificationId, sqlCmdText, messageerrors) Then
                m_logger.Error("Delete non permis car le code à des contenus sommaires qui lui sont liés")
                Throw New CodeClassificationContenuException(messageerrors & "," & sqlCmdText)
            End If

            cmd = New OracleCommand
            cmd.Connection = Me.DataSourceConnection
            Session.BindToTransaction(cmd)
            ' Oracle accepts DELETE followed directly by the table name, without FROM.
            cmd.CommandText = "DELETE CODECLASSIFICATION WHERE ID = :IDCodeClassification"
            OracleCommon.AddParamToCommand(cmd, "IDCodeClassification", OracleDbType.Int64, CodeClassificationId)
            cmd.ExecuteNonQuery()
            If startTran Then Me.Session.CommitTransaction()
        Catch validationException As CodeClassificationValidationException
            ' Both refusal types are rolled back and rethrown unchanged so callers can show their
            ' message. They were logged where they were raised, so they skip the general logging
            ' below.
            If startTran Then Me.Session.RollbackTransaction()
            Throw
        Catch contenuException As CodeClassificationContenuException
            If startTran Then Me.Session.RollbackTransaction()
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur lors de la destruction d'un code de classification", ex)
            If startTran Then Me.Session.RollbackTransaction()
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDelaisConservation") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a code and its rule links, and returns the same object with ID set to the value the
    ''' database generated. It checks the parent, optionally checks that the code is unique, inserts
    ''' the row while reading back its ID, and then adds one CODEREGLE row per rule, all in one
    ''' transaction when the method opened it. On failure, the rollback happens only when this call
    ''' began the transaction.
    ''' </summary>
    Public Function InsertCodeClassification(ByVal newCodeClassification As CodeClassification) As CodeClassification Implements ICodeClassificationDAL.InsertCodeClassification
        Dim sqlCmdText As String
        Dim startTran As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startTran = True
            Me.Session.BeginTransaction()
        End If

        'Crée une commande pour accéder à la DB
        Dim cmd As OracleCommand = Nothing

        Try
            ' A parent ID of 0 marks a root code and skips the check. Any other ID goes through
            ' FetchCodeClassification, which raises RecordInexistantException when no row matches.
            ' That exception is rolled back and rethrown unchanged below.
            If newCodeClassification.IdCodeClassificationParent <> 0 Then
                If Me.FetchCodeClassification(newCodeClassification.IdCodeClassificationParent) Is Nothing Then
                    Throw New RecordInexistantException("Le IdCodeClassificationParent : " & newCodeClassification.IdCodeClassificationParent.ToString & " ne correspond pas à un Code de classification valide")
                End If
            End If

            ' The duplicate check runs only when the object asks for it through
            ' ValidationCodeUnique. It runs before anything is written, so a duplicate leaves the
            ' database untouched.
            If newCodeClassification.ValidationCodeUnique AndAlso Me.FetchNomCodeExistant(newCodeClassification.Code, newCodeClassification.ID, newCodeClassification.IdConvention) Then
                Throw New CodeClassificationValidationCodeExistantException("Code : " & newCodeClassification.ID.ToString & " déjà éxistant dans la base de donnée")
            End If

            ' The INSERT sits in an anonymous PL/SQL block so that RETURNING ID INTO can pass the
            ' new ID back through the :IDRETURN output parameter. ID is absent from the column
            ' list, so its value is produced on the database side.
            sqlCmdText = " DECLARE IDRETURN NUMBER(16); " &
            "BEGIN    INSERT INTO CODECLASSIFICATION (IDPARENT,IDCONVENTION,CODE,TITRE,REMARQUE,DESCRIPTEUR,SPECIFIQUE,CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION)" &
            "   VALUES (:IDPARENT, :IDCONVENTION, :CODE, :TITRE, :REMARQUE, :DESCRIPTEUR, :SPECIFIQUE, :Creele,:CreerPar,:Modifiele,:ModifierPar,:INACTIVEDATE,:APPROUVELE,:titre_2,:remarque_2, :type_intervention) returning ID into :IDRETURN; END; "

            'Create a manipulation command with the sql text
            cmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, DataSourceConnection)
            Session.BindToTransaction(cmd)

            'Add parameters for values
            With newCodeClassification
                OracleCommon.AddParamToCommand(cmd, "IDPARENT", OracleDbType.Int64, .IdCodeClassificationParent)
                OracleCommon.AddParamToCommand(cmd, "IDCONVENTION", OracleDbType.Int64, .IdConvention)
                OracleCommon.AddParamToCommand(cmd, "CODE", OracleDbType.NVarchar2, .Code)
                OracleCommon.AddParamToCommand(cmd, "TITRE", OracleDbType.NVarchar2, .Titre)
                OracleCommon.AddParamToCommand(cmd, "REMARQUE", OracleDbType.NVarchar2, .Remarque)
                OracleCommon.AddParamToCommand(cmd, "DESCRIPTEUR", OracleDbType.NVarchar2, .Descripteur)
                ' The boolean is stored as the text '1' or '0'. CreateCodeFromDataReader maps '0'
                ' back to False and any other text to True.
                Dim specifique = "0"
                If .Specifique Then
                    specifique = "1"
                End If
                OracleCommon.AddParamToCommand(cmd, "SPECIFIQUE", OracleDbType.NVarchar2, specifique)
                ' This runs before CreerLe, CreerPar, ModifieLe and ModifiePar are bound, so
                ' whatever it sets on the object is what gets written.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.Date, .CreerLe)
                OracleCommon.AddParamToCommand(cmd, "CreerPar", OracleDbType.NVarchar2, .CreerPar)
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifierPar", OracleDbType.NVarchar2, .ModifiePar)
                ' A date equal to Nothing is written as NULL instead of a date value.
                If .InactiveDate = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "INACTIVEDATE", OracleDbType.Date, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "INACTIVEDATE", OracleDbType.Date, .InactiveDate)
                End If

                If .ApprobationDate = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "APPROUVELE", OracleDbType.Date, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "APPROUVELE", OracleDbType.Date, .ApprobationDate)
                End If

                ' An empty or Nothing optional text is stored as NULL. When the code is read back,
                ' CreateCodeFromDataReader skips that NULL and leaves the property unset.
                If String.IsNullOrEmpty(.Titre2) Then
                    OracleCommon.AddParamToCommand(cmd, "titre_2", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "titre_2", OracleDbType.NVarchar2, .Titre2)
                End If

                If String.IsNullOrEmpty(.Remarque2) Then
                    OracleCommon.AddParamToCommand(cmd, "remarque_2", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "remarque_2", OracleDbType.NVarchar2, .Remarque2)
                End If

                If String.IsNullOrEmpty(.TypeIntervention) Then
                    OracleCommon.AddParamToCommand(cmd, "type_intervention", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "type_intervention", OracleDbType.NVarchar2, .TypeIntervention)
                End If
            End With

            ' The output parameter is added last, after the 16 value parameters, matching the
            ' position of :IDRETURN at the end of the block.
            Dim par As New OracleParameter
            par.OracleDbType = OracleDbType.Int64
            par.ParameterName = "IDRETURN"
            par.Direction = ParameterDirection.Output
            cmd.Parameters.Add(par)

            cmd.ExecuteNonQuery()
            ' The output value arrives as the provider's numeric type. Going through ToString and
            ' Long.Parse turns it into a Long, which is stored on the same object that the method
            ' returns.
            newCodeClassification.ID = Long.Parse(par.Value.ToString)
            'INSERTION DES RELATIONS

            sqlCmdText = "INSERT INTO CODEREGLE(IDCODECLASSIFICATION, IDREGLECONSERVATION) VALUES (:IDCODE, :IDREGLE)"

            ' One CODEREGLE row is inserted per rule in ListeRegleConservation, using the new ID;
            ' an empty list inserts none. The previous command is disposed before each new one is
            ' created, and the Finally disposes the last.
            For Each rgl As RegleConservation In newCodeClassification.ListeRegleConservation
                'Instanciation du manipulateur
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, DataSourceConnection)
                'Parametres
                OracleCommon.AddParamToCommand(cmd, "IDCODE", OracleDbType.Int64, newCodeClassification.ID)
                OracleCommon.AddParamToCommand(cmd, "IDREGLE", OracleDbType.Int64, rgl.ID)
                cmd.ExecuteNonQuery()
            Next
            If startTran Then Me.Session.CommitTransaction()

        Catch rie As RecordInexistantException
            If startTran Then Me.Session.RollbackTransaction()
            Throw
        Catch validationException As CodeClassificationValidationCodeExistantException
            If startTran Then Me.Session.RollbackTransaction()
            ' The exception is wrapped in the same type with the standard prefix, so callers that
            ' catch CodeClassificationValidationCodeExistantException still catch it.
            Throw New CodeClassificationValidationCodeExistantException(String.Format(ERRORMESSAGE, "InsertCodeClassification") & validationException.Message, validationException)
        Catch ex As Exception
            If startTran Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur lors de l'insertion d'un code de classification", ex)

            Throw New DALException(String.Format(ERRORMESSAGE, "InsertCodeClassification") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return newCodeClassification
    End Function

    ''' <summary>
    ''' Rewrites a code and replaces its rule links. All CODEREGLE rows of the code are deleted
    ''' first, the CODECLASSIFICATION row is then updated, and finally one link is inserted per
    ''' entry in ListeRegleConservation. An empty list therefore leaves the code with no rule.
    ''' CREELE and CREEPAR are not in the SET list, so the creation stamp stays as it was.
    ''' </summary>
    Public Sub UpdateCodeClassification(ByVal objCodeClassification As CodeClassification) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.UpdateCodeClassification
        Dim sqlCmdText As String
        Dim cmd As OracleCommand = Nothing
        Dim startTran As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startTran = True
            Me.Session.BeginTransaction()
        End If

        Try
            ' The parent and duplicate checks match InsertCodeClassification and run before
            ' anything is written. A missing parent surfaces as RecordInexistantException, rolled
            ' back and rethrown unchanged.
            If objCodeClassification.IdCodeClassificationParent <> 0 Then
                If Me.FetchCodeClassification(objCodeClassification.IdCodeClassificationParent) Is Nothing Then
                    Throw New RecordInexistantException("Le IdCodeClassificationParent : " & objCodeClassification.IdCodeClassificationParent.ToString & " ne correspond pas à un Code de classification valide")
                End If
            End If

            ' Passing the object's own ID makes FetchNomCodeExistant skip this row, so saving a
            ' code whose text is unchanged is not reported as a duplicate.
            If objCodeClassification.ValidationCodeUnique AndAlso Me.FetchNomCodeExistant(objCodeClassification.Code, objCodeClassification.ID, objCodeClassification.IdConvention) Then
                Throw New CodeClassificationValidationCodeExistantException("Code : " & objCodeClassification.ID.ToString & " déjà éxistant dans la base de donnée")
            End If

            ' Delete all from coderegle (before insert new one)
            sqlCmdText = "DELETE CODEREGLE WHERE IDCODECLASSIFICATION = :IDCodeClassification"
            ' The old links are removed before the update so that the insert loop below rebuilds
            ' the full set, with no need to compare old and new lists.
            cmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "IDCodeClassification", OracleDbType.Int64, objCodeClassification.ID)

            cmd.ExecuteNonQuery()

            ' Update code
            sqlCmdText = "UPDATE CODECLASSIFICATION SET IDPARENT=:IDPARENT, IDCONVENTION=:IDCONVENTION, CODE=:CODE, TITRE=:TITRE, REMARQUE=:REMARQUE, DESCRIPTEUR=:DESCRIPTEUR, SPECIFIQUE=:SPECIFIQUE, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifierPar, INACTIVEDATE=:INACTIVEDATE, APPROUVELE=:APPROUVELE, TITRE_2=:titre_2, REMARQUE_2=:remarque_2, TYPE_INTERVENTION=:type_intervention WHERE ID = :ID"

            cmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, Me.DataSourceConnection)

            'Add parameters for values
            With objCodeClassification
                OracleCommon.AddParamToCommand(cmd, "IDPARENT", OracleDbType.Int64, .IdCodeClassificationParent)
                OracleCommon.AddParamToCommand(cmd, "IDCONVENTION", OracleDbType.Int64, .IdConvention)
                OracleCommon.AddParamToCommand(cmd, "CODE", OracleDbType.NVarchar2, .Code)
                OracleCommon.AddParamToCommand(cmd, "TITRE", OracleDbType.NVarchar2, .Titre)
                OracleCommon.AddParamToCommand(cmd, "REMARQUE", OracleDbType.NVarchar2, .Remarque)
                OracleCommon.AddParamToCommand(cmd, "DESCRIPTEUR", OracleDbType.NVarchar2, .Descripteur)
                Dim specifique = "0"
                If .Specifique Then
                    specifique = "1"
                End If
                OracleCommon.AddParamToCommand(cmd, "SPECIFIQUE", OracleDbType.NVarchar2, specifique)
                ' This runs before ModifieLe and ModifiePar are bound, so whatever it sets on the
                ' object is what gets written.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifierPar", OracleDbType.NVarchar2, .ModifiePar)
                If .InactiveDate = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "INACTIVEDATE", OracleDbType.Date, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "INACTIVEDATE", OracleDbType.Date, .InactiveDate)
                End If

                If .ApprobationDate = Nothing Then
                    OracleCommon.AddParamToCommand(cmd, "APPROUVELE", OracleDbType.Date, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "APPROUVELE", OracleDbType.Date, .ApprobationDate)
                End If

                If String.IsNullOrEmpty(.Titre2) Then
                    OracleCommon.AddParamToCommand(cmd, "titre_2", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "titre_2", OracleDbType.NVarchar2, .Titre2)
                End If

                If String.IsNullOrEmpty(.Remarque2) Then
                    OracleCommon.AddParamToCommand(cmd, "remarque_2", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "remarque_2", OracleDbType.NVarchar2, .Remarque2)
                End If

                If String.IsNullOrEmpty(.TypeIntervention) Then
                    OracleCommon.AddParamToCommand(cmd, "type_intervention", OracleDbType.NVarchar2, System.DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "type_intervention", OracleDbType.NVarchar2, .TypeIntervention)
                End If
                ' ID is added last because :ID is the last placeholder, in the WHERE clause, which
                ' keeps the parameters in placeholder order.
                OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, .ID)
            End With

            cmd.ExecuteNonQuery()

            ' Insert the new relation into CodeRegle


            sqlCmdText = "INSERT INTO CODEREGLE (IDCODECLASSIFICATION, IDREGLECONSERVATION) VALUES (:IDCODE, :IDREGLE)"

            ' One link row is inserted per rule, with the same ID that the UPDATE targeted. A rule
            ' listed twice produces two inserts of the same pair.
            For Each rgl As RegleConservation In objCodeClassification.ListeRegleConservation
                'Instanciation du manipulateur
                cmd = OracleCommon.CreateOracleTextCommand(sqlCmdText, Me.DataSourceConnection)
                'Parametres
                OracleCommon.AddParamToCommand(cmd, "IDCODE", OracleDbType.Int64, objCodeClassification.ID)
                OracleCommon.AddParamToCommand(cmd, "IDREGLE", OracleDbType.Int64, rgl.ID)

                cmd.ExecuteNonQuery()
            Next
            If startTran Then Me.Session.CommitTransaction()
        Catch rie As RecordInexistantException
            If startTran Then Me.Session.RollbackTransaction()
            Throw
        Catch validationException As CodeClassificationValidationCodeExistantException
            If startTran Then Me.Session.RollbackTransaction()
            Throw New CodeClassificationValidationCodeExistantException(String.Format(ERRORMESSAGE, "InsertCodeClassification") & validationException.Message, validationException)
        Catch ex As Exception
            If startTran Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur lors de l'update d'un code de classification", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateCodeClassification") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Tools"

    ''' <summary>
    ''' DirectCast raises InvalidCastException if the session's connection is not an
    ''' OracleConnection. Every command in the class is created on this connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    'Crée un objet presentateur à partir d'une structure de données
    Private Function CreateCodeFromDataReader(ByRef objReader As OracleDataReader) As CodeClassification
        Dim newCode As New CodeClassification

        ' Columns are read by position in the order of the 17-column select list. ID, IDPARENT,
        ' IDCONVENTION, CODE and TITRE (0 to 4) are read with no NULL test, so a NULL in any of
        ' them makes the Get call throw. The remaining columns are optional and leave their
        ' property unset when NULL.
        With objReader
            newCode.ID = .GetInt64(0)
            newCode.IdCodeClassificationParent = .GetInt64(1)
            newCode.IdConvention = .GetInt64(2)
            newCode.Code = BaseDAL.EncodeString(.GetString(3))
            newCode.Titre = BaseDAL.EncodeString(.GetString(4))

            If Not .IsDBNull(5) Then
                newCode.Remarque = BaseDAL.EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                newCode.Descripteur = BaseDAL.EncodeString(.GetString(6))
            End If
            ' A NULL SPECIFIQUE counts as '0'. After EncodeString, only a result of exactly '0'
            ' gives False; '1' or any other text gives True.
            Dim specifique = "0"
            If Not .IsDBNull(7) Then
                specifique = BaseDAL.EncodeString(.GetString(7))
            End If
            If specifique = "0" Then
                newCode.Specifique = False
            Else
                newCode.Specifique = True
            End If
            If Not .IsDBNull(8) Then
                newCode.CreerLe = .GetDateTime(8)
            End If
            If Not .IsDBNull(9) Then
                newCode.CreerPar = BaseDAL.EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                newCode.ModifieLe = .GetDateTime(10)
            End If
            If Not .IsDBNull(11) Then
                newCode.ModifiePar = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then
                newCode.InactiveDate = .GetDateTime(12)
            End If
            If Not .IsDBNull(13) Then
                newCode.ApprobationDate = .GetDateTime(13)
            End If
            If Not .IsDBNull(14) Then
                newCode.Titre2 = BaseDAL.EncodeString(.GetString(14))
            End If
            If Not .IsDBNull(15) Then
                newCode.Remarque2 = BaseDAL.EncodeString(.GetString(15))
            End If
            If Not .IsDBNull(16) Then
                newCode.TypeIntervention = BaseDAL.EncodeString(.GetString(16))
            End If

        End With
        Return newCode
    End Function


    ''' <summary>
    ''' Returns the retention rules linked to a code through CODEREGLE, in no set order. A rule
    ''' linked to several administrative-unit groups appears once per group, each copy with a
    ''' different GroupeUniteAdmId. A code with no links gives an empty list.
    ''' </summary>
    Public Function FetchReglesAssociees(ByVal CodeClassificationID As Long) As RegleConservationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.FetchReglesAssociees
        Dim rcl As New RegleConservationList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHREGLE
        OracleCommon.AddParamToCommand(cmd, "IDCodeClassification", OracleDbType.Int64, CodeClassificationID)

        Try
            reader = cmd.ExecuteReader()
            While reader.Read
                rcl.Add(CreateRegleConservationFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur lecture des regles", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRegles") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return rcl
    End Function

    ''' <summary>
    ''' Maps one SQLFETCHREGLE row by column position, and the positions do not run in property
    ''' order. The first support of each phase sits at 10, 13 and 16 (primary) and at 19, 22 and 25
    ''' (secondary), while supports 2 and 3 come after SPECIFIQUE, at 28 to 33 and 34 to 39. Adding
    ''' or moving a column in SQLFETCHREGLE shifts every later index here.
    ''' </summary>
    Private Function CreateRegleConservationFromDataReader(ByRef objReader As OracleDataReader) As RegleConservation
        Dim newRegle As New RegleConservation

        With objReader
            ' ID and IDCONVENTION are read with no NULL test, like the first columns of a code.
            newRegle.ID = .GetInt64(0)
            newRegle.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then newRegle.Code = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then newRegle.Titre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then newRegle.Remarque = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then newRegle.Descripteur = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then newRegle.NumeroCalendrier = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then newRegle.DateApprobation = .GetDateTime(7)

            '*** Important, pas .GetBoolRyIsDBnull
            newRegle.IsEssentiel = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(8)))

            If Not .IsDBNull(9) Then newRegle.ExemplairePrimaire.IDDelaisActif = .GetInt64(9)
            If Not .IsDBNull(10) Then newRegle.ExemplairePrimaire.IDSupportActif1 = .GetInt64(10)
            If Not .IsDBNull(28) Then newRegle.ExemplairePrimaire.IDSupportActif2 = .GetInt64(28)
            If Not .IsDBNull(29) Then newRegle.ExemplairePrimaire.IDSupportActif3 = .GetInt64(29)
            If Not .IsDBNull(11) Then newRegle.ExemplairePrimaire.RemarqueActif = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then newRegle.ExemplairePrimaire.IDDelaisSemiActif = .GetInt64(12)
            If Not .IsDBNull(13) Then newRegle.ExemplairePrimaire.IDSupportSemiActif1 = .GetInt64(13)
            If Not .IsDBNull(30) Then newRegle.ExemplairePrimaire.IDSupportSemiActif2 = .GetInt64(30)
            If Not .IsDBNull(31) Then newRegle.ExemplairePrimaire.IDSupportSemiActif3 = .GetInt64(31)
            If Not .IsDBNull(14) Then newRegle.ExemplairePrimaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then newRegle.ExemplairePrimaire.IDDelaisInactif = .GetInt64(15)
            If Not .IsDBNull(16) Then newRegle.ExemplairePrimaire.IDSupportInactif1 = .GetInt64(16)
            If Not .IsDBNull(32) Then newRegle.ExemplairePrimaire.IDSupportInactif2 = .GetInt64(32)
            If Not .IsDBNull(33) Then newRegle.ExemplairePrimaire.IDSupportInactif3 = .GetInt64(33)
            If Not .IsDBNull(17) Then newRegle.ExemplairePrimaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(17))

            If Not .IsDBNull(18) Then newRegle.ExemplaireSecondaire.IDDelaisActif = .GetInt64(18)
            If Not .IsDBNull(19) Then newRegle.ExemplaireSecondaire.IDSupportActif1 = .GetInt64(19)
            If Not .IsDBNull(34) Then newRegle.ExemplaireSecondaire.IDSupportActif2 = .GetInt64(34)
            If Not .IsDBNull(35) Then newRegle.ExemplaireSecondaire.IDSupportActif3 = .GetInt64(35)
            If Not .IsDBNull(20) Then newRegle.ExemplaireSecondaire.RemarqueActif = BaseDAL.EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then newRegle.ExemplaireSecondaire.IDDelaisSemiActif = .GetInt64(21)
            If Not .IsDBNull(22) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif1 = .GetInt64(22)
            If Not .IsDBNull(36) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif2 = .GetInt64(36)
            If Not .IsDBNull(37) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif3 = .GetInt64(37)
            If Not .IsDBNull(23) Then newRegle.ExemplaireSecondaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then newRegle.ExemplaireSecondaire.IDDelaisInactif = .GetInt64(24)
            If Not .IsDBNull(25) Then newRegle.ExemplaireSecondaire.IDSupportInactif1 = .GetInt64(25)
            If Not .IsDBNull(38) Then newRegle.ExemplaireSecondaire.IDSupportInactif2 = .GetInt64(38)
            If Not .IsDBNull(39) Then newRegle.ExemplaireSecondaire.IDSupportInactif3 = .GetInt64(39)
            If Not .IsDBNull(26) Then newRegle.ExemplaireSecondaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(26))

            ' SPECIFIQUE (27), like ESSENTIEL (8) and CONFIDENTIEL (58), is read with no NULL test
            ' and turned into a boolean by SetBooleanFromChar.
            newRegle.Specifique = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(27)))
            If Not .IsDBNull(40) Then newRegle.CreerLe = .GetDateTime(40)
            If Not .IsDBNull(41) Then newRegle.CreerPar = BaseDAL.EncodeString(.GetString(41))
            If Not .IsDBNull(42) Then newRegle.ModifieLe = .GetDateTime(42)
            If Not .IsDBNull(43) Then newRegle.ModifiePar = BaseDAL.EncodeString(.GetString(43))
            If Not .IsDBNull(44) Then newRegle.InactiveDate = .GetDateTime(44)
            If Not .IsDBNull(45) Then newRegle.BanqueDonnee = BaseDAL.EncodeString(.GetString(45))
            If Not .IsDBNull(46) Then newRegle.SystemeInfo = BaseDAL.EncodeString(.GetString(46))
            If Not .IsDBNull(47) Then newRegle.NoAnnexe = BaseDAL.EncodeString(.GetString(47))
            If Not .IsDBNull(48) Then newRegle.TypeDocument = BaseDAL.EncodeString(.GetString(48))
            If Not .IsDBNull(49) Then newRegle.FLR = BaseDAL.EncodeString(.GetString(49))
            If Not .IsDBNull(50) Then newRegle.ApplyParamRulerCalDates = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(50)))
            ' These four calendar columns are read as text and converted with CInt. A stored '30'
            ' becomes 30, while non-numeric text raises InvalidCastException, which
            ' FetchReglesAssociees logs and wraps as DALException.
            If Not .IsDBNull(51) Then newRegle.CalCalDatPhyASA = CInt(BaseDAL.EncodeString(.GetString(51)))
            If Not .IsDBNull(52) Then newRegle.CalCalDatPhySAI = CInt(BaseDAL.EncodeString(.GetString(52)))
            If Not .IsDBNull(53) Then newRegle.CalCalDatElectASA = CInt(BaseDAL.EncodeString(.GetString(53)))
            If Not .IsDBNull(54) Then newRegle.CalCalDatElectSAI = CInt(BaseDAL.EncodeString(.GetString(54)))
            ' DUREECONSERVATION is read as a decimal, and CInt rounds half to even, so 2.5 becomes
            ' 2 and 3.5 becomes 4.
            If Not .IsDBNull(55) Then newRegle.GenDureeConservation = CInt(.GetDecimal(55))
            If Not .IsDBNull(56) Then newRegle.Recueil = BaseDAL.EncodeString(.GetString(56))
            If Not .IsDBNull(57) Then newRegle.RegleRecueil = BaseDAL.EncodeString(.GetString(57))

            newRegle.IsConfidential = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(58)))
            ' The numeric copies have one support per phase, at 60, 63 and 66 for primary and at
            ' 69, 72 and 75 for secondary, with no second or third support.
            If Not .IsDBNull(59) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisActif = .GetInt64(59)
            If Not .IsDBNull(60) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportActif1 = .GetInt64(60)
            If Not .IsDBNull(61) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueActif = BaseDAL.EncodeString(.GetString(61))
            If Not .IsDBNull(62) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = .GetInt64(62)
            If Not .IsDBNull(63) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportSemiActif1 = .GetInt64(63)
            If Not .IsDBNull(64) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(64))
            If Not .IsDBNull(65) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisInactif = .GetInt64(65)
            If Not .IsDBNull(66) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportInactif1 = .GetInt64(66)
            If Not .IsDBNull(67) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(67))

            If Not .IsDBNull(68) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisActif = .GetInt64(68)
            If Not .IsDBNull(69) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportActif1 = .GetInt64(69)
            If Not .IsDBNull(70) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueActif = BaseDAL.EncodeString(.GetString(70))
            If Not .IsDBNull(71) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = .GetInt64(71)
            If Not .IsDBNull(72) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 = .GetInt64(72)
            If Not .IsDBNull(73) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(73))
            If Not .IsDBNull(74) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisInactif = .GetInt64(74)
            If Not .IsDBNull(75) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportInactif1 = .GetInt64(75)
            If Not .IsDBNull(76) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(76))

            If Not .IsDBNull(77) Then newRegle.RemarqueGenerale = BaseDAL.EncodeString(.GetString(77))
            ' Column 78 comes from the joined group table and is NULL when the rule has no group.
            ' GetValue returns the provider's value as an Object for GroupeUniteAdmId.
            If Not .IsDBNull(78) Then newRegle.GroupeUniteAdmId = .GetValue(78)
            If Not .IsDBNull(79) Then newRegle.CalCalDatObj365ASA = CInt(BaseDAL.EncodeString(.GetString(79)))
            If Not .IsDBNull(80) Then newRegle.CalCalDatObj365SAI = CInt(BaseDAL.EncodeString(.GetString(80)))


            If Not .IsDBNull(81) Then newRegle.TitreRecueil = BaseDAL.EncodeString(.GetString(81))
            If Not .IsDBNull(82) Then newRegle.RecueilManuel = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(82)))
            If Not .IsDBNull(83) Then newRegle.IdRegleRecueil = .GetInt64(83)
            If Not .IsDBNull(84) Then newRegle.IdRecueil = .GetInt64(84)
        End With
        Return newRegle
    End Function
#End Region

    ''' <summary>
    ''' Returns True when the rule is linked to at least one code. Once the count succeeds,
    ''' codeClassification is reset to an empty string and filled only when there is exactly one
    ''' link. Example: 2 links give True with an empty code, 1 link gives True with that code's
    ''' CODE, and 0 links give False with an empty code.
    ''' </summary>
    Public Function IsAssociateToClassificationPlan(ByVal IDRegle As Long, ByRef codeClassification As String) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.IsAssociateToClassificationPlan

        Dim result As Boolean = False
        Dim CodeSql As String
        Dim cmd As OracleCommand = Nothing

        Try
            CodeSql = "select count(*) as nbr from coderegle where idregleconservation = :IDRegle"
            cmd = OracleCommon.CreateOracleTextCommand(CodeSql, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "IDRegle", OracleDbType.Int64, IDRegle)
            ' CInt converts the COUNT(*) scalar, and nbr drives both the result and the choice to
            ' look up the code.
            Dim nbr As Integer = CInt(cmd.ExecuteScalar)
            If (nbr > 0) Then
                result = True
            End If
            codeClassification = String.Empty
            'Le code est assoicé que dans un seul code de classification donc on prends celui ci
            'pour le recheche de dossier ajouté par calendrier
            If nbr = 1 Then
                CodeSql = "select C.code from coderegle, codeclassification C where C.id = coderegle.idcodeclassification and coderegle.idregleconservation = :IDRegle"
                cmd = OracleCommon.CreateOracleTextCommand(CodeSql, Me.DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "IDRegle", OracleDbType.Int64, IDRegle)
                ' With exactly one link, the join returns one row, and ExecuteScalar takes its
                ' first column, the CODE text.
                codeClassification = CType(cmd.ExecuteScalar, String)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsAssociateToClassificationPlan'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsAssociateToClassificationPlan") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the distinct codes lying between fromCode and toCode, both ends included, in the
    ''' database's string ordering rather than numeric order. Example: from '1' to '2' includes '15'
    ''' and '1999' but not '2A', which sorts after '2'. Specific and inactive codes are included,
    ''' values are not trimmed, and the list is unsorted.
    ''' </summary>
    Public Function GetIntervalCodeClass(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As System.Collections.Generic.List(Of Long)) As System.Collections.Generic.List(Of String) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetIntervalCodeClass
        Dim ListeCode As List(Of String) = New List(Of String)

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        'Create a command to access the DB
        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        ' DISTINCT applies across conventions, so a code present in several conventions comes back
        ' once.
        cmd.CommandText = "SELECT DISTINCT CODE FROM CODECLASSIFICATION WHERE CODE between :fromCode and :toCode"
        ' A Nothing fromCode is replaced by String.Empty, so the parameter receives a string value
        ' rather than Nothing.
        If (String.IsNullOrEmpty(fromCode)) Then
            fromCode = String.Empty
        End If
        If (String.IsNullOrEmpty(toCode)) Then
            'ZZZ fait la comparaison de 00000000 avec les lettres
            toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"
        End If
        OracleCommon.AddParamToCommand(cmd, "fromCode", OracleDbType.NVarchar2, fromCode)
        OracleCommon.AddParamToCommand(cmd, "toCode", OracleDbType.NVarchar2, toCode)
        ' An empty list applies no convention filter, and idConvList must not be Nothing. The
        ' IDs are written into the SQL as literals, so {3, 7} becomes " and idConvention in
        ' (3,7)".
        If idConvList.Count > 0 Then
            Dim idListString As StringBuilder = New StringBuilder()
            For Each idConvValue As Long In idConvList
                idListString.Append("," & idConvValue.ToString())
            Next
            ' Every ID was appended with a leading comma, so removing the first character leaves
            ' '3,7' rather than ',3,7'.
            idListString.Remove(0, 1)
            cmd.CommandText = cmd.CommandText & " and idConvention in (" & idListString.ToString() & ")"
        End If
        Try
            'Create a "firehouse cursor" for fast data retrieval
            reader = cmd.ExecuteReader()

            While reader.Read()
                ListeCode.Add(EncodeString(reader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur D'executeNonQuery", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIntervalCodeClass") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ListeCode
    End Function

    ''' <summary>
    ''' Looks up a code by exact CODE text within one convention and returns the whole object, or
    ''' Nothing when none matches. If several rows share the code, SingleRow keeps only the first,
    ''' in no defined order. Inactive codes are not filtered out.
    ''' </summary>
    Public Function GetIdCodeClassification(ByVal CodeClass As String, ByVal idConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassification Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetIdCodeClassification

        Dim CodeClassRet As CodeClassification = Nothing

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        'Create a command to access the DB
        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE CODE = :CodeClass AND IDCONVENTION = :IdConvention"
        OracleCommon.AddParamToCommand(cmd, "CodeClass", OracleDbType.NVarchar2, CodeClass)
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)
        ' The filter is appended after both parameters were added. The extra text brings no
        ' placeholder, so their positions do not change.
        If ExclureSpecifique Then
            cmd.CommandText = cmd.CommandText & " AND SPECIFIQUE = '0'"
        End If
        Try
            'Create a "firehouse cursor" for fast data retrieval 
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                CodeClassRet = CreateCodeFromDataReader(reader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur executeNonQuery", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdCodeClassification") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return CodeClassRet

    End Function

    ''' <summary>
    ''' Recherche les classifications ayant le texte spécifié
    ''' </summary>
    ''' <param name="typeSearch">Le type de données ou s'effectue la recherche</param>
    ''' <param name="textSearch">Le texte à rechercher</param>
    ''' <param name="idConvention">La convention</param>
    ''' <returns>Une liste triable de classification correspondant à la recherche</returns>
    ''' <remarks></remarks>
    Public Function GetCodeClassBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of GED.CodeClassification) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetCodeClassBy

        'Crée une commande vide pour accéder à la DB
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        ' Matching ignores case through lower() and the lowered parameter, and ignores accents
        ' through US7ASCII. Only non-specific codes whose inactive date is NULL or not yet past
        ' are returned, and an idConvention of 0 searches every convention. A Nothing textSearch
        ' fails inside the Try and surfaces as DALException.
        Dim result As New SortableBindingList(Of CodeClassification)

        Try
            cmd = New OracleCommand
            cmd.Connection = Me.DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandType = CommandType.Text

            ' A leading % switches to a contains search. Example: '%Ab%' takes this branch and
            ' loses its leading % to become 'Ab%', loses its trailing % below to become 'Ab', and
            ' is bound as 'ab', giving LIKE '%ab%'. A plain 'Ab' stays a prefix search, LIKE
            ' 'ab%'. A % in the middle of the text stays and acts as a wildcard.
            If textSearch.StartsWith("%") Then
                cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION where CONVERT(lower(Code), 'US7ASCII') like '%' || CONVERT(:textSearch, 'US7ASCII') || '%'"
                textSearch = textSearch.Substring(1, textSearch.Length - 1)
            Else
                cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION where CONVERT(lower(Code), 'US7ASCII') like CONVERT(:textSearch, 'US7ASCII') || '%'"
            End If
            ' Only the last % is removed, because the query itself adds the trailing wildcard.
            If textSearch.EndsWith("%") Then
                textSearch = textSearch.Remove(textSearch.LastIndexOf("%"), 1)
            End If
            ' The column is chosen by replacing the text lower(Code) in the selected statement,
            ' which contains it once. Any other typeSearch value keeps the search on CODE.
            If typeSearch = "Descripteur" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Descripteur)")
            ElseIf typeSearch = "Titre" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(titre)")
            ElseIf typeSearch = "Remarque" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Remarque)")
            ElseIf typeSearch = "Inactif" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Inactif)")
            End If
            ' The lowered text pairs with lower() on the column. Both sides are converted to
            ' US7ASCII, which drops accents.
            OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.NVarchar2, textSearch.ToLower)

            ' The convention parameter is added only together with its placeholder, after
            ' textSearch, keeping the parameters in placeholder order.
            If idConvention <> 0 Then
                cmd.CommandText = cmd.CommandText & " AND IDCONVENTION = :IdConvention"
                OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)
            End If
            ' Both filters are always appended last, after the optional convention filter.
            cmd.CommandText = cmd.CommandText & " AND SPECIFIQUE = '0'"
            cmd.CommandText = cmd.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"
            'Create a "firehouse cursor" for fast data retrieval 
            reader = cmd.ExecuteReader

            While reader.Read()
                result.Add(CreateCodeFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Récupère la liste de tous les codes de classification
    ''' </summary>
    ''' <returns>La liste de tous les codes de classification</returns>
    ''' <remarks></remarks>
    Public Function GetCodeClassList(ByVal IDConvention As Long) As GALMEZA.Weldarex.AlroTo.GED.CodeClassificationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetCodeClassList
        ' Returns non-specific codes whose inactive date is NULL or not yet past, sorted by CODE.
        ' An IDConvention of 0 drops the convention filter and lists every convention.
        Dim ccl As New CodeClassificationList

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2,REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0'"
        ' The parameter is added only when its placeholder is, so no unused parameter is bound
        ' when every convention is listed.
        If IDConvention <> 0 Then
            cmd.CommandText = cmd.CommandText & " AND IDCONVENTION = :IDConvention"
            OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)
        End If
        cmd.CommandText = cmd.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"

        cmd.CommandText = cmd.CommandText & " order by CODE"

        Try
            'Create a "firehouse cursor" for fast data retrieval 
            reader = cmd.ExecuteReader

            Dim newCode As CodeClassification = Nothing
            While reader.Read
                newCode = CreateCodeFromDataReader(reader)
                ccl.Add(newCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return ccl
    End Function

    ''' <summary>
    ''' Recherche les classifications ayant le texte spécifié
    ''' </summary>
    ''' <param name="typeSearch">le type de donnée ou s'effectue la recherche</param>
    ''' <param name="textSearch">le texte à rechercher</param>
    ''' <param name="idconvention">idConvention l'id de la convention courante</param>
    ''' <returns>Une liste de classification correspondant au texte à rechercher</returns>
    ''' <remarks></remarks>
    Public Function GetCodeClassListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As GALMEZA.Weldarex.AlroTo.GED.CodeClassificationList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICodeClassificationDAL.GetCodeClassListBy

        'Crée une commande vide pour accéder à la DB
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Dim result As CodeClassificationList = New CodeClassificationList

        Try
            cmd = New OracleCommand
            cmd.Connection = Me.DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandType = CommandType.Text
            ' Binding by name lets the single textSearch parameter fill both occurrences of
            ' :textSearch in the two-column searches, and frees the parameters from placeholder
            ' order. Unlike GetCodeClassBy, no US7ASCII conversion is applied, so accents must
            ' match exactly. A Nothing textSearch fails inside the Try and surfaces as
            ' DALException.
            cmd.BindByName = True
            ' SQLFETCHCODE has no WHERE, so each case below starts one, and the AND filters
            ' appended afterwards depend on it.
            cmd.CommandText = SQLFETCHCODE

            ' Any typeSearch not listed, for example 'ByCode', searches CODE alone.
            Select Case typeSearch
                Case "ByRemarque"
                    cmd.CommandText = cmd.CommandText & " WHERE LOWER(Remarque) LIKE :textSearch"
                Case "ByDescripteur"
                    cmd.CommandText = cmd.CommandText & " WHERE LOWER(Descripteur) LIKE :textSearch"
                Case "ByRemarqueDescripteur"
                    cmd.CommandText = cmd.CommandText & " WHERE (LOWER(Remarque) LIKE :textSearch OR LOWER(Descripteur) LIKE :textSearch) "
                Case "ByCodeTitre"
                    cmd.CommandText = cmd.CommandText & " WHERE (LOWER(Code) LIKE :textSearch OR LOWER(Titre) LIKE :textSearch) "
                Case Else
                    cmd.CommandText = cmd.CommandText & " WHERE LOWER(Code) LIKE :textSearch"
            End Select
            ' Text that does not end in % becomes a contains search, so "ab" turns into
            ' "%ab%". Text ending in % is used as given, so "ab%" is a prefix search. An empty
            ' textSearch becomes "%%", which matches every code.
            If textSearch.Length = 0 OrElse CStr(textSearch(textSearch.Length - 1)) <> "%" Then
                OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.NVarchar2, "%" & textSearch.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.NVarchar2, textSearch.ToLower)
            End If
            ' An idconvention of 0 searches every convention. Otherwise the filter joins the text
            ' filter with AND, after the WHERE added above.
            If idconvention <> 0 Then
                cmd.CommandText = cmd.CommandText & " AND IDCONVENTION = :IdConvention"
                OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)
            End If
            cmd.CommandText = cmd.CommandText & " AND SPECIFIQUE = '0'"
            cmd.CommandText = cmd.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"
            'Create a "firehouse cursor" for fast data retrieval 
            reader = cmd.ExecuteReader

            While reader.Read()
                result.Add(CreateCodeFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return result
    End Function

End Class
