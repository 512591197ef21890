' Builds and runs Oracle queries for three reports: the transmission sheet per command, the
' correspondence summary and an object count used for the deposit slip. Each method puts SQL text
' on an OracleCommand that uses the session's connection and transaction, and binds :IdConvention
' plus any optional filter values. It then reads the rows and maps each one to an
' ObjetsReportEntity through a Create…FromDataReader helper. Failures are logged, then thrown
' again as DALException, and the command is disposed in every case. The two list methods start
' from the same choice: a list of task ids, or else the whole convention.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL.Resources
Imports GALMEZA.Weldarex.AlroTo.Commun.Entity.Common
Imports Oracle.DataAccess.Client
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.Resources
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils

Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements IObjetsReportEntityDAL

#Region "Rapport D - Fiche de Transmission"

    ''' <summary>
    ''' Returns one entity per row of a three-branch UNION ALL query for one convention, covering
    ''' documents, files and emails. With TraitementParGestionTaches set, the rows come only from
    ''' the given top-level tasks, so IdsTaches must not be Nothing. Otherwise the rows come from
    ''' the resource queries, narrowed by selectionNoSeq (which must not be Nothing) and by the
    ''' author and recipient ranges. An empty IdsTaches in task mode returns an empty list without
    ''' querying the database.
    ''' </summary>
    Public Function GetFicheTransmissionParCommande(oSession As Commun.DAL.DALSession, idConvention As Long, TraitementParGestionTaches As Boolean, IdsTaches As List(Of Long), selectionNoSeq As List(Of String), intervDeAuteur As String, intervAAuteur As String, intervDeDestinataire As String, intervADestinataire As String, taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetFicheTransmissionParCommande

        Dim oListe As New List(Of ObjetsReportEntity)()

        Dim oCommand As New OracleCommand()
        Dim oReader As OracleDataReader = Nothing

        Dim str As String = String.Empty
        ' Stays False only in task mode with no task ids. In that case the execute branch is
        ' skipped and the empty list is returned.
        Dim found As Boolean = False

        oCommand.CommandType = CommandType.Text
        oCommand.Connection = Me.Session.Connection
        ' The command runs on Me.Session's connection and transaction. The oSession argument is
        ' not used for this.
        Me.Session.BindToTransaction(oCommand)

        If TraitementParGestionTaches Then

            If IdsTaches.Count > 0 Then

                ' Builds a comma-separated id list for the IN clauses. For example, IdsTaches {12,
                ' 45, 7} gives "12,45,7", because the first id is written without a leading comma.
                Dim listeIDS As String = String.Empty
                For Each idTache As Long In IdsTaches
                    If String.IsNullOrEmpty(listeIDS) Then
                        listeIDS = idTache.ToString()
                    Else
                        listeIDS = listeIDS & "," & idTache.ToString()
                    End If
                Next
                found = True

                ' The document branch starts from the convention and joins top-level task objects
                ' (IDPARENT = 0) to their WOFL_TASK row. It follows IDREFPRINCIPAL to the
                ' referenced object and takes the calendar, classification code and administrative
                ' unit from that object's parent folder. Each metadata LEFT JOIN picks one value
                ' by its upper-cased title. Child command objects and their child action objects
                ' are joined below the task, so one task can yield several rows. An action may be
                ' missing, which is why the ACTION conditions accept NULL.
                oCommand.CommandText &= "SELECT CONVENTION.CODE, " & _
                      "DOCUMENTPHYS_O.ID, " & _
                      "DOCUMENTPHYS_O.CREELE, " & _
                      "DOCUMENTPHYS_O.TITRE, " & _
                      "DOCUMENTPHYS_O.DESCRIPTION, " & _
                      "DOCUMENTPHYS_O.TYPE, " & _
                      "CALENDRIER.EXEMPLAIRE, " & _
                      "CALENDRIER.NUMEROSEQUENCE, " & _
                      "CODECLASSIFICATION.CODE, " & _
                      "CODECLASSIFICATION.TITRE, " & _
                      "UNITEADM.CODE, " & _
                      "UNITEADM.DESCRIPTION, " & _
                      "META_REPONDANT.VALEURE, " & _
                      "META_DATERECEPTION.VALEURE, " & _
                      "META_DOSSIERBSM.VALEURE, " & _
                      "META_NOMAUTEURORG.VALEURE, " & _
                      "META_NOMCCORG.VALEURE, " & _
                      "META_DESTINATAIRE.VALEURE, " & _
                      "DOCUMENTPHYS_O.IDPARENT, " & _
                      "COMMANDE_O.ID COMMANDE_O_ID, " & _
                      "ACTION_O.ID ACTION_O_ID, " & _
                      "SUIVI.TASK_NUMBER SUIVI_TASKNUMBER, " & _
                      "SUIVI_O.ID SUIVI_O_ID, " & _
                      "COMMANDE.RANK COMMANDE_RANK, " & _
                      "ACTION.RANK ACTION_RANK, " & _
                      "COMMANDE.DUEDATE, " & _
                      "COMMANDE.POSTPONEMENTDATE, " & _
                      "DOCUMENTPHYS.DATEDUDOCUMENT, " & _
                      "COMMANDE_O.TITRE, " & _
                      "COMMANDE.REMARK, " & _
                      "ACTION_O.TITRE " & _
                      "FROM Convention " & _
                      "INNER JOIN OBJET SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID " & _
                      "INNER JOIN WOFL_TASK SUIVI ON SUIVI_O.ID = SUIVI.IDTASK " & _
                      "INNER JOIN OBJET DOCUMENTPHYS_O ON SUIVI.IDREFPRINCIPAL = DOCUMENTPHYS_O.ID " & _
                      "INNER JOIN OBJET DOSSIERPHYS_O ON DOCUMENTPHYS_O.IDPARENT = DOSSIERPHYS_O.ID " & _
                      "INNER JOIN SYGID_DOCUMENTPHYSIQUE DOCUMENTPHYS ON DOCUMENTPHYS_O.ID = DOCUMENTPHYS.IDDOCUMENTPHYSIQUE " & _
                      "INNER JOIN CALENDRIER ON DOSSIERPHYS_O.ID = CALENDRIER.IDOBJET " & _
                      "INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
                      "INNER JOIN SYGID_UNITEADMINISTRATIVE UNITEADM ON DOSSIERPHYS_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_REPONDANT ON DOCUMENTPHYS_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND UPPER(META_REPONDANT.TITRE) = 'RÉPONDANT' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DATERECEPTION ON DOCUMENTPHYS_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND UPPER(META_DATERECEPTION.TITRE) = 'DATE_RÉCEPTION' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DOSSIERBSM ON DOCUMENTPHYS_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND UPPER(META_DOSSIERBSM.TITRE) = 'DOSSIER_BSM' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_SYGIDSC ON DOCUMENTPHYS_O.ID = META_SYGIDSC.IDOBJETPROPRIETAIRE AND UPPER(META_SYGIDSC.TITRE) = 'SYGID_SC' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMAUTEURORG ON DOCUMENTPHYS_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMAUTEURORG.TITRE)= 'NOM_AUTEUR_ORGANISME' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMCCORG ON DOCUMENTPHYS_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMCCORG.TITRE) = 'NOM_COPIE_CONFORME_ORGANISME' " & _
                      "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DESTINATAIRE ON DOCUMENTPHYS_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND UPPER(META_DESTINATAIRE.TITRE) = 'DESTINATAIRE' " & _
                      "LEFT OUTER JOIN OBJET COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT " & _
                      "LEFT OUTER JOIN WOFL_TASK COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK " & _
                      "LEFT OUTER JOIN OBJET ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT " & _
                      "LEFT OUTER JOIN WOFL_TASK ACTION ON ACTION_O.ID = ACTION.IDTASK " & _
                      "WHERE DOCUMENTPHYS_O.IDCONVENTION = :IdConvention " & _
                      "AND DOCUMENTPHYS_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <> 'O' AND COMMANDE_O.SUPPRIME <> 'O' " & _
                      "AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') " & _
                      "AND SUIVI_O.IDPARENT = 0 AND DOCUMENTPHYS_O.TYPE = 7 " & _
                      "AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "
                ' The task filter is appended to each branch separately, because every SELECT in a
                ' UNION ALL has its own WHERE clause. It must be added before the next " UNION ALL
                ' " text.
                oCommand.CommandText &= " AND SUIVI_O.ID in (" & listeIDS.ToString() & ")"

                'FICHIERS

                oCommand.CommandText &= " UNION ALL " & _
              "SELECT CONVENTION.CODE, " & _
             "FICHIER_O.ID, " & _
             "FICHIER_O.CREELE, " & _
             "FICHIER_O.TITRE, " & _
             "FICHIER_O.DESCRIPTION, " & _
             "FICHIER_O.TYPE, " & _
             "CALENDRIER.EXEMPLAIRE, " & _
             "CALENDRIER.NUMEROSEQUENCE, " & _
             "CODECLASSIFICATION.CODE, " & _
             "CODECLASSIFICATION.TITRE, " & _
             "UNITEADM.CODE, " & _
             "UNITEADM.DESCRIPTION, " & _
             "META_REPONDANT.VALEURE, " & _
             "META_DATERECEPTION.VALEURE, " & _
             "META_DOSSIERBSM.VALEURE, " & _
             "META_NOMAUTEURORG.VALEURE, " & _
             "META_NOMCCORG.VALEURE, " & _
             "META_DESTINATAIRE.VALEURE, " & _
             "FICHIER_O.IDPARENT, " & _
             "COMMANDE_O.ID COMMANDE_O_ID, " & _
             "ACTION_O.ID ACTION_O_ID, " & _
             "SUIVI.TASK_NUMBER SUIVI_TASKNUMBER, " & _
             "SUIVI_O.ID SUIVI_O_ID, " & _
             "COMMANDE.RANK COMMANDE_RANK, " & _
             "ACTION.RANK ACTION_RANK, " & _
             "COMMANDE.DUEDATE, " & _
             "COMMANDE.POSTPONEMENTDATE, " & _
             "FICHIER.DATEDUDOCUMENT, " & _
             "COMMANDE_O.TITRE, " & _
             "COMMANDE.REMARK, " & _
             "ACTION_O.TITRE " & _
             "FROM Convention " & _
             "INNER JOIN OBJET SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID " & _
             "INNER JOIN WOFL_TASK SUIVI ON SUIVI_O.ID = SUIVI.IDTASK " & _
             "INNER JOIN OBJET FICHIER_O ON SUIVI.IDREFPRINCIPAL = FICHIER_O.ID " & _
             "INNER JOIN FICHIER ON FICHIER_O.ID = FICHIER.OBJETID " & _
             "INNER JOIN CALENDRIER ON FICHIER_O.ID = CALENDRIER.IDOBJET " & _
             "INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
             "INNER JOIN SYGID_UNITEADMINISTRATIVE UNITEADM ON FICHIER_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_REPONDANT ON FICHIER_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND UPPER(META_REPONDANT.TITRE) = 'RÉPONDANT' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DATERECEPTION ON FICHIER_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND UPPER(META_DATERECEPTION.TITRE) = 'DATE_RÉCEPTION' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DOSSIERBSM ON FICHIER_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND UPPER(META_DOSSIERBSM.TITRE) = 'DOSSIER_BSM' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMAUTEURORG ON FICHIER_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMAUTEURORG.TITRE) = 'NOM_AUTEUR_ORGANISME' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMCCORG ON FICHIER_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMCCORG.TITRE) = 'NOM_COPIE_CONFORME_ORGANISME' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DESTINATAIRE ON FICHIER_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND UPPER(META_DESTINATAIRE.TITRE) = 'DESTINATAIRE' " & _
             "LEFT OUTER JOIN OBJET COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT " & _
             "LEFT OUTER JOIN WOFL_TASK COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK " & _
             "LEFT OUTER JOIN OBJET ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT " & _
             "LEFT OUTER JOIN WOFL_TASK ACTION ON ACTION_O.ID = ACTION.IDTASK " & _
             "WHERE FICHIER_O.IDCONVENTION = :IdConvention " & _
             "AND FICHIER_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <> 'O' AND COMMANDE_O.SUPPRIME <> 'O' " & _
             "AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') " & _
             "AND SUIVI_O.IDPARENT = 0 AND FICHIER_O.TYPE = 2 " & _
              "AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "
                ' The file branch has the same column count and order as the document branch, as
                ' UNION ALL requires. Here the calendar and administrative unit join the file
                ' object itself rather than a parent folder, TYPE must equal 2, and the date
                ' column comes from FICHIER.
                oCommand.CommandText &= " AND SUIVI_O.ID in (" & listeIDS.ToString() & ")"


                'EMAILS
                oCommand.CommandText &= " UNION ALL " & _
              "SELECT CONVENTION.CODE, " & _
             "EMAIL_O.ID, " & _
             "EMAIL_O.CREELE, " & _
             "EMAIL_O.TITRE, " & _
             "EMAIL_O.DESCRIPTION, " & _
             "EMAIL_O.TYPE, " & _
             "CALENDRIER.EXEMPLAIRE, " & _
             "CALENDRIER.NUMEROSEQUENCE, " & _
             "CODECLASSIFICATION.CODE, " & _
             "CODECLASSIFICATION.TITRE, " & _
             "UNITEADM.CODE, " & _
             "UNITEADM.DESCRIPTION, " & _
             "META_REPONDANT.VALEURE, " & _
             "META_DATERECEPTION.VALEURE, " & _
             "META_DOSSIERBSM.VALEURE, " & _
             "META_NOMAUTEURORG.VALEURE, " & _
             "META_NOMCCORG.VALEURE, " & _
             "META_DESTINATAIRE.VALEURE, " & _
             "EMAIL_O.IDPARENT, " & _
             "COMMANDE_O.ID COMMANDE_O_ID, " & _
             "ACTION_O.ID ACTION_O_ID, " & _
             "SUIVI.TASK_NUMBER SUIVI_TASKNUMBER, " & _
             "SUIVI_O.ID SUIVI_O_ID, " & _
             "COMMANDE.RANK COMMANDE_RANK, " & _
             "ACTION.RANK ACTION_RANK, " & _
             "COMMANDE.DUEDATE, " & _
             "COMMANDE.POSTPONEMENTDATE, " & _
             "EMAIL.DATEDUDOCUMENT, " & _
             "COMMANDE_O.TITRE, " & _
             "COMMANDE.REMARK, " & _
             "ACTION_O.TITRE " & _
             "FROM Convention " & _
             "INNER JOIN OBJET SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID " & _
             "INNER JOIN WOFL_TASK SUIVI ON SUIVI_O.ID = SUIVI.IDTASK " & _
             "INNER JOIN OBJET EMAIL_O ON SUIVI.IDREFPRINCIPAL = EMAIL_O.ID " & _
             "INNER JOIN EMAIL ON EMAIL_O.ID = EMAIL.OBJETID " & _
             "INNER JOIN CALENDRIER ON EMAIL_O.ID = CALENDRIER.IDOBJET " & _
             "INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
             "INNER JOIN SYGID_UNITEADMINISTRATIVE UNITEADM ON EMAIL_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_REPONDANT ON EMAIL_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND UPPER(META_REPONDANT.TITRE) = 'RÉPONDANT' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DATERECEPTION ON EMAIL_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND UPPER(META_DATERECEPTION.TITRE) = 'DATE_RÉCEPTION' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DOSSIERBSM ON EMAIL_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND UPPER(META_DOSSIERBSM.TITRE) = 'DOSSIER_BSM' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMAUTEURORG ON EMAIL_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMAUTEURORG.TITRE) = 'NOM_AUTEUR_ORGANISME' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_NOMCCORG ON EMAIL_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND UPPER(META_NOMCCORG.TITRE) = 'NOM_COPIE_CONFORME_ORGANISME' " & _
             "LEFT OUTER JOIN GED_INSTANCEMETADONNEE META_DESTINATAIRE ON EMAIL_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND UPPER(META_DESTINATAIRE.TITRE) = 'DESTINATAIRE' " & _
             "LEFT OUTER JOIN OBJET COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT " & _
             "LEFT OUTER JOIN WOFL_TASK COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK " & _
             "LEFT OUTER JOIN OBJET ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT " & _
             "LEFT OUTER JOIN WOFL_TASK ACTION ON ACTION_O.ID = ACTION.IDTASK " & _
             "WHERE EMAIL_O.IDCONVENTION = :IdConvention " & _
             "AND EMAIL_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <> 'O' AND COMMANDE_O.SUPPRIME <> 'O' " & _
             "AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') " & _
             "AND SUIVI_O.IDPARENT = 0 AND EMAIL_O.TYPE = 11 " & _
             "AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "
                ' The email branch mirrors the file branch but joins EMAIL and keeps objects whose
                ' TYPE is 11. After this append, the text holds all three branches for the same
                ' task ids.
                oCommand.CommandText &= " AND SUIVI_O.ID in (" & listeIDS.ToString() & ")"
            End If

        Else 'Fin TraitementParGestionTaches


            ' Local copies of the three resource queries. Appending filters to them builds new
            ' strings and leaves the resource values unchanged for later calls.
            Dim selectSQLFETCHFICHES_Documents As String = SQLFETCHFICHES_Documents
            Dim selectSQLFETCHFICHES_Fichiers As String = SQLFETCHFICHES_Fichiers
            Dim selectSQLFETCHFICHES_Emails As String = SQLFETCHFICHES_Emails

            ' Restricts every branch to the given sequence ids. For example, {"101", "abc", "205"}
            ' produces " AND (DOCUMENTPHYS_O.ID in (101,NULL,205)) ".
            If selectionNoSeq.Count > 0 Then
                Dim selection As New StringBuilder()
                selection.Append(" AND (DOCUMENTPHYS_O.ID in (")
                For Each noseq As String In selectionNoSeq
                    Dim idNoSeq As Long
                    If Long.TryParse(noseq, idNoSeq) Then
                        selection.Append(idNoSeq.ToString() & ",")
                    Else
                        ' A value that does not parse as Long becomes NULL. This keeps the IN list
                        ' well formed, and an equality test with NULL never matches.
                        selection.Append("NULL,")
                    End If
                Next
                ' Drops the trailing comma. The list cannot be empty here because Count > 0 was
                ' checked, so there is always a comma to remove.
                selection.Remove(selection.Length - 1, 1)
                selection.Append(")) ")
                selectSQLFETCHFICHES_Documents &= selection.ToString()
                ' The same clause is reused for the file and email branches by renaming the alias.
                ' For example, "DOCUMENTPHYS_O.ID in (101)" becomes "FICHIER_O.ID in (101)".
                selectSQLFETCHFICHES_Fichiers &= Replace(selection.ToString(), "DOCUMENTPHYS_O", "FICHIER_O")
                selectSQLFETCHFICHES_Emails &= Replace(selection.ToString(), "DOCUMENTPHYS_O", "EMAIL_O")
            End If

            Dim selectionIds As String = String.Empty

            ' The author filter applies only when neither bound is "TOUS". It keeps objects whose
            ' NOM_AUTEUR_ORGANISME value lies between the two bounds inclusive, compared as text.
            If intervDeAuteur <> "TOUS" And intervAAuteur <> "TOUS" Then
                selectionIds = " (SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " & _
                    "    FROM    GED_INSTANCEMETADONNEE " & _
                    "    WHERE   (UPPER(GED_INSTANCEMETADONNEE.TITRE) = 'NOM_AUTEUR_ORGANISME' AND GED_INSTANCEMETADONNEE.VALEURE >= :intervDeAuteur AND GED_INSTANCEMETADONNEE.VALEURE <= :intervAAuteur)) "
                selectSQLFETCHFICHES_Documents &= "AND DOCUMENTPHYS_O.ID IN " & selectionIds
                selectSQLFETCHFICHES_Fichiers &= "AND FICHIER_O.ID IN " & selectionIds
                selectSQLFETCHFICHES_Emails &= "AND EMAIL_O.ID IN " & selectionIds

                ' The bounds are bound as parameters rather than written into the SQL. The
                ' subquery with these placeholders appears in all three branches.
                OracleCommon.AddParamToCommand(oCommand, "intervDeAuteur", OracleDbType.Varchar2, intervDeAuteur)
                OracleCommon.AddParamToCommand(oCommand, "intervAAuteur", OracleDbType.Varchar2, intervAAuteur)
            End If

            ' The recipient range works like the author range but on DESTINATAIRE metadata. When
            ' both ranges are active, both IN conditions apply, so an object must fall inside
            ' both.
            If intervDeDestinataire <> "TOUS" And intervADestinataire <> "TOUS" Then
                selectionIds = "  (SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " & _
                    "   FROM    GED_INSTANCEMETADONNEE " & _
                    "   WHERE   (UPPER(GED_INSTANCEMETADONNEE.TITRE) = 'DESTINATAIRE' AND GED_INSTANCEMETADONNEE.VALEURE >= :intervDeDestinataire AND GED_INSTANCEMETADONNEE.VALEURE <= :intervADestinataire)) "
                selectSQLFETCHFICHES_Documents &= " AND DOCUMENTPHYS_O.ID IN " & selectionIds
                selectSQLFETCHFICHES_Fichiers &= " AND FICHIER_O.ID IN " & selectionIds
                selectSQLFETCHFICHES_Emails &= " AND EMAIL_O.ID IN " & selectionIds

                OracleCommon.AddParamToCommand(oCommand, "intervDeDestinataire", OracleDbType.Varchar2, intervDeDestinataire)
                OracleCommon.AddParamToCommand(oCommand, "intervADestinataire", OracleDbType.Varchar2, intervADestinataire)
            End If

            ' The branches are joined in the order documents, files, emails. The ORDER BY added
            ' later then reorders the combined rows.
            oCommand.CommandText &= selectSQLFETCHFICHES_Documents & _
                                      " UNION ALL " & _
                                      selectSQLFETCHFICHES_Fichiers & _
                                      " UNION ALL " & _
                                      selectSQLFETCHFICHES_Emails
            found = True

        End If

        ' IdConvention is added in both modes, after any range parameters. Its placeholder appears
        ' in every branch.
        OracleCommon.AddParamToCommand(oCommand, "IdConvention", OracleDbType.Int64, idConvention)

        ' The trailing ORDER BY applies to the whole UNION ALL result. It can use SUIVI_O_ID,
        ' COMMANDE_O_ID and ACTION_O_ID because every branch gives those columns the same aliases.
        ' The rows then come grouped by task, then command, then action.
        If found Then
            'pas forcement necessaire mais evite d exception si erreur
            oCommand.CommandText &= " ORDER BY SUIVI_O_ID, COMMANDE_O_ID, ACTION_O_ID "

            Try
                oReader = oCommand.ExecuteReader()

                While oReader.Read()
                    ' Each row is mapped directly; taskNumberActivate is passed through to the
                    ' mapper.
                    oListe.Add(CreateFichesTransmissionFromDataReaderParCommande(oReader, taskNumberActivate))
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetFicheTransmissionParCommande'", ex)
                ' The original exception is kept as the inner exception, and its message is
                ' appended to the formatted error text.
                Throw New DALException(String.Format(ERRORMESSAGE, "GetFicheTransmissionParCommande") & ex.Message, ex)
            Finally
                If (oCommand IsNot Nothing) Then oCommand.Dispose()
                ' The reader is closed only if it was opened and is still open. If ExecuteReader
                ' failed, it is still Nothing.
                If (oReader IsNot Nothing) AndAlso (Not oReader.IsClosed) Then oReader.Close()
            End Try
        Else
            ' No query was built, so the unused command is simply disposed.
            oCommand.Dispose()
        End If

        Return oListe
    End Function

#End Region

#Region "Rapport F - Sommaire des correspondances"

    ''' <summary>
    ''' Runs the SQLFETCSOMMCORR query for one convention, optionally narrowed to given task ids.
    ''' The mapper may return Nothing for a row, and such rows are left out of the list. IdsTaches
    ''' must not be Nothing; an empty list means no task filter.
    ''' </summary>
    Public Function GetSommaireCorrespondance(oSession As Commun.DAL.DALSession, idConvention As Long, TraitementParGestionTaches As Boolean, IdsTaches As List(Of Long), selectionNoSeq As List(Of String), taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetSommaireCorrespondance

        Dim oListe As New List(Of ObjetsReportEntity)()

        Dim oCommand As New OracleCommand()
        Dim oReader As OracleDataReader = Nothing

        Dim str As String = String.Empty

        oCommand.CommandType = CommandType.Text
        oCommand.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(oCommand)


        ' Assignment, not concatenation, so the command starts from the base query. Filters and
        ' ordering are appended after it.
        oCommand.CommandText = SQLFETCSOMMCORR

        OracleCommon.AddParamToCommand(oCommand, "IdConvention", OracleDbType.Int64, idConvention)

        ' Builds an OR chain of task ids. For example, {12, 45} gives " AND (OBJETTacheSuivi.ID=12
        ' OR OBJETTacheSuivi.ID=45)".
        If IdsTaches.Count > 0 Then
            Dim where As New StringBuilder()
            For Each idTache As Long In IdsTaches

                If where.Length > 0 Then
                    where.Append(" OR ")
                Else
                    ' Only the first id opens the parenthesis; each later id is preceded by " OR
                    ' ". The closing parenthesis added afterwards balances it.
                    where.Append(" AND (")
                End If
                where.Append("OBJETTacheSuivi.ID=" & idTache.ToString())
            Next
            where.Append(")")
            oCommand.CommandText &= where.ToString()
        End If


        'pour tout les appels
        oCommand.CommandText &= " ORDER BY WOFL_TASK.GROUPTASK, WOFL_TASKTYPE.LLEVEL, WOFL_TASK.RANK, GED_INSTANCEMETADONNEE.ID, PGDOC_USAGERFONCTIONS.ID "

        Try

            Dim reportRow As ObjetsReportEntity = Nothing

            oReader = oCommand.ExecuteReader()

            While oReader.Read()
                ' Rows for which the mapper returns Nothing are skipped, so the list can have
                ' fewer entries than the reader had rows.
                reportRow = CreateSommaireCorrespondanceFromDataReader(oSession, oReader, taskNumberActivate)
                If reportRow IsNot Nothing Then oListe.Add(reportRow)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetSommaireCorrespondance'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetSommaireCorrespondance") & ex.Message, ex)
        Finally
            ' Closes and disposes the reader only when it was opened and is still open, then
            ' disposes the command.
            If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If

            If (oCommand IsNot Nothing) Then oCommand.Dispose()

        End Try

        Return oListe
    End Function

#End Region

#Region "Rapport H - Bordereau de versement"

    ''' <summary>
    ''' Counts the objects of one convention that match a respondent value (MetaValeure), optionally
    ''' within a reception-date range. It returns 0 when the scalar result cannot be read as a
    ''' number.
    ''' </summary>
    Private Function GetNbrObjets(idConvention As Long, Repondant As String, ucDateReceptionDe As DateTime, ucDateReceptionA As DateTime) As Long

        Dim oCommand As New OracleCommand()
        Dim oTotal As Long = 0

        oCommand.CommandType = CommandType.Text
        oCommand.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(oCommand)

        oCommand.CommandText = SQLFETCHNBROBJETS

        OracleCommon.AddParamToCommand(oCommand, "IdConvention", OracleDbType.Int64, idConvention)
        OracleCommon.AddParamToCommand(oCommand, "MetaValeure", OracleDbType.Varchar2, Repondant)

        ' Nothing for a DateTime is DateTime.MinValue, so the date filter is added only when both
        ' bounds are set. If either bound is left at its default, no date filter applies.
        If ucDateReceptionDe <> Nothing And ucDateReceptionA <> Nothing Then
            oCommand.CommandText &= " and META2.VALEURE between :deDateReception and :aDateReception "

            ' Both bounds are sent as short-date text in the current culture, so the BETWEEN
            ' compares them as strings with the stored VALEURE text.
            OracleCommon.AddParamToCommand(oCommand, "deDateReception", OracleDbType.Varchar2, String.Format("{0:d}", ucDateReceptionDe))
            OracleCommon.AddParamToCommand(oCommand, "aDateReception", OracleDbType.Varchar2, String.Format("{0:d}", ucDateReceptionA))
        End If

        Try
            ' A DBNull result converts to an empty string and a non-numeric result fails to parse.
            ' Either one leaves the count at 0 instead of raising an error.
            If Not Long.TryParse(oCommand.ExecuteScalar().ToString(), oTotal) Then
                oTotal = 0
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrObjets'", ex)
            ' The thrown exception carries only a fixed message, so the original error is recorded
            ' in the log entry alone.
            Throw New Commun.DAL.DALException("An exception occured while trying to get Number of Objects into table GED_INSTANCEMETADONNEE in the MSSQL data source.")
        Finally
            If (oCommand IsNot Nothing) Then oCommand.Dispose()
        End Try

        Return oTotal
    End Function

#End Region

End Class
