' Reads reference links and a summary table of tracking tasks from Oracle and turns each row into
' an ObjetsReportEntity. Both public query methods follow the same steps. They build SQL text on
' the session connection, bind the command to the session transaction, and supply the convention
' id as a parameter. They then map rows one by one, log any failure before rethrowing it as a
' DALException, and dispose the reader and command in Finally. Caller-supplied ids are passed
' through Long.TryParse before being concatenated into IN lists, and any value that does not parse
' is written as NULL. The summary table relies on its ORDER BY to blank repeated titles within a
' group.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports System.ComponentModel
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client

Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements IObjetsReportEntityDAL

#Region "Declarations"



#End Region

    ''' <summary>
    ''' Returns the OBJET_REF links of the convention in both directions: the first half of the
    ''' UNION joins OBJET on ID_OBJET1, the second on ID_OBJET2. UNION, not UNION ALL, so a row
    ''' produced by both halves appears once. selectionNoSeq must not be Nothing, because Count is
    ''' read before the Try and such an exception would escape unwrapped.
    ''' </summary>
    Public Function GetReferencesObjet(oSession As DALSession, ByVal idConvention As Long, selectionNoSeq As List(Of String)) As List(Of ObjetsReportEntity) Implements GED.DAL.IObjetsReportEntityDAL.GetReferencesObjet

        'Déclaration des variables
        Dim retVal As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        'Initialisations
        cmd.CommandType = CommandType.Text
        ' The connection comes from the base session, not from oSession; oSession is only handed
        ' to the row mapper.
        cmd.Connection = MyBase.Session.Connection
        MyBase.Session.BindToTransaction(cmd)

        ' Select timeout is taken from the shared Parametres setting rather than the provider
        ' default.
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        ' The same :IdConvention name appears again in the second SELECT of the UNION, so the
        ' one parameter is bound by name.
        cmd.BindByName = True
        ' Named without the colon; with BindByName on it fills every :IdConvention placeholder in
        ' the text.
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        'Ajout d'une sélection éventuelle des documents physiques.
        If selectionNoSeq.Count > 0 Then
            Dim csId As New StringBuilder
            Dim csIdSelectionNoSeq As New StringBuilder
            csId.Append(" AND OBJET.ID = OBJET_REF.ID_OBJET1 AND OBJET_REF.ID_OBJET2 in(")
            csIdSelectionNoSeq.Append(" AND OBJET.ID = OBJET_REF.ID_OBJET2 AND OBJET_REF.ID_OBJET1 in(")

            ' Each id is written to both IN lists followed by a comma. For example, {"12","abc"}
            ' gives "in(12,NULL," before trimming; NULL matches nothing, so a bad value only drops
            ' out of the filter.
            For Each vl As String In selectionNoSeq
                ' Seuls des identifiants numériques sont insérés dans la requête
                Dim idSelection As Long
                If Long.TryParse(vl, idSelection) Then
                    csId.Append(idSelection.ToString() & ",")
                    csIdSelectionNoSeq.Append(idSelection.ToString() & ",")
                Else
                    csId.Append("NULL,")
                    csIdSelectionNoSeq.Append("NULL,")
                End If
            Next

            ' Removes the trailing comma; at least one value was appended because Count > 0, so
            ' there is always one to remove.
            csId.Remove(csId.Length - 1, 1)
            csIdSelectionNoSeq.Remove(csIdSelectionNoSeq.Length - 1, 1)

            csId.Append(")")
            csIdSelectionNoSeq.Append(")")

            ' The second SELECT is written inline, mirroring the prefix's column list, so that its
            ' IN list can target ID_OBJET1 while the first targets ID_OBJET2; the columns must
            ' stay in the same order for the UNION and the mapper.
            cmd.CommandText = SQLFETCHREFERENCES & csId.ToString() & _
                                " UNION " & _
                                " SELECT" & vbTab & "OBJET_REF.ID_OBJET1, OBJET_REF.ID_OBJET2, OBJET.TYPE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.IDPARENT " & _
                                "FROM" & vbTab & "OBJET_REF, OBJET " & _
                                "WHERE" & vbTab & "OBJET.IDCONVENTION = :IdConvention AND        " & _
                                "OBJET.SUPPRIME <> 'O' " & csIdSelectionNoSeq.ToString()

        Else
            ' Without a selection, every link of the convention is returned, with OBJET on either
            ' side of the reference.
            cmd.CommandText = SQLFETCHREFERENCES & " AND OBJET.ID = OBJET_REF.ID_OBJET1" & _
                                " UNION " & SQLFETCHREFERENCES & _
                                " AND OBJET.ID = OBJET_REF.ID_OBJET2"
        End If

        Try
            reader = cmd.ExecuteReader()

            ' Rows are mapped in reader order by CreateReferencesObjetFromDataReader; no rows
            ' gives an empty list, never Nothing.
            While reader.Read
                'Insertion dans la variable de retour 
                retVal.Add(CreateReferencesObjetFromDataReader(oSession, reader))
            End While

        Catch ex As Exception
            ' The original message is appended to the formatted text and the exception kept as
            ' inner, so callers see both.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetReferencesObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetReferencesObjet") & ex.Message, ex)
        Finally
            ' Close and Dispose are skipped when ExecuteReader failed, since the reader is then
            ' still Nothing.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Runs SQLFETCHIds, filtered on WOFL_TASK.IDTASK when ids are given, and joins the non-null
    ''' first column into one comma list. For example, rows 5, NULL, 9 give "5,9"; no rows give an
    ''' empty string.
    ''' </summary>
    Private Function GetIds(ByVal IdsTaches As List(Of Long)) As String

        'Déclaration des variables
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        Dim idsTache As String = String.Empty

        'Initialisations
        cmd.CommandType = CommandType.Text
        cmd.Connection = MyBase.Session.Connection
        MyBase.Session.BindToTransaction(cmd)

        ' With an empty IdsTaches no WHERE is added, so the query runs over the whole table.
        cmd.CommandText = SQLFETCHIds

        If IdsTaches.Count > 0 Then
            Dim csId As New StringBuilder

            csId.Append(" WHERE WOFL_TASK.IDTASK IN (")

            For Each vl As Long In IdsTaches
                ' Values are Long, so they are written directly with no parsing step.
                csId.Append(vl.ToString() & ",")
            Next

            csId.Remove(csId.Length - 1, 1)

            csId.Append("))")

            cmd.CommandText &= csId.ToString()
        End If

        Try
            reader = cmd.ExecuteReader()

            While reader.Read

                If Not reader.IsDBNull(0) Then
                    ' NULL values are skipped, so the list never holds an empty entry.
                    idsTache += reader.GetInt64(0) & ","
                End If

            End While

            If Not String.IsNullOrEmpty(idsTache) Then
                idsTache = idsTache.Remove(idsTache.Length - 1, 1)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIds'", ex)
            ' This DALException carries a fixed message and no inner exception; the cause is only
            ' in the log entry above.
            Throw New DALException("An exception occured in GetIds while trying to get IdDocumentPhysique into table OBJET_REF in the ORACLE data source.")
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return idsTache
    End Function

    ''' <summary>
    ''' Builds the summary table for the tracking tasks whose ids are the GROUPTASK of the given
    ''' task ids. isEVDAVEL picks both the query and the row mapper, and taskNumberActivate is
    ''' passed on to the mapper.
    ''' </summary>
    Public Function GetTableauSommaireCorrespondance(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal IdsTaches As String, ByVal taskNumberActivate As Boolean, ByVal isEVDAVEL As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetTableauSommaireCorrespondance

        'Déclaration des variables
        Dim retVal As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        'Initialisations
        cmd.CommandType = CommandType.Text
        m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance avant cmd.Connection")
        cmd.Connection = MyBase.Session.Connection
        MyBase.Session.BindToTransaction(cmd)

        ' Seuls des identifiants numériques sont insérés dans la requête
        Dim idsTachesValides As New List(Of String)
        ' IdsTaches is a comma list. Long.TryParse allows surrounding spaces, so "7, 8,x" gives
        ' "7,8,NULL". An empty string splits into one empty item and gives "NULL".
        If IdsTaches IsNot Nothing Then
            For Each vl As String In IdsTaches.Split(","c)
                Dim idTache As Long
                If Long.TryParse(vl, idTache) Then
                    idsTachesValides.Add(idTache.ToString())
                Else
                    idsTachesValides.Add("NULL")
                End If
            Next
        End If
        ' Nothing leaves the list empty; "NULL" keeps the IN clause valid SQL, and IN (NULL)
        ' matches no task, so the call returns an empty list.
        If idsTachesValides.Count = 0 Then
            idsTachesValides.Add("NULL")
        End If
        Dim listeIdsTaches As String = String.Join(",", idsTachesValides)

        ' The two queries differ only in three extra trailing columns in the EVDAVEL version
        ' (OBJ_ACTION.ID, TASK_ACTION.AUTHORID, TASK_ACTION.AUTHORUSERFCTID). Each mapper
        ' called in the loop reads its own query by column position, so a column added or
        ' moved in one query must be matched in the mapper it feeds.
        If isEVDAVEL = False Then
            ' Each OBJ_COMM child of a tracking object needs a task not in status 4 (inner join).
            ' Action grandchildren, their tasks and the reference object's metadata are optional.
            ' One OBJ_COMM can yield several rows when it has several actions or several matching
            ' metadata rows, for instance META_DEST's LIKE. That is why the loop below blanks
            ' repeats.
            cmd.CommandText = "SELECT CONVENTION.CODE, OBJ_SUIVI.ID, META_SyGID_SC.VALEURE, META_DEST.VALEURE, META_AUTEUR.VALEURE, OBJ_REF.TITRE, OBJ_SUIVI.TITRE, OBJ_COMM.TITRE, " & _
                "TASK_COMM.TRANSMITTEDDATE, TASK_COMM.DUEDATE, TASK_COMM.COMPLETEDDATE, TASK_SUIVI.TASK_NUMBER, TASK_SUIVI.RANK, OBJ_SUIVI.IDPARENT, OBJ_ACTION.TITRE, OBJ_COMM.ID, " & _
                "TASK_ACTION.TRANSMITTEDDATE, TASK_ACTION.DUEDATE, TASK_ACTION.COMPLETEDDATE, TASK_COMM.RANK, TASK_ACTION.RANK, TASK_COMM.POSTPONEMENTDATE, TASK_ACTION.POSTPONEMENTDATE " & _
                "FROM WOFL_TASK TASK_SUIVI inner join OBJET OBJ_SUIVI " & _
                    "ON TASK_SUIVI.idtask = OBJ_SUIVI.ID AND TASK_SUIVI.STATUS <> 4 " & _
                    "INNER JOIN CONVENTION " & _
                "ON OBJ_SUIVI.IDCONVENTION = CONVENTION.OBJETID " & _
                    "INNER JOIN OBJET OBJ_COMM " & _
                "ON OBJ_SUIVI.ID IN (OBJ_COMM.IDPARENT) " & _
                    "LEFT OUTER JOIN OBJET OBJ_ACTION " & _
                "ON OBJ_COMM.ID IN (OBJ_ACTION.IDPARENT) " & _
                    "LEFT OUTER JOIN WOFL_TASK TASK_ACTION " & _
                "ON OBJ_ACTION.ID = TASK_ACTION.IDTASK AND TASK_ACTION.STATUS <> 4 " & _
                    "INNER JOIN WOFL_TASK TASK_COMM " & _
               "ON OBJ_COMM.ID = TASK_COMM.IDTASK AND TASK_COMM.STATUS <> 4 " & _
                    "LEFT OUTER JOIN OBJET OBJ_REF " & _
               "ON TASK_SUIVI.IDREFPRINCIPAL = OBJ_REF.ID " & _
                " LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_SyGID_SC " & _
                "ON OBJ_REF.ID = META_SyGID_SC.IDOBJETPROPRIETAIRE AND META_SyGID_SC.TITRE = 'SyGID_SC' " & _
            "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_AUTEUR " & _
                "ON OBJ_REF.ID = META_AUTEUR.IDOBJETPROPRIETAIRE AND META_AUTEUR.TITRE IN ('Nom_auteur_organisme', 'Nom_auteur_Organisme') " & _
                "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DEST " & _
            "ON OBJ_REF.ID = META_DEST.IDOBJETPROPRIETAIRE AND META_DEST.TITRE like ('Destinataire%') " & _
                "WHERE  OBJ_SUIVI.IDCONVENTION = :IdConvention " & _
                "AND OBJ_SUIVI.SUPPRIME <> 'O' and TASK_SUIVI.idtask IN (SELECT DISTINCT WOFL_TASK.GROUPTASK FROM WOFL_TASK WHERE WOFL_TASK.IDTASK IN (" & listeIdsTaches & ")) " & _
                "ORDER BY OBJ_COMM.IDPARENT, OBJ_COMM.ID"
        Else
            ' Same joins, filter and ordering as the other query, so both produce the same row
            ' groups.
            cmd.CommandText = "SELECT CONVENTION.CODE, OBJ_SUIVI.ID, META_SyGID_SC.VALEURE, META_DEST.VALEURE, META_AUTEUR.VALEURE, OBJ_REF.TITRE, OBJ_SUIVI.TITRE, OBJ_COMM.TITRE, " & _
                "TASK_COMM.TRANSMITTEDDATE, TASK_COMM.DUEDATE, TASK_COMM.COMPLETEDDATE, TASK_SUIVI.TASK_NUMBER, TASK_SUIVI.RANK, OBJ_SUIVI.IDPARENT, OBJ_ACTION.TITRE, OBJ_COMM.ID, " & _
                "TASK_ACTION.TRANSMITTEDDATE, TASK_ACTION.DUEDATE, TASK_ACTION.COMPLETEDDATE, TASK_COMM.RANK, TASK_ACTION.RANK, TASK_COMM.POSTPONEMENTDATE, TASK_ACTION.POSTPONEMENTDATE, OBJ_ACTION.ID, TASK_ACTION.AUTHORID, TASK_ACTION.AUTHORUSERFCTID  " & _
                "FROM WOFL_TASK TASK_SUIVI inner join OBJET OBJ_SUIVI " & _
                    "ON TASK_SUIVI.idtask = OBJ_SUIVI.ID AND TASK_SUIVI.STATUS <> 4 " & _
                    "INNER JOIN CONVENTION " & _
                "ON OBJ_SUIVI.IDCONVENTION = CONVENTION.OBJETID " & _
                    "INNER JOIN OBJET OBJ_COMM " & _
                "ON OBJ_SUIVI.ID IN (OBJ_COMM.IDPARENT) " & _
                    "LEFT OUTER JOIN OBJET OBJ_ACTION " & _
                "ON OBJ_COMM.ID IN (OBJ_ACTION.IDPARENT) " & _
                    "LEFT OUTER JOIN WOFL_TASK TASK_ACTION " & _
                "ON OBJ_ACTION.ID = TASK_ACTION.IDTASK AND TASK_ACTION.STATUS <> 4 " & _
                    "INNER JOIN WOFL_TASK TASK_COMM " & _
               "ON OBJ_COMM.ID = TASK_COMM.IDTASK AND TASK_COMM.STATUS <> 4 " & _
                    "LEFT OUTER JOIN OBJET OBJ_REF " & _
               "ON TASK_SUIVI.IDREFPRINCIPAL = OBJ_REF.ID " & _
                "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_SyGID_SC " & _
                "ON OBJ_REF.ID = META_SyGID_SC.IDOBJETPROPRIETAIRE AND META_SyGID_SC.TITRE = 'SyGID_SC' " & _
            "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_AUTEUR " & _
                "ON OBJ_REF.ID = META_AUTEUR.IDOBJETPROPRIETAIRE AND META_AUTEUR.TITRE IN ('Nom_auteur_organisme', 'Nom_auteur_Organisme') " & _
                "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DEST " & _
            "ON OBJ_REF.ID = META_DEST.IDOBJETPROPRIETAIRE AND META_DEST.TITRE like ('Destinataire%') " & _
                "WHERE  OBJ_SUIVI.IDCONVENTION = :IdConvention " & _
                "AND OBJ_SUIVI.SUPPRIME <> 'O' and TASK_SUIVI.idtask IN (SELECT DISTINCT WOFL_TASK.GROUPTASK FROM WOFL_TASK WHERE WOFL_TASK.IDTASK IN (" & listeIdsTaches & ")) " & _
                "ORDER BY OBJ_COMM.IDPARENT, OBJ_COMM.ID"

        End If
        ' BindByName is not set on this command, so binding is by position; this works because the
        ' text holds a single :IdConvention placeholder.
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance avant cmd.ExecuteReader()")
            reader = cmd.ExecuteReader()
            m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance après cmd.ExecuteReader()")
            Dim objet As New ObjetsReportEntity
            ' Starts at 0, so the first row counts as new unless the mapper gives it an
            ' IdTacheCommande of 0.
            Dim oldidComm As Long = 0
            m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance avant Parametres.GetParameters")
            ' Loaded once per call, before the loop, and inside the Try so a failure here is also
            ' wrapped in DALException.
            Dim oParameters As Parametres = Parametres.GetParameters(MyBase.Session, idConvention)
            m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance après Parametres.GetParameters")
            While reader.Read

                m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance avant CreateTableauSommaireCorrespondanceFromDataReader")
                If isEVDAVEL = False Then
                    ' A new entity comes back from the mapper for each row, so blanking fields
                    ' below never touches earlier rows in retVal.
                    objet = CreateTableauSommaireCorrespondanceFromDataReader(reader, taskNumberActivate)
                Else
                    objet = CreateTableauSommaireCorrespondanceFromDataReaderEVDAVEL(reader, taskNumberActivate)
                End If
                m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance après CreateTableauSommaireCorrespondanceFromDataReader")

                ' Rows for the same command task arrive one after another, so comparing with
                ' the previous row alone is enough to spot a repeat. A repeated row keeps its
                ' dates and action columns but loses the titles (and, outside EVDAVEL, the
                ' recipient and author), so those values print once per group. This depends on
                ' the ORDER BY in both queries.
                If oldidComm = objet.IdTacheCommande Then ' d'où controle des dossier Physique multiple, lié à La meta SYGID_SC , le mettre au tableau sommaire
                    If isEVDAVEL = False Then
                        objet.Destinataire = Nothing
                        objet.NomAuteurOrganisme = Nothing
                    End If
                    objet.ObjTitre = Nothing
                    objet.TitreTache = Nothing
                Else
                    ' Only a change of command task updates the marker, so all rows of one group
                    ' are compared against the same id.
                    oldidComm = objet.IdTacheCommande
                End If

                ' propriete ajoutée Desription de l'organisme
                If oParameters.DescriptionOrganismePublic <> Nothing And oParameters.DescriptionOrganismePublic <> "" Then
                    objet.DescriptionOrganismePublic = oParameters.DescriptionOrganismePublic
                End If
                m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance avant retVal.Add")
                retVal.Add(objet)
                m_logger.Debug("OracleObjetsReportEntityDAL.vb : Function GetTableauSommaireCorrespondance après retVal.Add")
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTableauSommaireCorrespondance'", ex)
            ' Same wrapping as GetReferencesObjet: formatted text, then the original message, with
            ' the exception kept as inner.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTableauSommaireCorrespondance") & ex.Message, ex)

        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        ' Rows keep the query's ORDER BY order, with repeated titles already blanked.
        Return retVal
    End Function

    ' Pour les etiquette
    Private Function CreateObjetsFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal typeRapport As String) As ObjetsReportEntity

        'Vérifications
        Dim oObjetReportCorresp As New ObjetsReportEntity
        ' Maps a label row by column position: 0 convention code, 1 id, 2 creation date, 3 title,
        ' 4 description, 5 type, 6 copy kind, 7 sequence, then code-class, location, metadata,
        ' parent and confidentiality columns up to 21.
        Dim reader As OracleDataReader = objReader
        oObjetReportCorresp.OSession = oSession

        ' Each string column goes through BaseDAL.EncodeString before being stored; numeric and
        ' date columns are stored as read.
        If (Not reader.IsDBNull(0)) Then
            oObjetReportCorresp.Convention = BaseDAL.EncodeString(reader.GetString(0))
        End If

        If (Not reader.IsDBNull(1)) Then
            oObjetReportCorresp.ObjId = reader.GetInt64(1)
        End If

        If (Not reader.IsDBNull(2)) Then
            oObjetReportCorresp.DateCreation = reader.GetDateTime(2)
        End If

        If (Not reader.IsDBNull(3)) Then
            oObjetReportCorresp.ObjTitre = BaseDAL.EncodeString(reader.GetString(3))
        End If

        If (Not reader.IsDBNull(4)) Then
            oObjetReportCorresp.ObjDescription = BaseDAL.EncodeString(reader.GetString(4))
        End If

        If (Not reader.IsDBNull(5)) Then
            ' Oracle NUMBER is read as Decimal and turned into a Long through its text; for
            ' example 3 becomes "3", then 3.
            oObjetReportCorresp.ObjType = Long.Parse(reader.GetDecimal(5).ToString)
        End If

        If (Not reader.IsDBNull(6)) Then

            ' Column 6 value 1 gives S and 2 gives P, with the long labels for Résumé. Any other
            ' value or report type leaves ObjTypeExemplaire untouched, while NULL sets it to an
            ' empty string.
            Select Case typeRapport
                Case "Bordereau", "Fiche"
                    If (reader.GetDecimal(6) = 1) Then
                        oObjetReportCorresp.ObjTypeExemplaire = "S"
                    ElseIf (reader.GetDecimal(6) = 2) Then
                        oObjetReportCorresp.ObjTypeExemplaire = "P"
                    End If

                Case "Résumé"
                    If (reader.GetDecimal(6) = 1) Then
                        oObjetReportCorresp.ObjTypeExemplaire = "S - Secondaire"
                    ElseIf (reader.GetDecimal(6) = 2) Then
                        oObjetReportCorresp.ObjTypeExemplaire = "P - Principal"
                    End If
            End Select

        Else
            oObjetReportCorresp.ObjTypeExemplaire = ""
        End If

        If (Not reader.IsDBNull(7)) Then
            ' Prefixed with a space so the sequence can be appended straight after another text.
            oObjetReportCorresp.ObjSequence = " " + BaseDAL.EncodeString(reader.GetString(7))
        End If

        ' The code class depends on ObjType. Dossier and Contenant compute it from ObjId through
        ' Calendrier and take the title from column 9. DossierPhysique computes it only when
        ' column 10 is non-null and takes the title from 11. Email copies columns 10 and 11 as
        ' text. Other types leave both unset, and column 8 is not read here.
        Select Case oObjetReportCorresp.ObjType

            Case GEDObjetTypes.Dossier
                If (Not reader.IsDBNull(1)) Then
                    oObjetReportCorresp.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(oObjetReportCorresp.ObjId)
                End If

                If (Not reader.IsDBNull(9)) Then
                    oObjetReportCorresp.ObjCodeClassTitre = BaseDAL.EncodeString(reader.GetString(9))
                End If

            Case GEDObjetTypes.DossierPhysique
                If (Not reader.IsDBNull(10)) Then
                    oObjetReportCorresp.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(oObjetReportCorresp.ObjId)
                End If

                If (Not reader.IsDBNull(11)) Then
                    oObjetReportCorresp.ObjCodeClassTitre = BaseDAL.EncodeString(reader.GetString(11))
                End If

            Case GEDObjetTypes.Contenant
                If (Not reader.IsDBNull(1)) Then
                    oObjetReportCorresp.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(oObjetReportCorresp.ObjId)
                End If

                If (Not reader.IsDBNull(9)) Then
                    oObjetReportCorresp.ObjCodeClassTitre = BaseDAL.EncodeString(reader.GetString(9))
                End If

            Case GEDObjetTypes.Email

                If (Not reader.IsDBNull(10)) Then
                    oObjetReportCorresp.ObjCodeClass = BaseDAL.EncodeString(reader.GetString(10))
                End If

                If (Not reader.IsDBNull(11)) Then
                    oObjetReportCorresp.ObjCodeClassTitre = BaseDAL.EncodeString(reader.GetString(11))
                End If

        End Select

        ' Remaining columns are copied only when non-null; otherwise the property keeps its
        ' default.
        If (Not reader.IsDBNull(12)) Then
            oObjetReportCorresp.ObjUA = BaseDAL.EncodeString(reader.GetString(12))
        End If

        If (Not reader.IsDBNull(13)) Then
            oObjetReportCorresp.ObjUATitre = BaseDAL.EncodeString(reader.GetString(13))
        End If

        If (Not reader.IsDBNull(14)) Then
            oObjetReportCorresp.Disposition = BaseDAL.EncodeString(reader.GetString(14))
        End If

        If (Not reader.IsDBNull(15)) Then
            oObjetReportCorresp.Boite = BaseDAL.EncodeString(reader.GetString(15))
        End If

        If (Not reader.IsDBNull(16)) Then
            oObjetReportCorresp.MetaId = reader.GetInt64(16)
        End If

        If (Not reader.IsDBNull(17)) Then
            oObjetReportCorresp.MetaTitre = BaseDAL.EncodeString(reader.GetString(17))
        End If

        If (Not reader.IsDBNull(18)) Then
            oObjetReportCorresp.MetaValeure = BaseDAL.EncodeString(reader.GetString(18))
        End If

        If (Not reader.IsDBNull(19)) Then
            oObjetReportCorresp.IDParent = reader.GetInt64(19)
        End If

        ' CONFIDENTIALITE 
        If (Not reader.IsDBNull(20)) Then
            oObjetReportCorresp.ConfidentialityLevel = CInt(reader.GetDecimal(20))
        End If
        If (Not reader.IsDBNull(21)) Then
            oObjetReportCorresp.ConfidentialityDescription = BaseDAL.EncodeString(reader.GetString(21))
        End If

        ' Contenant uses its own id and DossierPhysique its parent's (column 19) to look up the
        ' volume, one extra lookup per row. Long.MinValue marks the other types as having no
        ' volume.
        If (oObjetReportCorresp.ObjType = GEDObjetTypes.Contenant) Then
            oObjetReportCorresp.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(oObjetReportCorresp.ObjId, oSession).Volume
        ElseIf (oObjetReportCorresp.ObjType = GEDObjetTypes.DossierPhysique) Then
            oObjetReportCorresp.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(oObjetReportCorresp.IDParent, oSession).Volume
        Else
            oObjetReportCorresp.Volume = Long.MinValue
        End If


        'v1.2.X => 1.3.x
        oObjetReportCorresp.Repondant = String.Empty
        ' These fields have no column in this row, so they are set to empty strings (DocumentJoint
        ' to "Non") for the report.
        oObjetReportCorresp.Appelation = String.Empty
        oObjetReportCorresp.AuteurNom = String.Empty
        oObjetReportCorresp.AuteurPrenom = String.Empty
        oObjetReportCorresp.TitreMeta = String.Empty
        oObjetReportCorresp.Organisme = String.Empty
        oObjetReportCorresp.Adresse = String.Empty
        oObjetReportCorresp.Ville = String.Empty
        oObjetReportCorresp.Province = String.Empty
        oObjetReportCorresp.Codepostal = String.Empty
        oObjetReportCorresp.Telephone = String.Empty
        oObjetReportCorresp.Telecopieur = String.Empty
        oObjetReportCorresp.Courriel = String.Empty
        oObjetReportCorresp.Provenance = String.Empty
        oObjetReportCorresp.CodeSuivi = String.Empty
        oObjetReportCorresp.IndexSp = String.Empty
        oObjetReportCorresp.Langue = String.Empty
        oObjetReportCorresp.LangueCorr = String.Empty
        oObjetReportCorresp.DocumentJoint = "Non" 'Default "Non"
        oObjetReportCorresp.Pays = String.Empty
        oObjetReportCorresp.Localisation = String.Empty
        oObjetReportCorresp.Poste = String.Empty

        ' Clears only the local copy; the caller's objReader, passed ByRef, is left open and still
        ' positioned on its row.
        reader = Nothing

        Return oObjetReportCorresp

    End Function
End Class
