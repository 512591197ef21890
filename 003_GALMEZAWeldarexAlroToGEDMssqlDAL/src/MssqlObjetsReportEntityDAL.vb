' Reads report data for one convention from SQL Server and turns each result row into an
' ObjetsReportEntity for the bordereau, résumé, object printout, statistics, fiche de transmission
' and sommaire de correspondance reports. Every public Get method follows the same path: it builds
' SQL from the constant fragments below, adds optional filters with bound parameters, attaches the
' command to Session.Connection and its transaction, reads the rows in ORDER BY order, and hands
' each row to a private Create…FromDataReader mapper that reads columns by position. Because the
' mappers read by index, a select list and its mapper must always change together. Several mappers
' run further lookups for each row (classification code, folder volume, task status, assignees,
' counts), and any failure is logged and rethrown as DALException.
Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Implements IObjetsReportEntityDAL. Every command here runs on Session.Connection after
''' Session.BindToTransaction. The oSession argument that each public method receives is never used
''' to run SQL; it is only stored on the entities and passed to the per-row DossierPhysique volume
''' lookups.
''' </summary>
Public Class MssqlObjetsReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IObjetsReportEntityDAL
    ''' <summary>
    ''' Shared by all instances. Each catch block logs the failing method's name together with the
    ''' exception before it rethrows.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    Private m_nbreEtiquette As Integer

#Region " Constants Declaration "
    ''' <summary>
    ''' Message template for DALException: {0} receives the public method name, and callers append
    ''' ex.Message after the trailing colon while keeping ex as the inner exception.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ' SQL Commands
    Private Const SQLFETCHOBJETS As String = " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
                                                "        CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE," & _
                                                "        CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                                                "        CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                                                "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                "        SYGID_LOCALISATIONDEBASE.DISPOSITION, SYGID_LOCALISATIONDEBASE.BOITE," & _
                                                "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, OBJET.IDPARENT," & _
                                                "        CONFIDENTIALITY.LLEVEL, CONFIDENTIALITY.DESCRIPTION" & _
                                                " FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
                                                "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                "        LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
                                                "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " & vbTab & vbTab & _
                                                "LEFT OUTER JOIN CALENDRIER AS CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & vbTab & vbTab & _
                                                "LEFT OUTER JOIN CODECLASSIFICATION AS CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
                                                "        LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.IDPARENT = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE" & _
                                                "        LEFT OUTER JOIN CONFIDENTIALITY On Objet.idconfidentiality = CONFIDENTIALITY.idconfidentiality" & _
                                                "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND" & _
                                                "       (GED_INSTANCEMETADONNEE.TITRE in ('Nom', 'Prénom', 'Titre_de_fonction', 'Organisme', 'Adresse', 'Ville', 'Province', 'Code_postal', 'Téléphone', 'Télécopieur', 'Courriel', 'Date_réception', 'Langue', 'Langue_de_correspondance', 'Date_du_Document', 'Document_joint', 'Pays', 'Poste') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Appellation%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Répondant%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Index_Spécialisé%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Code%_Suivi%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Provenance%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Localisation%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Code%_géographique%'))) "

    ''' <summary>
    ''' WHERE for the bordereau: objects of the convention with TYPE 2, 7 or 11 whose SUPPRIME is
    ''' not 'O'. A NULL SUPPRIME also fails the &lt;&gt; test and drops the row. The fragment ends
    ''' with a space so that the selection and range filters can be appended directly after it.
    ''' </summary>
    Private Const SQLFETCHOBJETS_Bordereau_Where As String = " WHERE  OBJET.IDCONVENTION = @IdConvention AND" & _
                                                             "        OBJET.TYPE IN (2, 7, 11) AND" & _
                                                             "        OBJET.SUPPRIME <> 'O' "
    ''' <summary>
    ''' The same filter as the bordereau WHERE, except that TYPE 8 is also admitted. This is the
    ''' only difference between the SQL of the two reports.
    ''' </summary>
    Private Const SQLFETCHOBJETS_Resume_Where As String = " WHERE  OBJET.IDCONVENTION = @IdConvention AND" & _
                                                          "        OBJET.TYPE IN (2, 7, 8, 11) AND" & _
                                                          "        OBJET.SUPPRIME <> 'O' "

    Private Const SQLFETCHNBROBJETS As String = " SELECT" & vbTab & "count(*)" & _
                                                " FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID," & _
                                                "        GED_INSTANCEMETADONNEE AS META1, GED_INSTANCEMETADONNEE AS META2" & _
                                                " WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND " & _
                                                "        OBJET.SUPPRIME <> 'O'  " & _
                                                " AND        OBJET.ID = META1.IDOBJETPROPRIETAIRE AND META1.TITRE LIKE ('Répondant%') AND" & _
                                                "        OBJET.ID = META2.IDOBJETPROPRIETAIRE AND META2.TITRE = ('Date_réception') AND" & _
                                                "        META1.VALEURE = @MetaValeure "

    ''' <summary>
    ''' Lists OBJET_REF and OBJET with no join condition between them. GetReferencesObjet always
    ''' appends one that ties OBJET to either ID_OBJET1 or ID_OBJET2, and it uses this text on both
    ''' sides of a UNION.
    ''' </summary>
    Private Const SQLFETCHREFERENCES As String = " SELECT" & vbTab & "OBJET_REF.ID_OBJET1, OBJET_REF.ID_OBJET2, OBJET.TYPE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.IDPARENT" & _
                                                  " FROM" & vbTab & "OBJET_REF, OBJET" & _
                                                  " WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND" & _
                                                  "        OBJET.SUPPRIME <> 'O' "

    ''' <summary>
    ''' Left open: the IN subquery has neither a WHERE nor a closing parenthesis. GetIds appends '
    ''' WHERE WOFL_TASK.IDTASK IN (…))', and the final parenthesis closes this subquery. The result
    ''' is the distinct ID_OBJET2 values of references whose ID_OBJET1 is the group of one of the
    ''' given tasks and whose ID_OBJET2 is some task's IDREFPRINCIPAL.
    ''' </summary>
    Private Const SQLFETCHIds As String = "SELECT DISTINCT OBJET_REF.ID_OBJET2" & _
                                                  " FROM   OBJET_REF, WOFL_TASK " & _
                                                  " WHERE  WOFL_TASK.IDREFPRINCIPAL = OBJET_REF.ID_OBJET2 AND" & _
                                                  "        OBJET_REF.ID_OBJET1 IN (SELECT DISTINCT WOFL_TASK.GROUPTASK " & _
                                                  vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "FROM   WOFL_TASK "

    ''' <summary>
    ''' Base columns 0 to 17 for GetImpObjet. The list ends without a comma, so each per-type extra
    ''' column list is inserted after it starting with ' ,'. CreateObjetFromDataReader then reads
    ''' those extras from index 18 on.
    ''' </summary>
    Private Const SQLFETCHOBJET_Select As String = " SELECT" & vbTab & "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
                                                   "        OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE," & _
                                                   "        CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                                                   "        CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                                                   "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                   "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE "

    ''' <summary>
    ''' Joins shared by every GetImpObjet variant. The per-type LEFT JOINs are placed after it,
    ''' followed by SQLFETCHOBJET_Where. Unlike SQLFETCHOBJETS, the metadata join takes every entry
    ''' of the object, not a chosen list of titles. OBJETPARENT supplies columns 5 to 8.
    ''' </summary>
    Private Const SQLFETCHOBJET_From As String = " FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                 "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                 "        LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                 "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " & vbTab & vbTab & _
                                                 "LEFT OUTER JOIN CALENDRIER AS CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & vbTab & vbTab & _
                                                 "LEFT OUTER JOIN CODECLASSIFICATION AS CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
                                                 "        LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID" & _
                                                 "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) "

    Private Const SQLFETCHOBJET_Where As String = " WHERE  OBJET.IDCONVENTION = @IdConvention AND" & _
                                                  "        OBJET.TYPE = @ObjetType AND" & _
                                                  "        OBJET.SUPPRIME <> 'O' "

    ''' <summary>
    ''' DISTINCT pairs of répondant value and convention code, taken from objects that have both a
    ''' 'Répondant%' entry and a 'Date_réception' entry. Each pair becomes one statistics line, and
    ''' GetNbrObjets fetches its count separately. GetStatsRepondant may add a range on
    ''' META2.VALEURE before its ORDER BY.
    ''' </summary>
    Private Const SQLFETCHSTATSREPONDANT As String = " SELECT" & vbTab & "DISTINCT META1.VALEURE AS REPONDANT, CONVENTION.CODE" & _
                                                     " FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID," & _
                                                     "        GED_INSTANCEMETADONNEE AS META1," & _
                                                     "        GED_INSTANCEMETADONNEE AS META2" & _
                                                     " WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND" & _
                                                     "        OBJET.SUPPRIME <> 'O' AND" & _
                                                     "        OBJET.ID = META1.IDOBJETPROPRIETAIRE AND META1.TITRE LIKE ('Répondant%') AND" & _
                                                     "        OBJET.ID = META2.IDOBJETPROPRIETAIRE AND META2.TITRE = ('Date_réception') "

    ''' <summary>
    ''' One DISTINCT row per convention code and unit. Five correlated subqueries count that unit's
    ''' objects of TYPE 2, 7, 8, 11 and 13 that have CALENDRIER.ETAT 0 or 1 and
    ''' DELAISCONSERVATION.CODE 'D', with rule and delay both in OBJ's convention. The TYPE 7 count
    ''' goes through the parent SYGID_DOSSIERPHYSIQUE: it uses the parent's CALENDRIER and the
    ''' parent object's (OBJ8) unit. Columns 3 to 7 are nObjType2 to nObjType13.
    ''' </summary>
    Private Const SQLFETCHSTATSELIMINATION As String = " SELECT" & vbTab & " DISTINCT CONVENTION.CODE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                       "        (SELECT COUNT(*)" & _
                                                       "         FROM" & vbTab & "OBJET INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                       "                LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & vbTab & _
                                                       "            LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & vbTab & vbTab & _
                                                       " WHERE" & vbTab & "OBJET.TYPE = 2 AND OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND CALENDRIER.ETAT in (0,1) AND" & _
                                                       "                DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType2," & _
                                                       "        (SELECT" & vbTab & "COUNT(*)" & _
                                                       "         FROM" & vbTab & "OBJET  " & vbTab & vbTab & _
                                                       "        INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & vbTab & vbTab & _
                                                       "        INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & vbTab & vbTab & _
                                                       "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & vbTab & vbTab & _
                                                       "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " & vbTab & vbTab & _
                                                       "        INNER JOIN OBJET AS OBJ8 ON OBJ8.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & vbTab & vbTab & _
                                                       "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJ8.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                       "                LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & vbTab & vbTab & vbTab & vbTab & _
                                                       "LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF" & _
                                                       "         WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND " & vbTab & vbTab & _
                                                       "        OBJET.TYPE = 7 AND " & vbTab & vbTab & _
                                                       "        OBJ8.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND " & vbTab & vbTab & _
                                                       "        CALENDRIER.ETAT in (0,1) AND " & vbTab & vbTab & vbTab & vbTab & _
                                                       "DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType7," & _
                                                       "        (SELECT count(*)" & _
                                                       "         FROM   OBJET" & _
                                                       "                INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                       "                LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & vbTab & vbTab & vbTab & vbTab & _
                                                       "LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF" & _
                                                       "         WHERE  OBJET.TYPE = 8 AND" & _
                                                       "                OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND" & _
                                                       "                CALENDRIER.ETAT in (0,1) AND " & vbTab & vbTab & vbTab & vbTab & _
                                                       "DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType8," & _
                                                       "        (SELECT count(*)" & _
                                                       "         FROM   OBJET" & _
                                                       "                INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                       "                LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & vbTab & vbTab & vbTab & vbTab & _
                                                       "LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF" & _
                                                       "         WHERE  OBJET.TYPE = 11 AND" & _
                                                       "                OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND" & _
                                                       "                CALENDRIER.ETAT in (0,1) AND " & vbTab & vbTab & vbTab & vbTab & _
                                                       "DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType11," & _
                                                       "        (SELECT count(*)" & _
                                                       "         FROM   OBJET" & _
                                                       "                INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                       "                LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & vbTab & vbTab & vbTab & vbTab & _
                                                       "LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF" & _
                                                       "         WHERE  OBJET.TYPE = 13 AND" & _
                                                       "                OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND" & _
                                                       "                CALENDRIER.ETAT in (0,1) AND " & vbTab & vbTab & vbTab & vbTab & _
                                                       "DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType13" & _
                                                       " FROM" & vbTab & "OBJET AS OBJ" & _
                                                       "        INNER JOIN CONVENTION ON OBJ.IDCONVENTION = CONVENTION.OBJETID" & _
                                                       "        INNER JOIN CALENDRIER ON OBJ.ID = CALENDRIER.IDOBJET" & _
                                                       "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJ.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                       "        LEFT OUTER JOIN REGLECONSERVATION AS R ON R.ID = CALENDRIER.IDREGLE" & _
                                                       "        LEFT OUTER JOIN DELAISCONSERVATION AS D ON D.ID = R.PRIMAIREDELAISINACTIF" & _
                                                       " WHERE" & vbTab & "OBJ.IDCONVENTION = @IdConvention AND R.IDCONVENTION = @IdConvention AND D.IDCONVENTION = @IdConvention AND" & _
                                                       "        OBJ.TYPE IN (2,7,8,11,13) AND" & _
                                                       "        CALENDRIER.ETAT in (0,1) AND" & _
                                                       "        D.CODE = 'D' "

    ''' <summary>
    ''' Source for GetFicheTransmission: objects of TYPE 2 or 7 that an OBJET_REF row with TYPEREF 3
    ''' links, as ID_OBJET2, to a follow-up object OBJETSuivi that has a WOFL_TASK row. These INNER
    ''' JOINs drop objects without such a link. SYGID_UNITEADMINISTRATIVE2 is the parent's unit.
    ''' Columns 21 to 24 carry the follow-up's ID, its IDParent, TASK_NUMBER and RANK. The metadata
    ''' join keeps one row per matching entry.
    ''' </summary>
    Private Const SQLFETCHFICHES As String = " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
                                                "        CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                                                "        CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                                                "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                "        SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION," & _
                                                "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, OBJET.IDPARENT," & _
                                                "        SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT, OBJETSuivi.ID, OBJETSuivi.IDParent, TaskSuivi.TASK_NUMBER, TaskSuivi.RANK" & _
                                                " FROM   OBJET " & vbTab & vbTab & _
                                                "INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                "        LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE" & _
                                                "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                "        LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                "        LEFT OUTER JOIN OBJET AS OBJET2 ON OBJET.IDPARENT = OBJET2.ID" & _
                                                "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE AS SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE" & _
                                                "        LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                                                "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
                                                "        LEFT OUTER JOIN CALENDRIER AS CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & vbTab & vbTab & _
                                                "LEFT OUTER JOIN CODECLASSIFICATION AS CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
                                                "        INNER JOIN OBJET_REF ON OBJET.ID = OBJET_REF.ID_OBJET2" & _
                                                "        INNER JOIN OBJET AS OBJETSuivi ON OBJET_REF.ID_OBJET1 = OBJETSuivi.ID" & _
                                                "        INNER JOIN WOFL_TASK AS TaskSuivi ON OBJETSuivi.ID = TaskSuivi.IDTASK" & _
                                                "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND" & _
                                                "        (GED_INSTANCEMETADONNEE.TITRE in ('Date_réception', 'Dossier_BSM', 'SyGID_SC', 'Nom_auteur_organisme', 'Nom_auteur_Organisme', 'Nom_copie_conforme_organisme', 'Nom_copie_conforme_Organisme') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Destinataire%') OR" & _
                                                "        GED_INSTANCEMETADONNEE.TITRE like ('Répondant%')))" & _
                                                " WHERE  OBJET.IDCONVENTION = @IdConvention AND" & _
                                                "        OBJET.TYPE IN (2, 7) AND" & _
                                                "        OBJET.SUPPRIME <> 'O' AND OBJETSuivi.SUPPRIME <> 'O' AND" & _
                                                "        OBJET_REF.TYPEREF = 3 "


    ''' <summary>
    ''' Document branch (TYPE 7) of the UNION ALL built by GetFicheTransmissionParCommande. It keeps
    ''' objects that are the IDREFPRINCIPAL of a top-level follow-up (SUIVI_O.IDPARENT = 0), and
    ''' takes classification and unit from the parent folder DOSSIERPHYS_O. Each metadata value has
    ''' its own alias matched on TITREUPPER, so rows multiply by commands and actions, not by
    ''' metadata entries. COMMANDE_O.SUPPRIME and COMMANDE.STATUS are tested in WHERE without an IS
    ''' NULL branch, so a follow-up without a command gives no row, while actions remain optional.
    ''' </summary>
    Private Const SQLFETCHFICHES_Documents As String = "SELECT CONVENTION.CODE, DOCUMENTPHYS_O.ID, DOCUMENTPHYS_O.CREELE, DOCUMENTPHYS_O.TITRE, DOCUMENTPHYS_O.DESCRIPTION, DOCUMENTPHYS_O.TYPE, CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, UNITEADM.CODE, UNITEADM.DESCRIPTION, META_REPONDANT.VALEURE, META_DATERECEPTION.VALEURE, META_DOSSIERBSM.VALEURE, META_NOMAUTEURORG.VALEURE, META_NOMCCORG.VALEURE, META_DESTINATAIRE.VALEURE, DOCUMENTPHYS_O.IDPARENT, COMMANDE_O.ID AS COMMANDE_O_ID, ACTION_O.ID AS ACTION_O_ID, SUIVI.TASK_NUMBER AS SUIVI_TASKNUMBER, SUIVI_O.ID AS SUIVI_O_ID, COMMANDE.RANK AS COMMANDE_RANK, ACTION.RANK AS ACTION_RANK, COMMANDE.DUEDATE, COMMANDE.POSTPONEMENTDATE, DOCUMENTPHYS.DATEDUDOCUMENT, COMMANDE_O.TITRE, COMMANDE.REMARK, ACTION_O.TITRE FROM Convention INNER JOIN OBJET AS SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID INNER JOIN WOFL_TASK AS SUIVI ON SUIVI_O.ID = SUIVI.IDTASK INNER JOIN OBJET AS DOCUMENTPHYS_O ON SUIVI.IDREFPRINCIPAL = DOCUMENTPHYS_O.ID INNER JOIN OBJET AS DOSSIERPHYS_O ON DOCUMENTPHYS_O.IDPARENT = DOSSIERPHYS_O.ID INNER JOIN SYGID_DOCUMENTPHYSIQUE AS DOCUMENTPHYS ON DOCUMENTPHYS_O.ID = DOCUMENTPHYS.IDDOCUMENTPHYSIQUE INNER JOIN CALENDRIER ON DOSSIERPHYS_O.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID INNER JOIN SYGID_UNITEADMINISTRATIVE AS UNITEADM ON DOSSIERPHYS_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_REPONDANT ON DOCUMENTPHYS_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND META_REPONDANT.TITREUPPER = 'RÉPONDANT' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DATERECEPTION ON DOCUMENTPHYS_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND META_DATERECEPTION.TITREUPPER = 'DATE_RÉCEPTION' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DOSSIERBSM ON DOCUMENTPHYS_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND META_DOSSIERBSM.TITREUPPER = 'DOSSIER_BSM' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMAUTEURORG ON DOCUMENTPHYS_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND META_NOMAUTEURORG.TITREUPPER = 'NOM_AUTEUR_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMCCORG ON DOCUMENTPHYS_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND META_NOMCCORG.TITREUPPER = 'NOM_COPIE_CONFORME_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DESTINATAIRE ON DOCUMENTPHYS_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND META_DESTINATAIRE.TITREUPPER = 'DESTINATAIRE' LEFT OUTER JOIN OBJET AS COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK LEFT OUTER JOIN OBJET AS ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS ACTION ON ACTION_O.ID = ACTION.IDTASK WHERE DOCUMENTPHYS_O.IDCONVENTION = @IdConvention AND DOCUMENTPHYS_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <> 'O' AND COMMANDE_O.SUPPRIME <> 'O' AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND SUIVI_O.IDPARENT = 0 AND DOCUMENTPHYS_O.TYPE = 7 AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

    ''' <summary>
    ''' File branch (TYPE 2, joined to FICHIER). It has the same 31 columns in the same order as the
    ''' document branch, which UNION ALL requires. Classification and unit come from the object
    ''' itself rather than from a parent. The final ORDER BY of the union refers to the aliases
    ''' SUIVI_O_ID, COMMANDE_O_ID and ACTION_O_ID.
    ''' </summary>
    Private Const SQLFETCHFICHES_Fichiers As String = "SELECT CONVENTION.CODE, FICHIER_O.ID, FICHIER_O.CREELE, FICHIER_O.TITRE, FICHIER_O.DESCRIPTION, FICHIER_O.TYPE, CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, UNITEADM.CODE, UNITEADM.DESCRIPTION, META_REPONDANT.VALEURE, META_DATERECEPTION.VALEURE, META_DOSSIERBSM.VALEURE, META_NOMAUTEURORG.VALEURE, META_NOMCCORG.VALEURE, META_DESTINATAIRE.VALEURE, FICHIER_O.IDPARENT, COMMANDE_O.ID AS COMMANDE_O_ID, ACTION_O.ID AS ACTION_O_ID, SUIVI.TASK_NUMBER AS SUIVI_TASKNUMBER, SUIVI_O.ID AS SUIVI_O_ID, COMMANDE.RANK AS COMMANDE_RANK, ACTION.RANK AS ACTION_RANK, COMMANDE.DUEDATE, COMMANDE.POSTPONEMENTDATE, FICHIER.DATEDUDOCUMENT, COMMANDE_O.TITRE, COMMANDE.REMARK, ACTION_O.TITRE FROM Convention INNER JOIN OBJET AS SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID INNER JOIN WOFL_TASK AS SUIVI ON SUIVI_O.ID = SUIVI.IDTASK INNER JOIN OBJET AS FICHIER_O ON SUIVI.IDREFPRINCIPAL = FICHIER_O.ID INNER JOIN FICHIER ON FICHIER_O.ID = FICHIER.OBJETID INNER JOIN CALENDRIER ON FICHIER_O.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID INNER JOIN SYGID_UNITEADMINISTRATIVE AS UNITEADM ON FICHIER_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_REPONDANT ON FICHIER_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND META_REPONDANT.TITREUPPER = 'RÉPONDANT' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DATERECEPTION ON FICHIER_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND META_DATERECEPTION.TITREUPPER = 'DATE_RÉCEPTION' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DOSSIERBSM ON FICHIER_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND META_DOSSIERBSM.TITREUPPER = 'DOSSIER_BSM' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMAUTEURORG ON FICHIER_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND META_NOMAUTEURORG.TITREUPPER = 'NOM_AUTEUR_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMCCORG ON FICHIER_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND META_NOMCCORG.TITREUPPER = 'NOM_COPIE_CONFORME_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DESTINATAIRE ON FICHIER_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND META_DESTINATAIRE.TITREUPPER = 'DESTINATAIRE' LEFT OUTER JOIN OBJET AS COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK LEFT OUTER JOIN OBJET AS ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS ACTION ON ACTION_O.ID = ACTION.IDTASK WHERE FICHIER_O.IDCONVENTION = @IdConvention AND FICHIER_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <>  'O' AND COMMANDE_O.SUPPRIME <> 'O' AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND SUIVI_O.IDPARENT = 0 AND FICHIER_O.TYPE = 2 AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

    ''' <summary>
    ''' Email branch (TYPE 11, joined to EMAIL), classified and placed in a unit by its own
    ''' CALENDRIER and IDUNITEADMINISTRATIVE. Any column change here must be repeated in both
    ''' sibling branches and in CreateFichesTransmissionFromDataReaderParCommande, which reads by
    ''' position.
    ''' </summary>
    Private Const SQLFETCHFICHES_Emails As String = "SELECT CONVENTION.CODE, EMAIL_O.ID, EMAIL_O.CREELE, EMAIL_O.TITRE, EMAIL_O.DESCRIPTION, EMAIL_O.TYPE, CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, UNITEADM.CODE, UNITEADM.DESCRIPTION, META_REPONDANT.VALEURE, META_DATERECEPTION.VALEURE, META_DOSSIERBSM.VALEURE, META_NOMAUTEURORG.VALEURE, META_NOMCCORG.VALEURE, META_DESTINATAIRE.VALEURE, EMAIL_O.IDPARENT, COMMANDE_O.ID AS COMMANDE_O_ID, ACTION_O.ID AS ACTION_O_ID, SUIVI.TASK_NUMBER AS SUIVI_TASKNUMBER, SUIVI_O.ID AS SUIVI_O_ID, COMMANDE.RANK AS COMMANDE_RANK, ACTION.RANK AS ACTION_RANK, COMMANDE.DUEDATE, COMMANDE.POSTPONEMENTDATE, EMAIL.DATEDUDOCUMENT, COMMANDE_O.TITRE, COMMANDE.REMARK, ACTION_O.TITRE FROM Convention INNER JOIN OBJET AS SUIVI_O ON SUIVI_O.IDCONVENTION = CONVENTION.OBJETID INNER JOIN WOFL_TASK AS SUIVI ON SUIVI_O.ID = SUIVI.IDTASK INNER JOIN OBJET AS EMAIL_O ON SUIVI.IDREFPRINCIPAL = EMAIL_O.ID INNER JOIN EMAIL ON EMAIL_O.ID = EMAIL.OBJETID INNER JOIN CALENDRIER ON EMAIL_O.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID INNER JOIN SYGID_UNITEADMINISTRATIVE AS UNITEADM ON EMAIL_O.IDUNITEADMINISTRATIVE = UNITEADM.IDUNITEADMINISTRATIVE LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_REPONDANT ON EMAIL_O.ID = META_REPONDANT.IDOBJETPROPRIETAIRE AND META_REPONDANT.TITREUPPER = 'RÉPONDANT' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DATERECEPTION ON EMAIL_O.ID = META_DATERECEPTION.IDOBJETPROPRIETAIRE AND META_DATERECEPTION.TITREUPPER = 'DATE_RÉCEPTION' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DOSSIERBSM ON EMAIL_O.ID = META_DOSSIERBSM.IDOBJETPROPRIETAIRE AND META_DOSSIERBSM.TITREUPPER = 'DOSSIER_BSM' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMAUTEURORG ON EMAIL_O.ID = META_NOMAUTEURORG.IDOBJETPROPRIETAIRE AND META_NOMAUTEURORG.TITREUPPER = 'NOM_AUTEUR_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_NOMCCORG ON EMAIL_O.ID = META_NOMCCORG.IDOBJETPROPRIETAIRE AND META_NOMCCORG.TITREUPPER = 'NOM_COPIE_CONFORME_ORGANISME' LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DESTINATAIRE ON EMAIL_O.ID = META_DESTINATAIRE.IDOBJETPROPRIETAIRE AND META_DESTINATAIRE.TITREUPPER = 'DESTINATAIRE' LEFT OUTER JOIN OBJET AS COMMANDE_O ON SUIVI_O.ID = COMMANDE_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS COMMANDE ON COMMANDE_O.ID = COMMANDE.IDTASK LEFT OUTER JOIN OBJET AS ACTION_O ON COMMANDE_O.ID = ACTION_O.IDPARENT LEFT OUTER JOIN WOFL_TASK AS ACTION ON ACTION_O.ID = ACTION.IDTASK WHERE EMAIL_O.IDCONVENTION = @IdConvention AND EMAIL_O.SUPPRIME <> 'O' AND SUIVI_O.SUPPRIME <> 'O' AND COMMANDE_O.SUPPRIME <> 'O' AND (ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND SUIVI_O.IDPARENT = 0 AND EMAIL_O.TYPE = 11 AND SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND (ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

    ''' <summary>
    ''' Source for GetSommaireCorrespondance. Starting from the follow-up object OBJETTacheSuivi, it
    ''' takes each WOFL_TASK of its group whose STATUS is neither 3 nor 4, along with that task's
    ''' OBJET, its type, its assignees with profile and function, and its main reference object with
    ''' unit, classification and parent. The assignee and metadata LEFT JOINs each multiply rows.
    ''' Columns 42 to 44 (POSTPONEMENTDATE, TASK_NUMBER, CCC) sit at the end and are read at those
    ''' indexes.
    ''' </summary>
    Private Const SQLFETCSOMMCORR As String = " SELECT CONVENTION.CODE, OBJETTacheSuivi.ID, OBJETTacheSuivi.TITRE, OBJETTacheSuivi.DESCRIPTION," & _
                                                   "        OBJETTacheDtl.IDPARENT, OBJETTacheDtl.TITRE, OBJETTacheDtl.DESCRIPTION," & _
                                                   "        WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK," & _
                                                   "        WOFL_TASKTYPE.TITLE, WOFL_TASKTYPE.LLEVEL," & _
                                                   "        WOFL_TASKASSIGNEDTO.CC, PGDOC_PROFILE.ID, PGDOC_PROFILE.NOM, PGDOC_PROFILE.PRENOM, PGDOC_USAGERFONCTIONS.TITREFONCTION," & _
                                                   "        OBJETRefPrinc.ID, OBJETRefPrinc.IDPARENT, FICHIER.DATEDUDOCUMENT, OBJETRefPrinc.TITRE, OBJETRefPrinc.DESCRIPTION, OBJETRefPrinc.TYPE," & _
                                                   "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                                                   "        SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT," & _
                                                   "        SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION,  CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                                                   "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, WOFL_TASK.POSTPONEMENTDATE, WOFL_TASK.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CCC" & _
                                                   " FROM" & vbTab & "OBJET AS OBJETTacheSuivi" & _
                                                   "        INNER JOIN CONVENTION ON CONVENTION.OBJETID = OBJETTacheSuivi.IDCONVENTION" & _
                                                   "        INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = OBJETTacheSuivi.ID AND WOFL_TASK.STATUS <> 3 AND WOFL_TASK.STATUS <> 4" & _
                                                   "        INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE" & _
                                                   "        INNER JOIN OBJET AS OBJETTacheDtl ON OBJETTacheDtl.ID =  WOFL_TASK.IDTASK" & _
                                                   "        LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK" & _
                                                   "        LEFT OUTER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = WOFL_TASKASSIGNEDTO.IDUSER" & _
                                                   "        LEFT OUTER JOIN PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME" & _
                                                   "        LEFT OUTER JOIN PGDOC_USAGERFONCTIONS ON PGDOC_USAGERFONCTIONS.USERNAME = PGDOC_USAGER.USERNAME AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION =  PGDOC_USAGERFONCTIONS.ID" & _
                                                   "        LEFT OUTER JOIN OBJET AS OBJETRefPrinc ON OBJETRefPrinc.ID = WOFL_TASK.IDREFPRINCIPAL" & _
                                                   "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = OBJETRefPrinc.IDUNITEADMINISTRATIVE" & _
                                                   "        LEFT OUTER JOIN CALENDRIER ON CALENDRIER.IDOBJET = OBJETRefPrinc.ID" & _
                                                   "        LEFT OUTER JOIN CODECLASSIFICATION ON CODECLASSIFICATION.ID = CALENDRIER.IDCODE" & _
                                                   "        LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = OBJETRefPrinc.ID" & _
                                                   "        LEFT OUTER JOIN FICHIER ON FICHIER.OBJETID = OBJETRefPrinc.ID" & _
                                                   "        LEFT OUTER JOIN OBJET AS OBJETParentRefPrinc ON OBJETParentRefPrinc.ID = OBJETRefPrinc.IDPARENT" & _
                                                   "        LEFT OUTER JOIN CALENDRIER AS CALENDRIER2 ON CALENDRIER2.IDOBJET = OBJETRefPrinc.IDPARENT" & _
                                                   "        LEFT OUTER JOIN CODECLASSIFICATION AS CODECLASSIFICATION2 ON CODECLASSIFICATION2.ID = CALENDRIER2.IDCODE" & _
                                                   "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE AS SYGID_UNITEADMINISTRATIVE2 ON OBJETParentRefPrinc.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE" & _
                                                   "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJETRefPrinc.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND" & _
                                                   "        (GED_INSTANCEMETADONNEE.TITRE in ('Date_réception', 'Dossier_BSM', 'Index_Spécialisé', 'SyGID_SC', 'Nom_auteur_organisme', 'Nom_auteur_Organisme') OR" & _
                                                   "        GED_INSTANCEMETADONNEE.TITRE like ('Destinataire%') OR GED_INSTANCEMETADONNEE.TITRE like ('Répondant%')))" & _
                                                   " WHERE" & vbTab & "OBJETTacheSuivi.IDCONVENTION = @IdConvention AND OBJETTacheSuivi.SUPPRIME <> 'O' AND OBJETTacheDtl.SUPPRIME <> 'O' "

#End Region

#Region " Methods Declaration "

    ''' <summary>
    ''' Returns the GetBordereauTransmission rows for idConvention. It uses SQLFETCHOBJETS with its
    ''' own WHERE, an optional list of object ids, and optional Nom/Prénom and Répondant ranges;
    ''' "TOUS" on either bound switches a range off. Rows are ordered by object and then by metadata
    ''' id, and each row becomes one entity with typeRapport "Bordereau". No match gives an empty
    ''' list.
    ''' </summary>
    Public Function GetBordereauTransmission(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetBordereauTransmission
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        ' SqlClient refuses to run a command on a connection that has a pending local transaction
        ' unless the command is attached to it, so the command is bound before it executes.
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHOBJETS & SQLFETCHOBJETS_Bordereau_Where

        ' @IdConvention is used by every variant of the text. The other parameters are added only
        ' together with the fragment that references them, so each placeholder has exactly one
        ' matching parameter.
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)

        ' An empty selection means no id filter. Three ids give ' AND (OBJET.ID in
        ' (@SelId0,@SelId1,@SelId2)) ', with each id bound as VarChar and converted by SQL Server
        ' when compared with OBJET.ID.
        If selectionNoSeq.Count > 0 Then
            Dim sqlCondition2 As New StringBuilder
            Dim paramIndex As Integer = 0

            sqlCondition2.Append(" AND (OBJET.ID in (")
            For Each objId As String In selectionNoSeq
                sqlCondition2.Append("@SelId" & paramIndex.ToString() & ",")
                MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                paramIndex += 1
            Next objId
            ' Removes the comma after the last placeholder. The Count > 0 test ensures at least
            ' one was written, so Length - 1 points at that comma.
            sqlCondition2.Remove(sqlCondition2.Length - 1, 1)
            sqlCondition2.Append(")) ")

            objCommand.CommandText += sqlCondition2.ToString()
        End If


        ' The name filter applies only when all four Nom and Prénom bounds differ from "TOUS"; a
        ' single "TOUS" turns the whole name filter off. Bounds compare as text, so De "B" and A
        ' "D" keep "B…" and "C…" names and exactly "D", but not "Dubois", which sorts after "D".
        If intervDeNom <> "TOUS" And intervANom <> "TOUS" And intervDePrenom <> "TOUS" And intervAPrenom <> "TOUS" Then

            ' Opens 'Objet.ID IN (' with a subquery: the owner needs a 'Nom' entry in range and
            ' must also appear among the owners of a 'Prénom' entry in range. The outer
            ' parenthesis stays open and is closed by whichever branch of the Répondant test runs
            ' next.
            objCommand.CommandText += "And Objet.ID IN (" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE  from GED_INSTANCEMETADONNEE  " + _
                                                "where (GED_INSTANCEMETADONNEE.titre = 'Nom' " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeNom " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervANom)" + vbTab + "AND " + _
                                                " GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN(" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where GED_INSTANCEMETADONNEE.titre = 'Prénom' and GED_INSTANCEMETADONNEE.VALEURE >= @intervDePrenom and GED_INSTANCEMETADONNEE.VALEURE <= @intervAPrenom) "
            MssqlCommun.AddParamToCommand(objCommand, "intervDeNom", SqlDbType.VarChar, intervDeNom)
            MssqlCommun.AddParamToCommand(objCommand, "intervANom", SqlDbType.VarChar, intervANom)
            MssqlCommun.AddParamToCommand(objCommand, "intervDePrenom", SqlDbType.VarChar, intervDePrenom)
            MssqlCommun.AddParamToCommand(objCommand, "intervAPrenom", SqlDbType.VarChar, intervAPrenom)
            ' With a Répondant range as well, a third owner condition is chained inside the same
            ' subquery. Its trailing '))' closes both that condition and the outer IN.
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                objCommand.CommandText += " AND GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where GED_INSTANCEMETADONNEE.titre like ('Répondant%') " + _
                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeRepondant " + _
                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervARepondant)) "
                MssqlCommun.AddParamToCommand(objCommand, "intervDeRepondant", SqlDbType.VarChar, intervDeRepondant)
                MssqlCommun.AddParamToCommand(objCommand, "intervARepondant", SqlDbType.VarChar, intervARepondant)
            Else
                ' No Répondant range, so only the outer IN parenthesis is left to close.
                objCommand.CommandText += ") "
            End If
        ElseIf intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
            ' Used when the name filter is off: objects that own a 'Répondant%' entry whose value
            ' lies between the two bounds.
            objCommand.CommandText += " And Objet.ID IN (" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE  from GED_INSTANCEMETADONNEE " + _
                                                "where (GED_INSTANCEMETADONNEE.titre like ('Répondant%') " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeRepondant " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervARepondant)) "
            MssqlCommun.AddParamToCommand(objCommand, "intervDeRepondant", SqlDbType.VarChar, intervDeRepondant)
            MssqlCommun.AddParamToCommand(objCommand, "intervARepondant", SqlDbType.VarChar, intervARepondant)
        End If
        ' Sorting by object and then by metadata id keeps all rows of one object adjacent and in a
        ' fixed order.
        objCommand.CommandText += " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' One entity per row, not per object. An object with five matching metadata
                ' entries gives five entities that differ only in MetaId, MetaTitre and
                ' MetaValeure.
                objCollection.Add(Me.CreateObjetsFromDataReader(oSession, objReader, "Bordereau"))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransmission'", ex)
            ' Any failure, including exceptions raised by the mapper while reading, is rethrown
            ' with the method name and the original message, keeping ex as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransmission") + ex.Message, ex)
        Finally
            ' Runs on success and on failure. The reader is closed only when ExecuteReader got far
            ' enough to assign it and it is still open.
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' Same pipeline as GetBordereauTransmission. The résumé WHERE also admits TYPE 8, and
    ''' typeRapport "Résumé" changes only the exemplaire labels written by
    ''' CreateObjetsFromDataReader.
    ''' </summary>
    Public Function GetResumeDocument(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal intervDeRepondant As String, ByVal intervARepondant As String, ByVal intervDeNom As String, ByVal intervANom As String, ByVal intervDePrenom As String, ByVal intervAPrenom As String) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetResumeDocument
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHOBJETS & SQLFETCHOBJETS_Resume_Where

        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)

        ' Same @SelId0…N placeholders and VarChar binding as in GetBordereauTransmission; an empty
        ' list leaves the objects unrestricted.
        If selectionNoSeq.Count > 0 Then
            Dim sqlCondition2 As New StringBuilder
            Dim paramIndex As Integer = 0

            sqlCondition2.Append(" AND (OBJET.ID in (")
            For Each objId As String In selectionNoSeq
                sqlCondition2.Append("@SelId" & paramIndex.ToString() & ",")
                MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                paramIndex += 1
            Next objId
            sqlCondition2.Remove(sqlCondition2.Length - 1, 1)
            sqlCondition2.Append(")) ")
            objCommand.CommandText += sqlCondition2.ToString()
        End If

        ' Same rules as in the bordereau: all four name bounds must differ from "TOUS", and the
        ' Répondant branch that follows closes the outer IN parenthesis.
        If intervDeNom <> "TOUS" And intervANom <> "TOUS" And intervDePrenom <> "TOUS" And intervAPrenom <> "TOUS" Then

            objCommand.CommandText += "And Objet.ID IN (" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE  from GED_INSTANCEMETADONNEE  " + _
                                                "where (GED_INSTANCEMETADONNEE.titre = 'Nom' " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeNom " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervANom)" + vbTab + "AND " + _
                                                " GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN(" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where GED_INSTANCEMETADONNEE.titre = 'Prénom' and GED_INSTANCEMETADONNEE.VALEURE >= @intervDePrenom and GED_INSTANCEMETADONNEE.VALEURE <= @intervAPrenom) "
            MssqlCommun.AddParamToCommand(objCommand, "intervDeNom", SqlDbType.VarChar, intervDeNom)
            MssqlCommun.AddParamToCommand(objCommand, "intervANom", SqlDbType.VarChar, intervANom)
            MssqlCommun.AddParamToCommand(objCommand, "intervDePrenom", SqlDbType.VarChar, intervDePrenom)
            MssqlCommun.AddParamToCommand(objCommand, "intervAPrenom", SqlDbType.VarChar, intervAPrenom)
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                objCommand.CommandText += " AND GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where GED_INSTANCEMETADONNEE.titre like ('Répondant%') " + _
                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeRepondant " + _
                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervARepondant)) "
                MssqlCommun.AddParamToCommand(objCommand, "intervDeRepondant", SqlDbType.VarChar, intervDeRepondant)
                MssqlCommun.AddParamToCommand(objCommand, "intervARepondant", SqlDbType.VarChar, intervARepondant)
            Else
                objCommand.CommandText += ") "
            End If
        ElseIf intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
            ' Fallback when the name filter is off: the Répondant range then applies alone.
            objCommand.CommandText += " And Objet.ID IN (" + _
                                                "select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE  from GED_INSTANCEMETADONNEE " + _
                                                "where (GED_INSTANCEMETADONNEE.titre like ('Répondant%') " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE >= @intervDeRepondant " + _
                                                "and GED_INSTANCEMETADONNEE.VALEURE <= @intervARepondant)) "
            MssqlCommun.AddParamToCommand(objCommand, "intervDeRepondant", SqlDbType.VarChar, intervDeRepondant)
            MssqlCommun.AddParamToCommand(objCommand, "intervARepondant", SqlDbType.VarChar, intervARepondant)
        End If
        objCommand.CommandText += " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "

        Try
            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                ' "Résumé" makes the mapper write 'S - Secondaire' or 'P - Principal' instead of a
                ' single letter.
                objCollection.Add(Me.CreateObjetsFromDataReader(oSession, objReader, "Résumé"))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetResumeDocument'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetResumeDocument") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    Public Function GetImpObjet(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String), ByVal objectType As String) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetImpObjet
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        'Dans le cas où on veut imprimer des dossiers physiques, on fait appel également à la vue SygID_DossierPhysique pour 
        'récupérer les informations spécifiques au dossier physique.
        Select Case objectType
            Case Constantes.Ged.TypeObjet.FICHIER.ToString
                ' FICHIER adds CALENDRIER.ETAT and DATEDUDOCUMENT as columns 18 and 19.
                objCommand.CommandText += SQLFETCHOBJET_Select & _
                                          " , CALENDRIER.ETAT, FICHIER.DATEDUDOCUMENT " & _
                                          SQLFETCHOBJET_From & _
                                          " LEFT OUTER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID " & _
                                          SQLFETCHOBJET_Where

            Case Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE.ToString
                ' DOSSIER_PHYSIQUE adds 18 columns, 18 to 35: state, exemplaire, opening and
                ' closing dates, eleven location fields, depot code, container number and
                ' container description. Each SYGID_CONTENUDETAILLE row matched for the folder
                ' adds a further row.
                objCommand.CommandText += SQLFETCHOBJET_Select & _
                                          " , CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, SYGID_DOSSIERPHYSIQUE.DATEFERMETURE, " & _
                                          " SYGID_LOCALISATIONDEBASE.DESCRIPTION, SYGID_LOCALISATIONDEBASE.LOCAL, SYGID_LOCALISATIONDEBASE.RANGEE, " & _
                                          " SYGID_LOCALISATIONDEBASE.ETAGERE, SYGID_LOCALISATIONDEBASE.TABLETTE, SYGID_LOCALISATIONDEBASE.CLASSEUR, " & _
                                          " SYGID_LOCALISATIONDEBASE.TIROIR, SYGID_LOCALISATIONDEBASE.BOITE, SYGID_LOCALISATIONDEBASE.MICROFILM, " & _
                                          " SYGID_LOCALISATIONDEBASE.DISPOSITION, SYGID_LOCALISATIONDEBASE.REFERENCE, " & _
                                          " SYGID_DEPOT.CODE, SYGID_CONTENANT.NOCONTENANT, OBJETCONTENANT.DESCRIPTION " & _
                                          SQLFETCHOBJET_From & _
                                          " LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & _
                                          " LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " & _
                                          " LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " & _
                                          " LEFT OUTER JOIN SYGID_CONTENUDETAILLE ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CONTENUDETAILLE.IDDOSSIERPHYSIQUE " & _
                                          " LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENUDETAILLE.IDCONTENANT = SYGID_CONTENANT.IDCONTENANT " & _
                                          " LEFT OUTER JOIN OBJET AS OBJETCONTENANT ON SYGID_CONTENANT.IDCONTENANT = OBJETCONTENANT.ID " & _
                                          SQLFETCHOBJET_Where

            Case Constantes.Ged.TypeObjet.EMAIL.ToString
                ' EMAIL adds the sender, the message body, and the delivered and posted dates as
                ' columns 18 to 21.
                objCommand.CommandText += SQLFETCHOBJET_Select & _
                                         " , EMAIL.FROM_, EMAIL.MESSAGE, EMAIL.DELIVEREDDATE, EMAIL.POSTEDDATE " & _
                                         SQLFETCHOBJET_From & _
                                         " LEFT OUTER JOIN EMAIL ON (OBJET.ID = EMAIL.OBJETID) " & _
                                         SQLFETCHOBJET_Where

            Case Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE.ToString
                ' DOCUMENT_PHYSIQUE adds the parent object's unit as columns 18 and 19. The mapper
                ' shows these instead of the object's own unit from columns 13 and 14.
                objCommand.CommandText += SQLFETCHOBJET_Select & _
                                         " , SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION " & _
                                         SQLFETCHOBJET_From & _
                                         " LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE AS SYGID_UNITEADMINISTRATIVE2 ON OBJETPARENT.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE  " & _
                                         SQLFETCHOBJET_Where

            Case Else
                ' Any other type gets only the shared columns, and the mapper reads nothing past
                ' index 17 for it.
                objCommand.CommandText += SQLFETCHOBJET_Select & _
                                         SQLFETCHOBJET_From & _
                                         SQLFETCHOBJET_Where


        End Select

        ' Both parameters are added after the CASE because every branch ends with
        ' SQLFETCHOBJET_Where, which references both of them.
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)
        MssqlCommun.AddParamToCommand(objCommand, "ObjetType", SqlDbType.VarChar, objectType)
        ' Optional id selection, built as in the other reports and appended after the WHERE, so it
        ' further narrows the chosen type.
        If selectionNoSeq.Count > 0 Then
            Dim sqlCondition2 As New StringBuilder
            Dim paramIndex As Integer = 0

            sqlCondition2.Append(" AND (OBJET.ID in (")
            For Each objId As String In selectionNoSeq
                sqlCondition2.Append("@SelId" & paramIndex.ToString() & ",")
                MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                paramIndex += 1
            Next objId
            sqlCondition2.Remove(sqlCondition2.Length - 1, 1)
            sqlCondition2.Append(")) ")

            objCommand.CommandText += sqlCondition2.ToString()
        End If

        ' Every branch includes the GED_INSTANCEMETADONNEE join, so this ORDER BY is valid
        ' whichever type was chosen.
        objCommand.CommandText += " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "


        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                ' objectType is passed along, but the mapper branches on each row's TYPE column.
                objCollection.Add(Me.CreateObjetFromDataReader(oSession, objReader, objectType))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetImpObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetImpObjet") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' One statistics line per distinct répondant value of the convention, optionally limited to a
    ''' range of reception dates. The list comes from SQLFETCHSTATSREPONDANT. The mapper fills each
    ''' line's NbrObjets with a separate count query, which costs one extra round trip per
    ''' répondant.
    ''' </summary>
    Public Function GetStatsRepondant(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal ucDateReceptionDe As Date, ByVal ucDateReceptionA As Date) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetStatsRepondant
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        'Initializes the query with no condition
        objCommand.CommandText = SQLFETCHSTATSREPONDANT
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, idConvention)


        ' In VB, comparing a Date with Nothing compares it with Date.MinValue, so the range
        ' applies only when both bounds are set. The bounds become short-date text in the current
        ' culture ('d') and are compared as text with META2.VALEURE. The stored values must
        ' therefore use the same format, and that format's text order must match date order, for
        ' BETWEEN to select the intended dates.
        If (ucDateReceptionDe <> Nothing) And (ucDateReceptionA <> Nothing) Then
            objCommand.CommandText += " and META2.VALEURE between @deDateReception and @aDateReception "
            MssqlCommun.AddParamToCommand(objCommand, "deDateReception", SqlDbType.VarChar, String.Format("{0:d}", ucDateReceptionDe))
            MssqlCommun.AddParamToCommand(objCommand, "aDateReception", SqlDbType.VarChar, String.Format("{0:d}", ucDateReceptionA))
        End If

        'Ordering by Répondant
        objCommand.CommandText += " ORDER BY META1.VALEURE "

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' The convention and date bounds are passed on so that each count uses the same
                ' filter as the list. GetNbrObjets runs a second command on Session.Connection
                ' while objReader is still open, which SqlClient allows only when multiple active
                ' result sets are enabled on the connection.
                objCollection.Add(Me.CreateStatsRepondantFromDataReader(oSession, objReader, idConvention, ucDateReceptionDe, ucDateReceptionA))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsRepondant'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsRepondant") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' Retention statistics by unit. SQLFETCHSTATSELIMINATION returns one row per convention code
    ''' and unit with five per-type counts, optionally limited by disposition date and ordered by
    ''' unit code.
    ''' </summary>
    Public Function GetStatsElimination(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal ucDateDispositionDe As Date, ByVal ucDateDispositionA As Date) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetStatsElimination
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        'Initializes the query with no condition
        objCommand.CommandText = SQLFETCHSTATSELIMINATION
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, idConvention)


        ' Both bounds must differ from Date.MinValue. The range is added to the outer WHERE, so it
        ' only decides which units appear: a unit needs at least one outer object whose
        ' CALENDRIER.DATEDISPOSITION falls in range. The five counts in the correlated subqueries
        ' are not limited by it.
        If (ucDateDispositionDe <> Nothing) And (ucDateDispositionA <> Nothing) Then
            objCommand.CommandText += " AND CALENDRIER.DATEDISPOSITION BETWEEN @deDateDisposition AND @aDateDisposition "
            MssqlCommun.AddParamToCommand(objCommand, "deDateDisposition", SqlDbType.DateTime, ucDateDispositionDe)
            MssqlCommun.AddParamToCommand(objCommand, "aDateDisposition", SqlDbType.DateTime, ucDateDispositionA)
        End If

        ' With DISTINCT, SQL Server requires each ORDER BY column to be in the select list, and
        ' SYGID_UNITEADMINISTRATIVE.CODE is there as column 1.
        objCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE "

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                objCollection.Add(Me.CreateStatsEliminationFromDataReader(oSession, objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsElimination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsElimination") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' Objects are chosen in one of two ways. With TraitementParGestionTaches, GetIds turns
    ''' IdsTaches into referenced object ids and only those are reported; the selection and the
    ''' ranges are then not applied. If IdsTaches or the GetIds result is empty, the query is not
    ''' run and an empty list is returned. Otherwise the selection and the author and destinataire
    ''' ranges ("TOUS" switches a range off) filter SQLFETCHFICHES. taskNumberActivate is copied
    ''' onto every entity.
    ''' </summary>
    Public Function GetFicheTransmission(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal intervDeAuteur As String, ByVal intervAAuteur As String, ByVal intervDeDestinataire As String, ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetFicheTransmission
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim strId As String = String.Empty
        ' Remains False only in the task path when no id could be resolved; the report query then
        ' never runs.
        Dim fetchThisReport As Boolean = False


        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHFICHES

        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)

        If TraitementParGestionTaches Then
            If IdsTaches.Count > 0 Then
                ' GetIds runs its own query first, on the same connection, and returns text such
                ' as '101,205'. That text is inserted into the SQL, not bound as parameters.
                strId = GetIds(IdsTaches)
                If Not String.IsNullOrEmpty(strId) Then
                    objCommand.CommandText += " AND OBJET.ID in (" + strId + ")"
                    fetchThisReport = True
                End If
            End If
        Else
            If selectionNoSeq.Count > 0 Then
                Dim sqlCondition1 As New StringBuilder
                Dim paramIndex As Integer = 0

                sqlCondition1.Append(" AND (OBJET.ID in (")
                For Each objId As String In selectionNoSeq
                    sqlCondition1.Append("@SelId" & paramIndex.ToString() & ",")
                    MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                    paramIndex += 1
                Next objId
                sqlCondition1.Remove(sqlCondition1.Length - 1, 1)
                sqlCondition1.Append(")) ")
                objCommand.CommandText += sqlCondition1.ToString()
            End If

            'Condition sur l'auteur
            If intervDeAuteur <> "TOUS" And intervAAuteur <> "TOUS" Then
                ' Author range on the 'Nom_auteur_organisme' entry, matched on TITRE with '='. The
                ' leading 'AND' relies on the space that ends the base query or the selection
                ' fragment.
                objCommand.CommandText += "AND OBJET.ID IN (" + _
                                          "SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " + _
                                          "    FROM    GED_INSTANCEMETADONNEE " + _
                                          "    WHERE   (GED_INSTANCEMETADONNEE.TITRE = 'Nom_auteur_organisme' " + _
                                          "AND GED_INSTANCEMETADONNEE.VALEURE >= @intervDeAuteur " + _
                                          "AND GED_INSTANCEMETADONNEE.VALEURE <= @intervAAuteur)) "
                MssqlCommun.AddParamToCommand(objCommand, "intervDeAuteur", SqlDbType.VarChar, intervDeAuteur)
                MssqlCommun.AddParamToCommand(objCommand, "intervAAuteur", SqlDbType.VarChar, intervAAuteur)
            End If

            'Condition sur le Destinataire
            If intervDeDestinataire <> "TOUS" And intervADestinataire <> "TOUS" Then
                ' Destinataire range on any entry whose title starts with 'Destinataire'; an
                ' object matches when any one of those entries falls in the range.
                objCommand.CommandText += " AND OBJET.ID IN (" + _
                                          "SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " + _
                                          "   FROM    GED_INSTANCEMETADONNEE " + _
                                          "   WHERE   (GED_INSTANCEMETADONNEE.TITRE LIKE ('Destinataire%') " + _
                                          "AND GED_INSTANCEMETADONNEE.VALEURE >= @intervDeDestinataire " + _
                                          "AND GED_INSTANCEMETADONNEE.VALEURE <= @intervADestinataire)) "
                MssqlCommun.AddParamToCommand(objCommand, "intervDeDestinataire", SqlDbType.VarChar, intervDeDestinataire)
                MssqlCommun.AddParamToCommand(objCommand, "intervADestinataire", SqlDbType.VarChar, intervADestinataire)
            End If

            ' Outside the task path the report always runs, even with no filter, and then returns
            ' every linked object of the convention.
            fetchThisReport = True
        End If

        If fetchThisReport Then
            ' Added only when the query will run. Metadata id is the second key, so the rows of
            ' one object stay adjacent.
            objCommand.CommandText += " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "

            Try
                objReader = objCommand.ExecuteReader()
                While objReader.Read()
                    ' Each row, one per metadata entry, becomes an entity. The mapper also derives
                    ' TaskNumber and looks up the folder volume.
                    objCollection.Add(Me.CreateFichesTransmissionFromDataReader(oSession, objReader, taskNumberActivate))
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetFicheTransmission'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetFicheTransmission") + ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then objCommand.Dispose()
                If objReader IsNot Nothing Then
                    If Not objReader.IsClosed Then objReader.Close()
                End If
            End Try
        End If
        Return objCollection
    End Function

    ''' <summary>
    ''' Per-command variant: three UNION ALL branches for documents, files and emails, with each row
    ''' describing one command or action of a top-level follow-up that references the object. The
    ''' task path keeps the follow-ups listed in IdsTaches. The other path applies the selection and
    ''' the author and destinataire ranges to each branch through that branch's own object alias. An
    ''' empty IdsTaches in the task path returns an empty list.
    ''' </summary>
    Public Function GetFicheTransmissionParCommande(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal intervDeAuteur As String, ByVal intervAAuteur As String, ByVal intervDeDestinataire As String, ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetFicheTransmissionParCommande
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim strId As String = String.Empty
        Dim fetchThisReport As Boolean = False

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)


        If TraitementParGestionTaches Then
            If IdsTaches.Count > 0 Then
                ' Joins the task ids as text, so 12, 40 and 7 become '12,40,7'. These Long values
                ' go straight into the SQL, and the same list is repeated in every branch.
                Dim ids As String = String.Empty
                For Each id As Long In IdsTaches
                    If String.IsNullOrEmpty(ids) Then
                        ids = id.ToString
                    Else
                        ids = ids & "," & id.ToString
                    End If
                Next
                fetchThisReport = True
                ' Each branch gets its own SUIVI_O.ID condition because a WHERE applies only to
                ' its own SELECT inside a UNION ALL.
                objCommand.CommandText += SQLFETCHFICHES_Documents & _
                                              " AND SUIVI_O.ID in (" & ids.ToString & ")" & _
                                              " UNION ALL " & _
                                              SQLFETCHFICHES_Fichiers & _
                                              " AND SUIVI_O.ID in (" & ids.ToString & ")" & _
                                              " UNION ALL " & _
                                              SQLFETCHFICHES_Emails & _
                                              " AND SUIVI_O.ID in (" & ids.ToString & ")"

            End If
        Else
            ' Local copies let the filters be appended branch by branch while the constants stay
            ' unchanged for later calls.
            Dim SQLFETCHFICHES_Documents_Local As String = SQLFETCHFICHES_Documents
            Dim SQLFETCHFICHES_Fichiers_Local As String = SQLFETCHFICHES_Fichiers
            Dim SQLFETCHFICHES_Emails_Local As String = SQLFETCHFICHES_Emails

            If selectionNoSeq.Count > 0 Then
                Dim sqlCondition1 As New StringBuilder
                Dim paramIndex As Integer = 0

                ' Written once with the document alias. The Replace calls below adapt it for the
                ' other two branches, so one id selection applies to whichever kind of object each
                ' id belongs to.
                sqlCondition1.Append(" AND (DOCUMENTPHYS_O.ID in (")
                For Each objId As String In selectionNoSeq
                    sqlCondition1.Append("@SelId" & paramIndex.ToString() & ",")
                    MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                    paramIndex += 1
                Next objId
                sqlCondition1.Remove(sqlCondition1.Length - 1, 1)
                sqlCondition1.Append(")) ")
                SQLFETCHFICHES_Documents_Local += sqlCondition1.ToString()
                ' Only the alias changes; the @SelId names stay the same, so the parameters added
                ' above serve all three branches.
                SQLFETCHFICHES_Fichiers_Local += Replace(sqlCondition1.ToString(), "DOCUMENTPHYS_O", "FICHIER_O")
                SQLFETCHFICHES_Emails_Local += Replace(sqlCondition1.ToString(), "DOCUMENTPHYS_O", "EMAIL_O")
            End If

            'Condition sur l'auteur
            If intervDeAuteur <> "TOUS" And intervAAuteur <> "TOUS" Then
                ' Built once and attached to each branch after that branch's alias. Unlike
                ' GetFicheTransmission, it matches the title through TITREUPPER, the column the
                ' branch queries also use for their metadata joins.
                Dim sqlConditionAuteur As String = "(SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " + _
                                                            "    FROM    GED_INSTANCEMETADONNEE " + _
                                                            "    WHERE   (GED_INSTANCEMETADONNEE.TITREUPPER = 'NOM_AUTEUR_ORGANISME' " + _
                                                            "AND GED_INSTANCEMETADONNEE.VALEURE >= @intervDeAuteur " + _
                                                            "AND GED_INSTANCEMETADONNEE.VALEURE <= @intervAAuteur)) "
                SQLFETCHFICHES_Documents_Local += "AND DOCUMENTPHYS_O.ID IN " & sqlConditionAuteur
                SQLFETCHFICHES_Fichiers_Local += "AND FICHIER_O.ID IN " & sqlConditionAuteur
                SQLFETCHFICHES_Emails_Local += "AND EMAIL_O.ID IN " & sqlConditionAuteur
                MssqlCommun.AddParamToCommand(objCommand, "intervDeAuteur", SqlDbType.VarChar, intervDeAuteur)
                MssqlCommun.AddParamToCommand(objCommand, "intervAAuteur", SqlDbType.VarChar, intervAAuteur)
            End If

            'Condition sur le Destinataire
            If intervDeDestinataire <> "TOUS" And intervADestinataire <> "TOUS" Then
                ' Matches TITREUPPER = 'DESTINATAIRE' exactly, whereas GetFicheTransmission
                ' matches any title starting with 'Destinataire'.
                Dim sqlConditionDestinataire As String = "(SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " + _
                                                               "   FROM    GED_INSTANCEMETADONNEE " + _
                                                               "   WHERE   (GED_INSTANCEMETADONNEE.TITREUPPER = 'DESTINATAIRE' " + _
                                                               "AND GED_INSTANCEMETADONNEE.VALEURE >= @intervDeDestinataire " + _
                                                               "AND GED_INSTANCEMETADONNEE.VALEURE <= @intervADestinataire)) "
                SQLFETCHFICHES_Documents_Local += " AND DOCUMENTPHYS_O.ID IN " & sqlConditionDestinataire
                SQLFETCHFICHES_Fichiers_Local += " AND FICHIER_O.ID IN " & sqlConditionDestinataire
                SQLFETCHFICHES_Emails_Local += " AND EMAIL_O.ID IN " & sqlConditionDestinataire
                MssqlCommun.AddParamToCommand(objCommand, "intervDeDestinataire", SqlDbType.VarChar, intervDeDestinataire)
                MssqlCommun.AddParamToCommand(objCommand, "intervADestinataire", SqlDbType.VarChar, intervADestinataire)
            End If

            ' Branches are joined only after all filters have been appended, so each one carries
            ' its own WHERE additions.
            objCommand.CommandText += SQLFETCHFICHES_Documents_Local & " UNION ALL " & SQLFETCHFICHES_Fichiers_Local & " UNION ALL " & SQLFETCHFICHES_Emails_Local
            fetchThisReport = True
        End If

        ' Added after both paths because every branch text, whichever path built it, references
        ' @IdConvention; SqlClient binds it once for all its occurrences.
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)
        If fetchThisReport Then
            ' A single ORDER BY after the last branch sorts the whole union. It can only name
            ' output columns, which is why the aliases exist. Rows come grouped by follow-up, then
            ' command, then action.
            objCommand.CommandText += " ORDER BY SUIVI_O_ID, COMMANDE_O_ID, ACTION_O_ID "

            Try
                objReader = objCommand.ExecuteReader()
                While objReader.Read()
                    ' Unlike the other mappers, this one receives no session, stores none on the
                    ' entity, and looks up no volume.
                    objCollection.Add(Me.CreateFichesTransmissionFromDataReaderParCommande(objReader, taskNumberActivate))
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetFicheTransmissionParCommande'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetFicheTransmissionParCommande") + ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then objCommand.Dispose()
                If objReader IsNot Nothing Then
                    If Not objReader.IsClosed Then objReader.Close()
                End If
            End Try
        End If
        Return objCollection
    End Function

    ''' <summary>
    ''' Correspondence summary for the convention's follow-ups, optionally limited to those listed
    ''' in IdsTaches; an empty list keeps all of them. The mapper may return Nothing for a row, and
    ''' such rows are skipped, so the result can be shorter than the number of rows read.
    ''' </summary>
    Public Function GetSommaireCorrespondance(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), ByVal selectionNoSeq As List(Of String), ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetSommaireCorrespondance
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCSOMMCORR

        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)

        ' IdsTaches {3, 9} gives ' AND (OBJETTacheSuivi.ID=3 OR OBJETTacheSuivi.ID=9)': the first
        ' id opens the group with ' AND (', later ids add ' OR ', and the parenthesis after the
        ' loop closes it. The Long values are written directly into the SQL.
        If IdsTaches.Count > 0 Then
            Dim sqlCondition1 As New StringBuilder

            For Each id As Long In IdsTaches
                If sqlCondition1.Length > 0 Then
                    sqlCondition1.Append(" OR ")
                Else
                    sqlCondition1.Append(" AND (")
                End If
                sqlCondition1.Append("OBJETTacheSuivi.ID=" + id.ToString)
            Next
            sqlCondition1.Append(")")
            objCommand.CommandText += sqlCondition1.ToString
        End If

        ' Sorts by group, then task-type level and rank, then metadata and function ids, so each
        ' follow-up's tasks arrive by level and rank with their repeated rows adjacent.
        objCommand.CommandText += " ORDER BY WOFL_TASK.GROUPTASK, WOFL_TASKTYPE.LLEVEL, WOFL_TASK.RANK, GED_INSTANCEMETADONNEE.ID, PGDOC_USAGERFONCTIONS.ID "

        Try
            Dim objectReport As ObjetsReportEntity = Nothing

            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' The mapper loads task status for each row through Task.GetTaskSimple while this
                ' reader is open, and returns Nothing to drop a row.
                objectReport = Me.CreateSommaireCorrespondanceFromDataReader(oSession, objReader, taskNumberActivate)
                If objectReport IsNot Nothing Then
                    objCollection.Add(objectReport)
                End If
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetSommaireCorrespondance'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetSommaireCorrespondance") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' Counts the convention's objects whose 'Répondant%' entry equals Repondant and that have a
    ''' 'Date_réception' entry, optionally with that value between the two dates written as
    ''' short-date text. CreateStatsRepondantFromDataReader calls it once per row with the same
    ''' bounds as the list query.
    ''' </summary>
    Private Function GetNbrObjets(ByVal idConvention As Long, ByVal Repondant As String, ByVal ucDateReceptionDe As Date, ByVal ucDateReceptionA As Date) As Long
        Dim objCommand As New SqlClient.SqlCommand()
        Dim ret As Long = 0

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        'Initializes the query with no condition
        objCommand.CommandText = SQLFETCHNBROBJETS
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, idConvention)
        MssqlCommun.AddParamToCommand(objCommand, "MetaValeure", SqlDbType.VarChar, Repondant)


        If (ucDateReceptionDe <> Nothing) And (ucDateReceptionA <> Nothing) Then
            objCommand.CommandText += " and META2.VALEURE between @deDateReception and @aDateReception "
            MssqlCommun.AddParamToCommand(objCommand, "deDateReception", SqlDbType.VarChar, String.Format("{0:d}", ucDateReceptionDe))
            MssqlCommun.AddParamToCommand(objCommand, "aDateReception", SqlDbType.VarChar, String.Format("{0:d}", ucDateReceptionA))
        End If

        Try
            ' ExecuteScalar returns the single COUNT value. It goes through ToString and
            ' Long.TryParse, and ret stays 0 if parsing fails.
            If (Long.TryParse(objCommand.ExecuteScalar().ToString(), ret) = False) Then ret = 0
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrObjets'", ex)
            ' This DALException has a constant message and no inner exception, so the details
            ' remain only in the log entry above.
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException("An exception occured while trying to get Number of Objects into table GED_INSTANCEMETADONNEE in the MSSQL data source.")
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' References between objects. With a selection, the first half returns objects on the
    ''' ID_OBJET1 side of references whose ID_OBJET2 is selected, and the second half returns the
    ''' reverse; UNION removes duplicate rows. Without a selection, every reference touching the
    ''' convention's objects is returned once from each end.
    ''' </summary>
    Public Function GetReferencesObjet(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal selectionNoSeq As List(Of String)) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetReferencesObjet
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)
        ' Only this method sets a timeout, read from Parametres.CommandTimeOutSelect; the other
        ' methods keep the SqlCommand default.
        objCommand.CommandTimeout = Parametres.CommandTimeOutSelect

        objCommand.CommandText = SQLFETCHREFERENCES

        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, idConvention)

        If selectionNoSeq.Count > 0 Then
            Dim sqlCondition2 As New StringBuilder
            Dim sqlCondition3 As New StringBuilder
            Dim paramIndex As Integer = 0

            ' Both conditions supply the join that SQLFETCHREFERENCES lacks and list the same
            ' placeholders, so each @SelIdN, added once, is used in both halves.
            sqlCondition2.Append(" AND OBJET.ID = OBJET_REF.ID_OBJET1 AND OBJET_REF.ID_OBJET2 in(")
            sqlCondition3.Append(" AND OBJET.ID = OBJET_REF.ID_OBJET2 AND OBJET_REF.ID_OBJET1 in(")
            For Each objId As String In selectionNoSeq
                sqlCondition2.Append("@SelId" & paramIndex.ToString() & ",")
                sqlCondition3.Append("@SelId" & paramIndex.ToString() & ",")
                MssqlCommun.AddParamToCommand(objCommand, "SelId" & paramIndex.ToString(), SqlDbType.VarChar, objId)
                paramIndex += 1
            Next objId
            sqlCondition2.Remove(sqlCondition2.Length - 1, 1)
            sqlCondition3.Remove(sqlCondition3.Length - 1, 1)
            sqlCondition2.Append(")")
            sqlCondition3.Append(")")

            ' @IdConvention appears in both halves but is bound only once; SqlClient uses it
            ' wherever the name occurs.
            objCommand.CommandText = SQLFETCHREFERENCES & sqlCondition2.ToString() & _
                " UNION " & SQLFETCHREFERENCES & _
                sqlCondition3.ToString()
        Else
            ' Without a selection, the halves differ only in which end of the reference OBJET is
            ' joined to.
            objCommand.CommandText = SQLFETCHREFERENCES & " AND OBJET.ID = OBJET_REF.ID_OBJET1" & _
                " UNION " & SQLFETCHREFERENCES & _
                " AND OBJET.ID = OBJET_REF.ID_OBJET2"
        End If

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' Whichever half produced the row, column 0 (ID_OBJET1) goes to ObjId and column 1
                ' (ID_OBJET2) to ID. Type, title, description and parent belong to the joined
                ' OBJET.
                objCollection.Add(Me.CreateReferencesObjetFromDataReader(oSession, objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetReferencesObjet'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException("An exception occured while trying to get References of Objects into table OBJET_REF in the MSSQL data source.")
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

    ''' <summary>
    ''' Turns task ids into the object ids they reference, returned as comma-separated text for
    ''' GetFicheTransmission to insert into 'OBJET.ID in (…)'. It is called only with a non-empty
    ''' list. An empty result returns String.Empty, which the caller treats as nothing to report.
    ''' </summary>
    Private Function GetIds(ByVal IdsTaches As List(Of Long)) As String
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing

        Dim ids As String = String.Empty

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHIds

        If IdsTaches.Count > 0 Then
            Dim sqlCondition1 As New StringBuilder

            ' Completes SQLFETCHIds: IdsTaches {10, 20} appends ' WHERE WOFL_TASK.IDTASK IN
            ' (10,20))', whose final parenthesis closes the open subquery.
            sqlCondition1.Append(" WHERE WOFL_TASK.IDTASK IN (")
            For Each id As Long In IdsTaches
                sqlCondition1.Append(id.ToString() + ",")
            Next
            sqlCondition1.Remove(sqlCondition1.Length - 1, 1)
            sqlCondition1.Append("))")
            objCommand.CommandText += sqlCondition1.ToString
        End If

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read()
                ' NULLs are skipped. Values are read with GetInt64, so ID_OBJET2 must be a bigint
                ' column. Each value is followed by a comma, giving for example '5,8,'.
                If Not objReader.IsDBNull(0) Then ids = ids & objReader.GetInt64(0) & ","
            End While
            ' The last comma is removed only when something was read, so an empty result stays
            ' String.Empty.
            If Not String.IsNullOrEmpty(ids) Then
                ids = ids.Remove(ids.Length - 1, 1)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIds'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException("An exception occured in GetIds while trying to get Id into table OBJET_REF in the MSSQL data source.")
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return ids
    End Function

    ''' <summary>
    ''' Builds the correspondence table for the follow-ups that group the tasks in IdsTaches, a
    ''' comma-separated string. isEVDAVEL chooses the column layout and the mapper. The loop blanks
    ''' repeated command texts and copies the convention's DescriptionOrganismePublic onto each row.
    ''' </summary>
    Public Function GetTableauSommaireCorrespondance(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal IdsTaches As String, ByVal taskNumberActivate As Boolean, ByVal isEVDAVEL As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetTableauSommaireCorrespondance
        Dim objCollection As New List(Of ObjetsReportEntity)
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objReader As SqlClient.SqlDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)

        Dim idsTachesParams As New StringBuilder
        Dim paramIndex As Integer = 0
        ' '12, 15' gives the placeholders '@IdTache0,@IdTache1', bound to '12' and '15' after Trim
        ' and used in the IN list of the GROUPTASK subquery.
        For Each idTache As String In Split(IdsTaches, ",")
            If idsTachesParams.Length > 0 Then idsTachesParams.Append(",")
            idsTachesParams.Append("@IdTache" & paramIndex.ToString())
            MssqlCommun.AddParamToCommand(objCommand, "IdTache" & paramIndex.ToString(), SqlDbType.VarChar, Trim(idTache))
            paramIndex += 1
        Next

        ' Both layouts share columns 0-22 and the same joins; EVDAVEL adds 23 OBJ_ACTION.ID, 24
        ' TASK_ACTION.AUTHORID and 25 TASK_ACTION.AUTHORUSERFCTID. The follow-ups are the groups
        ' of the given tasks; commands are their children and actions the children of a command.
        ' TASK_ACTION.STATUS <> 4 sits in the ON clause, so an action whose task has status 4
        ' keeps its row and title, with NULL task columns.
        If Not isEVDAVEL Then
            ' OBJ_SUIVI.ID IN (OBJ_COMM.IDPARENT) is a one-item IN and works as an equality.
            ' TASK_COMM is an INNER JOIN, so a command whose task has status 4, or no task row at
            ' all, removes the row even though OBJ_COMM matched.
            objCommand.CommandText = "SELECT CONVENTION.CODE, OBJ_SUIVI.ID, META_SyGID_SC.VALEURE, META_DEST.VALEURE, META_AUTEUR.VALEURE, OBJ_REF.TITRE, OBJ_SUIVI.TITRE, OBJ_COMM.TITRE, " & _
                    "TASK_COMM.TRANSMITTEDDATE, TASK_COMM.DUEDATE, TASK_COMM.COMPLETEDDATE, " & _
                    "TASK_SUIVI.TASK_NUMBER, TASK_SUIVI.RANK, OBJ_SUIVI.IDPARENT, OBJ_ACTION.TITRE, OBJ_COMM.ID, " & _
                    "TASK_ACTION.TRANSMITTEDDATE, TASK_ACTION.DUEDATE, TASK_ACTION.COMPLETEDDATE, " & _
                    "TASK_COMM.RANK, TASK_ACTION.RANK, TASK_COMM.POSTPONEMENTDATE, TASK_ACTION.POSTPONEMENTDATE  " & _
                    "FROM WOFL_TASK as TASK_SUIVI inner join OBJET as OBJ_SUIVI ON TASK_SUIVI.idtask = OBJ_SUIVI.ID AND TASK_SUIVI.STATUS <> 4 INNER JOIN CONVENTION ON OBJ_SUIVI.IDCONVENTION = CONVENTION.OBJETID INNER JOIN OBJET as OBJ_COMM ON OBJ_SUIVI.ID IN (OBJ_COMM.IDPARENT) " & _
                    "LEFT OUTER JOIN OBJET as OBJ_ACTION ON OBJ_COMM.ID IN (OBJ_ACTION.IDPARENT) " & _
                    "LEFT OUTER JOIN WOFL_TASK TASK_ACTION ON OBJ_ACTION.ID = TASK_ACTION.IDTASK AND TASK_ACTION.STATUS <> 4 " & _
                    "INNER JOIN WOFL_TASK as TASK_COMM ON OBJ_COMM.ID = TASK_COMM.IDTASK AND TASK_COMM.STATUS <> 4 " & _
                    "LEFT OUTER JOIN OBJET AS OBJ_REF ON TASK_SUIVI.IDREFPRINCIPAL = OBJ_REF.ID " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_SyGID_SC ON OBJ_REF.ID = META_SyGID_SC.IDOBJETPROPRIETAIRE AND META_SyGID_SC.TITRE = 'SyGID_SC' " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_AUTEUR ON OBJ_REF.ID = META_AUTEUR.IDOBJETPROPRIETAIRE AND META_AUTEUR.TITRE IN ('Nom_auteur_organisme', 'Nom_auteur_Organisme') " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DEST ON OBJ_REF.ID = META_DEST.IDOBJETPROPRIETAIRE AND META_DEST.TITRE like ('Destinataire%') " & _
                    "WHERE  OBJ_SUIVI.IDCONVENTION = @IdConvention AND OBJ_SUIVI.SUPPRIME <> 'O' and TASK_SUIVI.idtask IN (SELECT DISTINCT WOFL_TASK.GROUPTASK FROM WOFL_TASK WHERE WOFL_TASK.IDTASK IN (" + idsTachesParams.ToString() + ")) " & _
                    "ORDER BY OBJ_COMM.IDPARENT, OBJ_COMM.ID"
        Else
            ' Same joins and WHERE as the other layout, written out again, so any join or filter
            ' change must be made in both strings.
            objCommand.CommandText = "SELECT CONVENTION.CODE, OBJ_SUIVI.ID, META_SyGID_SC.VALEURE, META_DEST.VALEURE, META_AUTEUR.VALEURE, OBJ_REF.TITRE, OBJ_SUIVI.TITRE, OBJ_COMM.TITRE, " & _
                    "TASK_COMM.TRANSMITTEDDATE, TASK_COMM.DUEDATE, TASK_COMM.COMPLETEDDATE, " & _
                    "TASK_SUIVI.TASK_NUMBER, TASK_SUIVI.RANK, OBJ_SUIVI.IDPARENT, OBJ_ACTION.TITRE, OBJ_COMM.ID, " & _
                    "TASK_ACTION.TRANSMITTEDDATE, TASK_ACTION.DUEDATE, TASK_ACTION.COMPLETEDDATE, " & _
                    "TASK_COMM.RANK, TASK_ACTION.RANK, TASK_COMM.POSTPONEMENTDATE, TASK_ACTION.POSTPONEMENTDATE, OBJ_ACTION.ID, TASK_ACTION.AUTHORID, TASK_ACTION.AUTHORUSERFCTID  " & _
                    "FROM WOFL_TASK as TASK_SUIVI inner join OBJET as OBJ_SUIVI ON TASK_SUIVI.idtask = OBJ_SUIVI.ID AND TASK_SUIVI.STATUS <> 4 INNER JOIN CONVENTION ON OBJ_SUIVI.IDCONVENTION = CONVENTION.OBJETID INNER JOIN OBJET as OBJ_COMM ON OBJ_SUIVI.ID IN (OBJ_COMM.IDPARENT) " & _
                    "LEFT OUTER JOIN OBJET as OBJ_ACTION ON OBJ_COMM.ID IN (OBJ_ACTION.IDPARENT) " & _
                    "LEFT OUTER JOIN WOFL_TASK TASK_ACTION ON OBJ_ACTION.ID = TASK_ACTION.IDTASK AND TASK_ACTION.STATUS <> 4 " & _
                    "INNER JOIN WOFL_TASK as TASK_COMM ON OBJ_COMM.ID = TASK_COMM.IDTASK AND TASK_COMM.STATUS <> 4 " & _
                    "LEFT OUTER JOIN OBJET AS OBJ_REF ON TASK_SUIVI.IDREFPRINCIPAL = OBJ_REF.ID " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_SyGID_SC ON OBJ_REF.ID = META_SyGID_SC.IDOBJETPROPRIETAIRE AND META_SyGID_SC.TITRE = 'SyGID_SC' " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_AUTEUR ON OBJ_REF.ID = META_AUTEUR.IDOBJETPROPRIETAIRE AND META_AUTEUR.TITRE IN ('Nom_auteur_organisme', 'Nom_auteur_Organisme') " & _
                    "LEFT OUTER JOIN GED_INSTANCEMETADONNEE AS META_DEST ON OBJ_REF.ID = META_DEST.IDOBJETPROPRIETAIRE AND META_DEST.TITRE like ('Destinataire%') " & _
                    "WHERE  OBJ_SUIVI.IDCONVENTION = @IdConvention AND OBJ_SUIVI.SUPPRIME <> 'O' and TASK_SUIVI.idtask IN (SELECT DISTINCT WOFL_TASK.GROUPTASK FROM WOFL_TASK WHERE WOFL_TASK.IDTASK IN (" + idsTachesParams.ToString() + ")) " & _
                    "ORDER BY OBJ_COMM.IDPARENT, OBJ_COMM.ID"

        End If


        ' Bound after the text is chosen because the WHERE of both layouts references
        ' @IdConvention.
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, idConvention)

        Try
            objReader = objCommand.ExecuteReader()
            Dim objectReport As New ObjetsReportEntity
            Dim idTacheCommande As Long = 0
            ' Loaded once before the loop; its DescriptionOrganismePublic is copied onto every row
            ' below.
            Dim lgUaParam As Parametres = Parametres.GetParameters(Session, idConvention)

            While objReader.Read()
                If Not isEVDAVEL Then
                    objectReport = Me.CreateTableauSommaireCorrespondanceFromDataReader(objReader, taskNumberActivate)
                Else
                    objectReport = Me.CreateTableauSommaireCorrespondanceFromDataReaderEVDAVEL(objReader, taskNumberActivate)
                End If
                ' Rows arrive ordered by OBJ_COMM.IDPARENT, then OBJ_COMM.ID, so all action rows
                ' of one command are adjacent. Only the first row keeps the command-level texts;
                ' the following ones are blanked so those texts print once. Changing the ORDER BY
                ' breaks this grouping. idTacheCommande starts at 0 and OBJ_COMM.ID comes from an
                ' inner join, so the first row is never blanked. In the EVDAVEL layout,
                ' Destinataire and NomAuteurOrganisme describe each action, so they are kept.
                If idTacheCommande = objectReport.IdTacheCommande Then
                    'S'il y a plusieurs Action par Commande, mettre ces attributes à vide.
                    If Not isEVDAVEL Then
                        objectReport.Destinataire = Nothing
                        objectReport.NomAuteurOrganisme = Nothing
                    End If
                    objectReport.ObjTitre = Nothing
                    objectReport.TitreTache = Nothing
                Else
                    ' Starts a new command group. For example, rows with OBJ_COMM.ID 50, 50 and 51
                    ' keep their texts on rows one and three, lose them on row two, and leave
                    ' idTacheCommande at 51.
                    idTacheCommande = objectReport.IdTacheCommande
                End If

                'Vérifier si le champs de texte (Parametres.USERTEXT) existe et ajouter les données datans chaque objet
                If (lgUaParam.DescriptionOrganismePublic <> Nothing And lgUaParam.DescriptionOrganismePublic <> "") Then
                    ' Copied only when the parameter text is non-empty; otherwise the row keeps
                    ' whatever the mapper set.
                    objectReport.DescriptionOrganismePublic = lgUaParam.DescriptionOrganismePublic
                End If

                objCollection.Add(objectReport)

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetTableauSommaireCorrespondance'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTableauSommaireCorrespondance") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objCollection
    End Function

#End Region

#Region " Methods privés "

    ''' <summary>
    ''' Maps one SQLFETCHOBJETS row (columns 0 to 21). typeRapport chooses the exemplaire wording,
    ''' and the row's TYPE decides where the classification comes from. The method also fetches the
    ''' folder volume for physical folders and documents, then sets a fixed group of attributes to
    ''' their starting values.
    ''' </summary>
    Private Function CreateObjetsFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal typeRapport As String) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity
        With objReader
            objObjetEntity.OSession = oSession
            ' Text columns go through BaseDAL.EncodeString; a NULL column leaves its property at
            ' its default value.
            If Not .IsDBNull(0) Then objObjetEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objObjetEntity.ObjId = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.DateCreation = .GetDateTime(2)
            If Not .IsDBNull(3) Then objObjetEntity.ObjTitre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.ObjDescription = BaseDAL.EncodeString(.GetString(4))
            ' TYPE is read as Decimal and converted to Int64 for the Select Case comparisons with
            ' Constantes.Ged.TypeObjet below.
            If Not .IsDBNull(5) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(5))


            ' A NULL exemplaire gives an empty label. A value that is neither
            ' ExemplaireTypes.SECONDAIRE nor PRIMAIRE, or a typeRapport other than "Bordereau" and
            ' "Résumé", leaves the property untouched.
            If Not .IsDBNull(6) Then
                Select Case typeRapport
                    Case "Bordereau"
                        Dim exemplaireCode As Decimal = .GetDecimal(6)


                        If exemplaireCode = ExemplaireTypes.SECONDAIRE Then
                            objObjetEntity.ObjTypeExemplaire = "S"
                        ElseIf exemplaireCode = ExemplaireTypes.PRIMAIRE Then
                            objObjetEntity.ObjTypeExemplaire = "P"
                        End If

                    Case "Résumé"
                        Dim exemplaire As Decimal = .GetDecimal(6)
                        If exemplaire = ExemplaireTypes.SECONDAIRE Then
                            objObjetEntity.ObjTypeExemplaire = "S - Secondaire"
                        ElseIf exemplaire = ExemplaireTypes.PRIMAIRE Then
                            objObjetEntity.ObjTypeExemplaire = "P - Principal"
                        End If
                End Select
            Else
                objObjetEntity.ObjTypeExemplaire = ""
            End If




            ' The sequence number is stored with a leading space, so '0042' becomes ' 0042'.
            If Not .IsDBNull(7) Then objObjetEntity.ObjSequence = " " + BaseDAL.EncodeString(.GetString(7))

            ' FICHIER and DOSSIER_PHYSIQUE get the full code computed from their own id and title
            ' column 9. DOCUMENT_PHYSIQUE gets the same computed code but the parent's title from
            ' column 11. EMAIL copies the parent's code and title from columns 10 and 11. Other
            ' types get no classification.
            Select Case objObjetEntity.ObjType
                Case Constantes.Ged.TypeObjet.FICHIER
                    ' GetCalendrierCodeClassComplet runs for every row, so an object spread over
                    ' several metadata rows is looked up once per row.
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(9) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(9))
                Case Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(11) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(11))
                Case Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(9) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(9))
                Case Constantes.Ged.TypeObjet.EMAIL
                    If Not .IsDBNull(10) Then objObjetEntity.ObjCodeClass = BaseDAL.EncodeString(.GetString(10))
                    If Not .IsDBNull(11) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(11))
            End Select

            If Not .IsDBNull(12) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objObjetEntity.Disposition = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objObjetEntity.Boite = BaseDAL.EncodeString(.GetString(15))
            ' These three hold the single metadata entry that produced this row.
            If Not .IsDBNull(16) Then objObjetEntity.MetaId = .GetInt64(16)
            If Not .IsDBNull(17) Then objObjetEntity.MetaTitre = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objObjetEntity.MetaValeure = BaseDAL.EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then objObjetEntity.IDParent = .GetInt64(19)
            If Not .IsDBNull(20) Then objObjetEntity.ConfidentialityLevel = Convert.ToInt32(.GetDecimal(20))
            If Not .IsDBNull(21) Then objObjetEntity.ConfidentialityDescription = BaseDAL.EncodeString(.GetString(21))
        End With


        'Chagement de fonctionnement : getvolume du document physique de son parent. 
        'les objets ici sont forcement des documents ou fichiers. Donc le volume est celui du dossier physique (donc du parent)
        'c'est une optimisation pour le rapport bordereau
        If objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE Then
            ' Looked up through oSession for every row. The other branch uses IDParent, and types
            ' that are neither get Long.MinValue as their volume.
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.ObjId, oSession).Volume
        ElseIf objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE Then
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.IDParent, oSession).Volume
        Else
            objObjetEntity.Volume = Long.MinValue
        End If

        'Reinitializes all the other attibutes.
        objObjetEntity.Repondant = String.Empty
        objObjetEntity.Appelation = String.Empty
        objObjetEntity.AuteurNom = String.Empty
        objObjetEntity.AuteurPrenom = String.Empty
        objObjetEntity.TitreMeta = String.Empty
        objObjetEntity.Organisme = String.Empty
        objObjetEntity.Adresse = String.Empty
        objObjetEntity.Ville = String.Empty
        objObjetEntity.Province = String.Empty
        objObjetEntity.Codepostal = String.Empty
        objObjetEntity.Telephone = String.Empty
        objObjetEntity.Telecopieur = String.Empty
        objObjetEntity.Courriel = String.Empty
        objObjetEntity.Provenance = String.Empty
        objObjetEntity.CodeSuivi = String.Empty
        objObjetEntity.IndexSp = String.Empty
        objObjetEntity.Langue = String.Empty
        objObjetEntity.LangueCorr = String.Empty
        ' DocumentJoint is the only attribute here that starts non-empty, with the value 'Non'.
        objObjetEntity.DocumentJoint = "Non"
        objObjetEntity.Pays = String.Empty
        objObjetEntity.Localisation = String.Empty
        objObjetEntity.Poste = String.Empty


        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one GetImpObjet row. Columns 0 to 17 follow SQLFETCHOBJET_Select. From 18 on, their
    ''' meaning depends on the row's TYPE and matches the extras added for that type in GetImpObjet.
    ''' Parent id, title, description and type come from OBJETPARENT.
    ''' </summary>
    Private Function CreateObjetFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal objectType As String) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity
        With objReader
            objObjetEntity.OSession = oSession
            If Not .IsDBNull(0) Then objObjetEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objObjetEntity.ObjId = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.ObjTitre = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objObjetEntity.ObjDescription = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(4))
            If Not .IsDBNull(5) Then objObjetEntity.ObjIdParent = .GetInt64(5)
            If Not .IsDBNull(6) Then objObjetEntity.ObjTitreParent = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objObjetEntity.ObjDescriptionParent = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objObjetEntity.ObjTypeParent = Convert.ToInt64(.GetDecimal(8))


            ' FICHIER and DOSSIER_PHYSIQUE compute the code from their own id (title in column
            ' 10), and a FICHIER also gets its parent's code and title (column 12).
            ' DOCUMENT_PHYSIQUE and EMAIL use only the parent's computed code and title. Each
            ' computed code is requested only when the id column it uses is not NULL.
            Select Case objObjetEntity.ObjType
                Case Constantes.Ged.TypeObjet.FICHIER
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(10) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(10))
                    If Not .IsDBNull(5) Then objObjetEntity.ObjCodeClassParent = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjIdParent)
                    If Not .IsDBNull(12) Then objObjetEntity.ObjCodeClassTitreParent = BaseDAL.EncodeString(.GetString(12))

                Case Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE
                    If Not .IsDBNull(5) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjIdParent)
                    If Not .IsDBNull(12) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(12))

                Case Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(10) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(10))

                Case Constantes.Ged.TypeObjet.EMAIL
                    If Not .IsDBNull(5) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjIdParent)
                    If Not .IsDBNull(12) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(12))

            End Select

            ' A DOCUMENT_PHYSIQUE shows its parent's unit from extras 18 and 19; every other type
            ' shows its own unit from columns 13 and 14.
            If objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE Then
                If Not .IsDBNull(18) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(18))
                If Not .IsDBNull(19) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(19))
            Else
                If Not .IsDBNull(13) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(13))
                If Not .IsDBNull(14) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then objObjetEntity.MetaId = .GetInt64(15)
            If Not .IsDBNull(16) Then objObjetEntity.MetaTitre = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objObjetEntity.MetaValeure = BaseDAL.EncodeString(.GetString(17))

            ' Column 18 is CALENDRIER.ETAT for FICHIER and DOSSIER_PHYSIQUE and is read without a
            ' NULL test. An object with no CALENDRIER row therefore makes GetDecimal throw, and
            ' GetImpObjet reports a DALException. States outside 0 to 4 leave Etat unset.
            Select Case objObjetEntity.ObjType
                Case Constantes.Ged.TypeObjet.FICHIER
                    Select Case .GetDecimal(18)
                        Case 0 : objObjetEntity.Etat = "Actif"
                        Case 1 : objObjetEntity.Etat = "Semi-Actif"
                        Case 2 : objObjetEntity.Etat = "Inactif"
                        Case 3 : objObjetEntity.Etat = "Détruit"
                        Case 4 : objObjetEntity.Etat = "Versé"
                    End Select
                    If Not .IsDBNull(19) Then objObjetEntity.DateDocument = .GetDateTime(19)

                Case Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE
                    Select Case .GetDecimal(18)
                        Case 0 : objObjetEntity.Etat = "Actif"
                        Case 1 : objObjetEntity.Etat = "Semi-Actif"
                        Case 2 : objObjetEntity.Etat = "Inactif"
                        Case 3 : objObjetEntity.Etat = "Détruit"
                        Case 4 : objObjetEntity.Etat = "Versé"
                    End Select

                    ' 1 gives 'Secondaire' and 2 gives 'Principal'; NULL gives an empty string,
                    ' and any other value leaves the property unset.
                    If Not .IsDBNull(19) Then
                        Select Case .GetDecimal(19)
                            Case 1 : objObjetEntity.Exemplaire = "Secondaire"
                            Case 2 : objObjetEntity.Exemplaire = "Principal"
                        End Select
                    Else : objObjetEntity.Exemplaire = ""
                    End If

                    If Not .IsDBNull(20) Then objObjetEntity.DateOuverture = .GetDateTime(20)
                    If Not .IsDBNull(21) Then objObjetEntity.DateFermeture = .GetDateTime(21)
                    If Not .IsDBNull(22) Then objObjetEntity.DescriptionLocalisation = BaseDAL.EncodeString(.GetString(22))
                    If Not .IsDBNull(23) Then objObjetEntity.Local = BaseDAL.EncodeString(.GetString(23))
                    If Not .IsDBNull(24) Then objObjetEntity.Rangee = BaseDAL.EncodeString(.GetString(24))
                    If Not .IsDBNull(25) Then objObjetEntity.Etagere = BaseDAL.EncodeString(.GetString(25))
                    If Not .IsDBNull(26) Then objObjetEntity.Tablette = BaseDAL.EncodeString(.GetString(26))
                    If Not .IsDBNull(27) Then objObjetEntity.Classeur = BaseDAL.EncodeString(.GetString(27))
                    If Not .IsDBNull(28) Then objObjetEntity.Tiroir = BaseDAL.EncodeString(.GetString(28))
                    If Not .IsDBNull(29) Then objObjetEntity.Boite = BaseDAL.EncodeString(.GetString(29))
                    If Not .IsDBNull(30) Then objObjetEntity.MicroFilm = BaseDAL.EncodeString(.GetString(30))
                    If Not .IsDBNull(31) Then objObjetEntity.Disposition = BaseDAL.EncodeString(.GetString(31))
                    If Not .IsDBNull(32) Then objObjetEntity.Reference = BaseDAL.EncodeString(.GetString(32))
                    If Not .IsDBNull(33) Then objObjetEntity.Depot = BaseDAL.EncodeString(.GetString(33))
                    If Not .IsDBNull(34) Then objObjetEntity.NoContenant = BaseDAL.EncodeString(.GetString(34))
                    If Not .IsDBNull(35) Then objObjetEntity.DescriptionContenant = BaseDAL.EncodeString(.GetString(35))

                Case Constantes.Ged.TypeObjet.EMAIL
                    If Not .IsDBNull(18) Then objObjetEntity.From_ = BaseDAL.EncodeString(.GetString(18))
                    If Not .IsDBNull(19) Then objObjetEntity.Message = .GetString(19)  'Pas besoin d'Encoder!
                    ' The delivered date takes precedence; the posted date is used only when no
                    ' delivered date is stored.
                    If Not .IsDBNull(20) Then
                        objObjetEntity.DateEmail = .GetDateTime(20)
                    ElseIf Not .IsDBNull(21) Then
                        objObjetEntity.DateEmail = .GetDateTime(21)
                    End If

            End Select

        End With

        'Chagement de fonctionnement : getvolume du document physique de son parent. 
        'les objets ici sont forcement des documents ou fichiers. Donc le volume est celui du dossier physique (donc du parent)
        'c'est une optimisation pour le rapport bordereau
        If objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE Then
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.ObjId, oSession).Volume
        ElseIf objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE Then
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.ObjIdParent, oSession).Volume
        Else
            ' Here other types get 0, not the Long.MinValue used in CreateObjetsFromDataReader.
            objObjetEntity.Volume = 0
        End If

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Builds one statistics line: the répondant text, the convention code, and NbrObjets from a
    ''' count query run for that exact répondant value with the same date bounds as the list.
    ''' </summary>
    Private Function CreateStatsRepondantFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal idConvention As Long, ByVal ucDateReceptionDe As Date, ByVal ucDateReceptionA As Date) As ObjetsReportEntity
        Dim objStatsRepondantEntity As New ObjetsReportEntity

        With objReader
            objStatsRepondantEntity.OSession = oSession
            If Not .IsDBNull(0) Then objStatsRepondantEntity.Repondant = BaseDAL.EncodeString(.GetString(0)) Else objStatsRepondantEntity.Repondant = ""
            If Not .IsDBNull(1) Then objStatsRepondantEntity.Convention = BaseDAL.EncodeString(.GetString(1))
            objStatsRepondantEntity.NbrObjets = GetNbrObjets(idConvention, objStatsRepondantEntity.Repondant, ucDateReceptionDe, ucDateReceptionA)

        End With

        Return objStatsRepondantEntity
    End Function

    ''' <summary>
    ''' Copies the convention code, the unit code and description, and the five per-type counts of
    ''' one SQLFETCHSTATSELIMINATION row. COUNT(*) yields an int, which GetInt32 reads. Column 3 is
    ''' read through GetValue and converted by VB on assignment.
    ''' </summary>
    Private Function CreateStatsEliminationFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader) As ObjetsReportEntity
        Dim objStatsEliminationEntity As New ObjetsReportEntity

        With objReader
            objStatsEliminationEntity.OSession = oSession
            If Not .IsDBNull(0) Then objStatsEliminationEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objStatsEliminationEntity.UACode = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objStatsEliminationEntity.UADescription = BaseDAL.EncodeString(.GetString(2))
            '2 == fichier
            If Not .IsDBNull(3) Then objStatsEliminationEntity.NbrObjetsType2 = .GetValue(3)
            '7 == document physique
            If Not .IsDBNull(4) Then objStatsEliminationEntity.NbrObjetsType7 = .GetInt32(4)
            '8 == dossier physique
            If Not .IsDBNull(5) Then objStatsEliminationEntity.NbrObjetsType8 = .GetInt32(5)
            '11 == e-mail
            If Not .IsDBNull(6) Then objStatsEliminationEntity.NbrObjetsType11 = .GetInt32(6)
            If Not .IsDBNull(7) Then objStatsEliminationEntity.NbrObjetsType13 = .GetInt32(7)

        End With

        Return objStatsEliminationEntity
    End Function

    ''' <summary>
    ''' Maps one GetReferencesObjet row without any further lookup; ObjId and ID hold the two ends
    ''' of the reference.
    ''' </summary>
    Private Function CreateReferencesObjetFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity

        With objReader
            objObjetEntity.OSession = oSession
            If Not .IsDBNull(0) Then objObjetEntity.ObjId = .GetInt64(0)
            If Not .IsDBNull(1) Then objObjetEntity.ID = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(2))
            If Not .IsDBNull(3) Then objObjetEntity.Titre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.description = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetEntity.IDParent = .GetInt64(5)
        End With

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one SQLFETCHFICHES row. The type decides the classification title and the unit: FICHIER
    ''' uses its own (columns 9, 12 and 13), DOCUMENT_PHYSIQUE its parent's (11, 14 and 15), and
    ''' other types get neither. Columns 21 to 24 describe the linked follow-up, from which
    ''' TaskNumber is derived.
    ''' </summary>
    Private Function CreateFichesTransmissionFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity
        ' Holds the follow-up's TASK_NUMBER (column 23) until TaskNumber is chosen; it stays 0
        ' when the column is NULL.
        Dim idTacheParent As Long = 0

        With objReader
            objObjetEntity.OSession = oSession
            If Not .IsDBNull(0) Then objObjetEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objObjetEntity.ObjId = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.DateCreation = .GetDateTime(2)
            If Not .IsDBNull(3) Then objObjetEntity.ObjTitre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.ObjDescription = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(5))

            If Not .IsDBNull(6) Then
                Dim exemplaire As Decimal = .GetDecimal(6)
                If exemplaire = ExemplaireTypes.SECONDAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "S"
                ElseIf exemplaire = ExemplaireTypes.PRIMAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "P"
                End If
            Else
                objObjetEntity.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(7) Then objObjetEntity.ObjSequence = " " + BaseDAL.EncodeString(.GetString(7))

            Select Case objObjetEntity.ObjType
                Case Constantes.Ged.TypeObjet.FICHIER
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(9) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(9))
                    If Not .IsDBNull(12) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(12))
                    If Not .IsDBNull(13) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(13))
                Case Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE
                    If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(11) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(11))
                    If Not .IsDBNull(14) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(14))
                    If Not .IsDBNull(15) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(15))
            End Select

            If Not .IsDBNull(16) Then objObjetEntity.MetaId = .GetInt64(16)
            If Not .IsDBNull(17) Then objObjetEntity.MetaTitre = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objObjetEntity.MetaValeure = BaseDAL.EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then objObjetEntity.IDParent = .GetInt64(19)
            If Not .IsDBNull(20) Then objObjetEntity.DateDocument = .GetDateTime(20)

            If Not .IsDBNull(21) Then objObjetEntity.IdTache = .GetInt64(21)
            If Not .IsDBNull(22) Then objObjetEntity.IdTacheParent = .GetInt64(22)
            If Not .IsDBNull(23) Then idTacheParent = .GetInt64(23)
            If Not .IsDBNull(24) Then objObjetEntity.RangTache = Convert.ToInt32(.GetDecimal(24))

            ' A follow-up whose IDParent is 0 or NULL shows its TASK_NUMBER; any other shows its
            ' RANK. For example, IDParent 0 with TASK_NUMBER 17 gives 17, and IDParent 88 with
            ' RANK 2 gives 2.
            If objObjetEntity.IdTacheParent = 0 Then
                objObjetEntity.TaskNumber = idTacheParent
            Else
                objObjetEntity.TaskNumber = objObjetEntity.RangTache
            End If

            objObjetEntity.TaskNumberActivate = taskNumberActivate

        End With

        'Gets the Document Physique's Volume
        If objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE Then
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.ObjId, oSession).Volume
        ElseIf objObjetEntity.ObjType = Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE Then
            ' Repeated for every row, so an object with several metadata rows triggers the lookup
            ' each time.
            objObjetEntity.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetEntity.IDParent, oSession).Volume
        Else
            objObjetEntity.Volume = Long.MinValue
        End If


        'Reinitializes all the other attibutes.
        objObjetEntity.Repondant = String.Empty
        objObjetEntity.TitreMeta = String.Empty
        objObjetEntity.Organisme = String.Empty
        objObjetEntity.Provenance = String.Empty
        objObjetEntity.DossierBSM = String.Empty
        objObjetEntity.SyGID_SC = String.Empty
        objObjetEntity.NomAuteurOrganisme = String.Empty
        objObjetEntity.NomCopieConformeOrganisme = String.Empty
        objObjetEntity.Destinataire = String.Empty

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one row of the per-command union (31 columns, the same in all three branches). Each
    ''' metadata value has its own column, so Repondant, DateReception, DossierBSM, and the author,
    ''' copy and recipient fields are filled directly, along with the command and action ids, task
    ''' number, rank and dates from columns 19 to 30.
    ''' </summary>
    Private Function CreateFichesTransmissionFromDataReaderParCommande(ByRef objReader As SqlClient.SqlDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity

        With objReader
            If Not .IsDBNull(0) Then objObjetEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objObjetEntity.ObjId = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.DateCreation = .GetDateTime(2)
            If Not .IsDBNull(3) Then objObjetEntity.ObjTitre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.ObjDescription = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(5))

            If Not .IsDBNull(6) Then
                Dim exemplaire As Decimal = .GetDecimal(6)
                If exemplaire = ExemplaireTypes.SECONDAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "S"
                ElseIf exemplaire = ExemplaireTypes.PRIMAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "P"
                End If
            Else
                objObjetEntity.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(7) Then objObjetEntity.ObjSequence = " " + BaseDAL.EncodeString(.GetString(7))

            ' The full code is computed from the object's own id for every type, instead of the
            ' per-type choice made in the other mappers.
            If Not .IsDBNull(1) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
            If Not .IsDBNull(9) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(11))

            If Not .IsDBNull(12) Then objObjetEntity.Repondant = BaseDAL.EncodeString(.GetString(12))
            ' The reception date is stored as text and converted with CDate in the current
            ' culture. Text that does not parse throws, and GetFicheTransmissionParCommande
            ' reports it as a DALException.
            If Not .IsDBNull(13) Then objObjetEntity.DateReception = CDate(BaseDAL.EncodeString(.GetString(13)))
            If Not .IsDBNull(14) Then objObjetEntity.DossierBSM = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objObjetEntity.NomAuteurOrganisme = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then objObjetEntity.NomCopieConformeOrganisme = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objObjetEntity.Destinataire = BaseDAL.EncodeString(.GetString(17))


            'TACHE
            If Not .IsDBNull(18) Then objObjetEntity.IDParent = .GetInt64(18)

            ' Columns 19 (COMMANDE_O_ID) and 20 (ACTION_O_ID); the action id is left unset for a
            ' command without actions.
            If Not .IsDBNull(19) Then objObjetEntity.IdTacheCommande = .GetInt64(19)
            If Not .IsDBNull(20) Then objObjetEntity.IdTacheAction = .GetInt64(20)
            ' Always the follow-up's TASK_NUMBER, without the IDParent rule of the other mappers,
            ' because this query keeps only follow-ups whose IDPARENT is 0.
            If Not .IsDBNull(21) Then objObjetEntity.TaskNumber = .GetInt64(21)
            If Not .IsDBNull(22) Then objObjetEntity.IdTache = .GetInt64(22)
            ' Column 23 is the command's RANK.
            If Not .IsDBNull(23) Then objObjetEntity.TaskNumberCommande = Convert.ToInt32(.GetDecimal(23))
            ' The command's due date and postponement date are kept as separate properties here
            ' rather than merged.
            If Not .IsDBNull(25) Then objObjetEntity.DueDate = .GetDateTime(25)
            If Not .IsDBNull(26) Then objObjetEntity.PostPonementDate = .GetDateTime(26)

            If Not .IsDBNull(27) Then objObjetEntity.DateDocument = .GetDateTime(27)

            'INFORMATIONS DE LA COMMANDE
            If Not .IsDBNull(28) Then objObjetEntity.TitreTache = BaseDAL.EncodeString(.GetString(28))
            If Not .IsDBNull(29) Then objObjetEntity.RemarquesTache = BaseDAL.EncodeString(.GetString(29))
            If Not .IsDBNull(30) Then objObjetEntity.TitreAction = BaseDAL.EncodeString(.GetString(30))

            objObjetEntity.TaskNumberActivate = taskNumberActivate
        End With

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one SQLFETCSOMMCORR row, or returns Nothing to drop it. It first checks task status
    ''' through Task.GetTaskSimple. It then maps the task, assignee, reference document,
    ''' classification and metadata, and derives TaskNumber and IdTacheTri. Finally it drops the row
    ''' when its CCC flag is set.
    ''' </summary>
    Private Function CreateSommaireCorrespondanceFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity

        With objReader
            objObjetEntity.OSession = oSession
            If Not .IsDBNull(0) Then objObjetEntity.Convention = BaseDAL.EncodeString(.GetString(0))

            ' TACHE SUIVI
            If Not .IsDBNull(1) Then objObjetEntity.IdTacheSuivi = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.TitreSuivi = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objObjetEntity.DescriptionSuivi = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objObjetEntity.IdTacheParent = .GetInt64(4)

            Dim tacheDtl As Task
            ' The row is dropped when the follow-up or the detail task's parent is Completed or
            ' Cancelled. These checks come before the rest of the mapping.
            If objObjetEntity.IdTacheSuivi > 0 Then
                ' One lookup per row, so a follow-up spread over many rows is loaded again for
                ' each of them.
                tacheDtl = Task.GetTaskSimple(objObjetEntity.IdTacheSuivi, Session)
                If tacheDtl.Status = Task.StatusType.Completed OrElse tacheDtl.Status = Task.StatusType.Cancelled Then
                    Return Nothing
                End If
            End If

            Dim tacheSuivi As Task
            If objObjetEntity.IdTacheParent > 0 Then
                ' A parent of 0 or NULL skips this lookup entirely.
                tacheSuivi = Task.GetTaskSimple(objObjetEntity.IdTacheParent, Session)
                If tacheSuivi.Status = Task.StatusType.Completed OrElse tacheSuivi.Status = Task.StatusType.Cancelled Then
                    Return Nothing
                End If
            End If

            ' TACHE COMMANDE
            If Not .IsDBNull(5) Then objObjetEntity.TitreTache = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then
                objObjetEntity.DescriptionTache = BaseDAL.EncodeString(.GetString(6))
                ' Descriptions over 300 characters keep their first 300 and get ' ...' appended,
                ' so 450 characters become 304.
                If objObjetEntity.DescriptionTache.Length > 300 Then
                    objObjetEntity.DescriptionTache = objObjetEntity.DescriptionTache.Substring(0, 300) + " ..."
                End If
            End If
            If Not .IsDBNull(7) Then objObjetEntity.IdTache = .GetInt64(7)
            If Not .IsDBNull(8) Then objObjetEntity.RangTache = Convert.ToInt32(.GetDecimal(8))
            If Not .IsDBNull(9) Then objObjetEntity.IdTypeTache = .GetInt64(9)
            If Not .IsDBNull(10) Then objObjetEntity.IdAuteur = .GetInt64(10)
            If Not .IsDBNull(11) Then objObjetEntity.DateTransmission = .GetDateTime(11)
            ' The postponement date (column 42) takes precedence; the original due date (column
            ' 12) is used only when no postponement is stored.
            If Not .IsDBNull(42) Then objObjetEntity.DateEcheanceRef = .GetDateTime(42) _
            Else If Not .IsDBNull(12) Then objObjetEntity.DateEcheanceRef = .GetDateTime(12)
            If Not .IsDBNull(13) Then objObjetEntity.DateCompletee = .GetDateTime(13)
            If Not .IsDBNull(14) Then objObjetEntity.RemarquesTache = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objObjetEntity.TypeTache = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then objObjetEntity.LLevel = Convert.ToInt32(.GetDecimal(16))

            ' Columns 17 to 21 come from the WOFL_TASKASSIGNEDTO join, so each assignee of a task
            ' produces its own entity. IdTacheA receives that assignee's PGDOC_PROFILE.ID.
            If Not .IsDBNull(17) Then objObjetEntity.CC = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objObjetEntity.IdTacheA = .GetInt64(18)
            If Not .IsDBNull(19) Then objObjetEntity.NomA = BaseDAL.EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then objObjetEntity.PrenomA = BaseDAL.EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then objObjetEntity.FonctionA = BaseDAL.EncodeString(.GetString(21))

            ' DOCUMENT
            If Not .IsDBNull(22) Then objObjetEntity.ObjId = .GetInt64(22)
            If Not .IsDBNull(23) Then objObjetEntity.IDParent = .GetInt64(23)
            ' The FICHIER document date (column 24) is set first, and the SYGID_DOCUMENTPHYSIQUE
            ' date (column 34) overwrites it when present.
            If Not .IsDBNull(24) Then objObjetEntity.DateDocument = .GetDateTime(24)
            If Not .IsDBNull(34) Then objObjetEntity.DateDocument = .GetDateTime(34)
            If Not .IsDBNull(25) Then objObjetEntity.ObjTitre = BaseDAL.EncodeString(.GetString(25))
            If Not .IsDBNull(26) Then objObjetEntity.ObjDescription = BaseDAL.EncodeString(.GetString(26))
            If Not .IsDBNull(27) Then objObjetEntity.ObjType = Convert.ToInt64(.GetDecimal(27))
            If Not .IsDBNull(31) Then objObjetEntity.ObjSequence = " " + BaseDAL.EncodeString(.GetString(31))

            ' The listed types, including the literal values 3, 5 and 13, take the reference
            ' object's own unit and classification (columns 28, 29, 32 and 33). DOCUMENT_PHYSIQUE
            ' takes its parent's unit (35, 36), a code computed from its own id, and the parent's
            ' classification title (38).
            Select Case objObjetEntity.ObjType
                Case Constantes.Ged.TypeObjet.FICHIER, 3, 5, Constantes.Ged.TypeObjet.DOSSIER_PHYSIQUE, Constantes.Ged.TypeObjet.EMAIL, 13
                    If Not .IsDBNull(28) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(28))
                    If Not .IsDBNull(29) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(29))
                    If Not .IsDBNull(32) Then objObjetEntity.ObjCodeClass = BaseDAL.EncodeString(.GetString(32))
                    If Not .IsDBNull(33) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(33))
                Case Constantes.Ged.TypeObjet.DOCUMENT_PHYSIQUE
                    If Not .IsDBNull(35) Then objObjetEntity.ObjUA = BaseDAL.EncodeString(.GetString(35))
                    If Not .IsDBNull(36) Then objObjetEntity.ObjUATitre = BaseDAL.EncodeString(.GetString(36))
                    If Not .IsDBNull(22) Then objObjetEntity.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetEntity.ObjId)
                    If Not .IsDBNull(38) Then objObjetEntity.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(38))
            End Select

            ' Same S/P labelling as in the other mappers, taken from the reference object's
            ' CALENDRIER.EXEMPLAIRE.
            If Not .IsDBNull(30) Then
                Dim exemplaireCode As Decimal = .GetDecimal(30)

                If exemplaireCode = ExemplaireTypes.SECONDAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "S"
                ElseIf exemplaireCode = ExemplaireTypes.PRIMAIRE Then
                    objObjetEntity.ObjTypeExemplaire = "P"
                End If
            Else
                objObjetEntity.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(39) Then objObjetEntity.MetaId = .GetInt64(39)
            If Not .IsDBNull(40) Then objObjetEntity.MetaTitre = BaseDAL.EncodeString(.GetString(40))
            If Not .IsDBNull(41) Then objObjetEntity.MetaValeure = BaseDAL.EncodeString(.GetString(41))


            'TACHE ACTION
            Dim idTacheAction As Long = 0
            ' Column 43 is the task's TASK_NUMBER; it becomes TaskNumber when the detail task has
            ' no parent.
            If Not .IsDBNull(43) Then idTacheAction = .GetInt64(43)

            Dim isFiltered As Boolean
            ' Column 44, WOFL_TASKASSIGNEDTO.CCC, is turned into a Boolean by
            ' MssqlCommun.SetBooleanFromChar; NULL leaves isFiltered False.
            If Not .IsDBNull(44) Then
                isFiltered = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(44)))
            End If

            ' Same rule as for the fiche de transmission: IdTacheParent 0 selects the TASK_NUMBER,
            ' and anything else selects the task's RANK.
            If objObjetEntity.IdTacheParent = 0 Then
                objObjetEntity.TaskNumber = idTacheAction
            Else
                objObjetEntity.TaskNumber = objObjetEntity.RangTache
            End If

            objObjetEntity.TaskNumberActivate = taskNumberActivate

            'Remplissage de l'attribut IdTâcheTri qui identifie les items pour le tri
            If objObjetEntity.LLevel = 3 Then
                ' Level 3 rows use the parent's id as their sort key, and other levels use their
                ' own. For example, a level-3 task 71 with parent 70 gets IdTacheTri 70.
                objObjetEntity.IdTacheTri = objObjetEntity.IdTacheParent
            Else
                objObjetEntity.IdTacheTri = objObjetEntity.IdTache
            End If

            'Reinitializes all the other attibutes.
            objObjetEntity.Repondant = String.Empty
            objObjetEntity.TitreMeta = String.Empty
            objObjetEntity.Organisme = String.Empty
            objObjetEntity.Provenance = String.Empty
            objObjetEntity.DossierBSM = String.Empty
            objObjetEntity.SyGID_SC = String.Empty
            objObjetEntity.NomAuteurOrganisme = String.Empty
            objObjetEntity.NomCopieConformeOrganisme = String.Empty
            objObjetEntity.Destinataire = String.Empty

            ' Tested last, after all mapping, so a filtered row still costs its two status
            ' lookups.
            If isFiltered Then Return Nothing

        End With

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one row of the non-EVDAVEL layout. Command values are set first and action values
    ''' overwrite them when present.
    ''' </summary>
    Private Function CreateTableauSommaireCorrespondanceFromDataReader(ByRef objReader As SqlClient.SqlDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity

        With objReader
            ' Texts here are trimmed as well as encoded, which the non-table mappers do not do.
            If Not .IsDBNull(0) Then objObjetEntity.Convention = Trim(BaseDAL.EncodeString(.GetString(0)))
            ' IdTache holds the follow-up's id (OBJ_SUIVI.ID), which also becomes the prefix of
            ' SyGID_SC below.
            If Not .IsDBNull(1) Then objObjetEntity.IdTache = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.SyGID_SC = Trim(BaseDAL.EncodeString(.GetString(2)))
            If Not .IsDBNull(3) Then objObjetEntity.Destinataire = Trim(BaseDAL.EncodeString(.GetString(3)))
            If Not .IsDBNull(4) Then objObjetEntity.NomAuteurOrganisme = Trim(BaseDAL.EncodeString(.GetString(4)))
            If Not .IsDBNull(5) Then objObjetEntity.ObjTitre = Trim(BaseDAL.EncodeString(.GetString(5)))
            If Not .IsDBNull(6) Then objObjetEntity.TitreSuivi = Trim(BaseDAL.EncodeString(.GetString(6)))
            If Not .IsDBNull(7) Then objObjetEntity.TitreTache = Trim(BaseDAL.EncodeString(.GetString(7)))
            If Not .IsDBNull(8) Then objObjetEntity.DateTransmission = .GetDateTime(8)
            ' Command due date: postponement (column 21) if present, otherwise DUEDATE (column 9).
            If Not .IsDBNull(21) Then objObjetEntity.DueDate = .GetDateTime(21) _
            Else If Not .IsDBNull(9) Then objObjetEntity.DueDate = .GetDateTime(9)
            If Not .IsDBNull(10) Then objObjetEntity.DateCompletee = .GetDateTime(10)
            Dim idTacheAction As Long = 0
            If Not .IsDBNull(11) Then idTacheAction = .GetInt64(11)
            If Not .IsDBNull(12) Then objObjetEntity.RangTache = Convert.ToInt32(.GetDecimal(12))
            If Not .IsDBNull(13) Then objObjetEntity.IdTacheParent = .GetInt64(13)
            If Not .IsDBNull(14) Then objObjetEntity.TitreAction = BaseDAL.EncodeString(.GetString(14))
            ' OBJ_COMM.ID is the key that GetTableauSommaireCorrespondance compares between
            ' consecutive rows.
            If Not .IsDBNull(15) Then objObjetEntity.IdTacheCommande = .GetInt64(15)
            ' Action dates count only when they are non-NULL and later than Date.MinValue; a row
            ' without an action keeps the command's dates.
            If Not .IsDBNull(16) AndAlso .GetDateTime(16) > Date.MinValue Then objObjetEntity.DateTransmission = .GetDateTime(16)
            ' Final DueDate order: action postponement (22), then action due date (17), then
            ' command postponement (21), then command due date (9).
            If Not .IsDBNull(22) AndAlso .GetDateTime(22) > Date.MinValue Then objObjetEntity.DueDate = .GetDateTime(22) _
            Else If Not .IsDBNull(17) AndAlso .GetDateTime(17) > Date.MinValue Then objObjetEntity.DueDate = .GetDateTime(17)
            If Not .IsDBNull(18) AndAlso .GetDateTime(18) > Date.MinValue Then objObjetEntity.DateCompletee = .GetDateTime(18)
            If Not .IsDBNull(19) Then objObjetEntity.RangCommande = Convert.ToInt32(.GetDecimal(19))
            If Not .IsDBNull(20) Then objObjetEntity.RangAction = Convert.ToInt32(.GetDecimal(20))

            ' Follow-up IDPARENT 0 gives TASK_NUMBER (column 11); any other value gives RANK
            ' (column 12).
            If objObjetEntity.IdTacheParent = 0 Then
                objObjetEntity.TaskNumber = idTacheAction
            Else
                objObjetEntity.TaskNumber = objObjetEntity.RangTache
            End If

            objObjetEntity.TaskNumberActivate = taskNumberActivate

            ' In VB, comparing a String with Nothing is True both for Nothing and for an empty
            ' string, so either gives the bare id. IdTache 1234 with SyGID_SC 'ABC' gives
            ' '1234-ABC'.
            If objObjetEntity.SyGID_SC = Nothing Then
                objObjetEntity.SyGID_SC = objObjetEntity.IdTache.ToString
            Else
                objObjetEntity.SyGID_SC = objObjetEntity.IdTache & "-" & objObjetEntity.SyGID_SC
            End If

        End With

        Return objObjetEntity
    End Function

    ''' <summary>
    ''' Maps one EVDAVEL row. It reads the same columns as the other layout except 3 and 4. Instead,
    ''' it derives Destinataire and NomAuteurOrganisme for each action: the recipients from the
    ''' action task's assignees, and the author from TASK_ACTION.AUTHORID and AUTHORUSERFCTID, using
    ''' Task and UserData lookups on Session.
    ''' </summary>
    Private Function CreateTableauSommaireCorrespondanceFromDataReaderEVDAVEL(ByRef objReader As SqlClient.SqlDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        Dim objObjetEntity As New ObjetsReportEntity

        With objReader
            If Not .IsDBNull(0) Then objObjetEntity.Convention = Trim(BaseDAL.EncodeString(.GetString(0)))
            If Not .IsDBNull(1) Then objObjetEntity.IdTache = .GetInt64(1)
            If Not .IsDBNull(2) Then objObjetEntity.SyGID_SC = Trim(BaseDAL.EncodeString(.GetString(2)))
            If Not .IsDBNull(5) Then objObjetEntity.ObjTitre = Trim(BaseDAL.EncodeString(.GetString(5)))
            If Not .IsDBNull(6) Then objObjetEntity.TitreSuivi = Trim(BaseDAL.EncodeString(.GetString(6)))
            If Not .IsDBNull(7) Then objObjetEntity.TitreTache = Trim(BaseDAL.EncodeString(.GetString(7)))
            If Not .IsDBNull(8) Then objObjetEntity.DateTransmission = .GetDateTime(8)
            If Not .IsDBNull(21) Then objObjetEntity.DueDate = .GetDateTime(21) _
            Else If Not .IsDBNull(9) Then objObjetEntity.DueDate = .GetDateTime(9)
            If Not .IsDBNull(10) Then objObjetEntity.DateCompletee = .GetDateTime(10)
            Dim idTacheAction As Long = 0
            If Not .IsDBNull(11) Then idTacheAction = .GetInt64(11)
            If Not .IsDBNull(12) Then objObjetEntity.RangTache = Convert.ToInt32(.GetDecimal(12))
            If Not .IsDBNull(13) Then objObjetEntity.IdTacheParent = .GetInt64(13)
            If Not .IsDBNull(14) Then objObjetEntity.TitreAction = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objObjetEntity.IdTacheCommande = .GetInt64(15)
            If Not .IsDBNull(16) AndAlso .GetDateTime(16) > Date.MinValue Then objObjetEntity.DateTransmission = .GetDateTime(16)
            If Not .IsDBNull(22) AndAlso .GetDateTime(22) > Date.MinValue Then objObjetEntity.DueDate = .GetDateTime(22) _
            Else If Not .IsDBNull(17) AndAlso .GetDateTime(17) > Date.MinValue Then objObjetEntity.DueDate = .GetDateTime(17)
            If Not .IsDBNull(18) AndAlso .GetDateTime(18) > Date.MinValue Then objObjetEntity.DateCompletee = .GetDateTime(18)
            If Not .IsDBNull(19) Then objObjetEntity.RangCommande = Convert.ToInt32(.GetDecimal(19))
            If Not .IsDBNull(20) Then objObjetEntity.RangAction = Convert.ToInt32(.GetDecimal(20))
            ' Column 24 is the action task's AUTHORID. It is NULL when there is no action or when
            ' the action task has status 4, and the author lookup below is then skipped.
            If Not .IsDBNull(24) Then objObjetEntity.IdAuteur = .GetInt64(24)

            If objObjetEntity.IdTacheParent = 0 Then
                objObjetEntity.TaskNumber = idTacheAction
            Else
                objObjetEntity.TaskNumber = objObjetEntity.RangTache
            End If

            objObjetEntity.TaskNumberActivate = taskNumberActivate

            If objObjetEntity.SyGID_SC = Nothing Then
                objObjetEntity.SyGID_SC = objObjetEntity.IdTache.ToString
            Else
                objObjetEntity.SyGID_SC = objObjetEntity.IdTache & "-" & objObjetEntity.SyGID_SC
            End If

            'Début : Modification mises en évidence titrage
            'Récupère la liste de destinataire
            'Récupère l'auteur (le dernier du groupe de tâche)
            Dim idTacheDtlDest As Long
            ' Column 23 is OBJ_ACTION.ID. A row without an action keeps 0 and gets neither
            ' recipients nor author, so Destinataire and NomAuteurOrganisme stay unset.
            If Not .IsDBNull(23) Then idTacheDtlDest = .GetInt64(23)
            Dim idAuteurOrg As Long
            If Not .IsDBNull(25) Then idAuteurOrg = .GetInt64(25)

            If idTacheDtlDest > 0 Then
                Dim arrayDest As SortableBindingList(Of TaskAssignedTo) = Task.GetAssignedToList(idTacheDtlDest, Session, True, False)
                Dim destList As New StringBuilder

                ' Each name is written with a leading ', ', and the first two characters are
                ' removed after the loop, so names A and B give ', A, B' and then 'A, B'.
                If arrayDest.Count > 0 Then
                    For Each taskAssigned As TaskAssignedTo In arrayDest
                        destList.Append(", " + taskAssigned.FullName)
                    Next
                    destList.Remove(0, 2)
                End If

                ' No assignees gives the text 'N/A' rather than an empty string.
                If destList.Length = 0 Then
                    destList.Append("N/A")
                End If

                objObjetEntity.Destinataire = destList.ToString()

                'Traite l'auteur
                If objObjetEntity.IdAuteur > 0 Then
                    Dim auteur As UserData
                    ' Runs only for a positive AUTHORID; the function id read from column 25 is
                    ' passed along with it.
                    auteur = UserData.GetUser(Session, String.Empty, objObjetEntity.IdAuteur, idAuteurOrg, False, True)

                    If auteur IsNot Nothing Then
                        'Vérifie si le numéro d'organisme public existe 
                        If idAuteurOrg > 0 Then
                            ' With a function id the text becomes 'Nom - FunctionTitle'. Without
                            ' one nothing is set here, and only the unit code below may be added.
                            objObjetEntity.NomAuteurOrganisme = auteur.Nom & " - " & auteur.FunctionTitle
                        End If

                        If Not String.IsNullOrEmpty(auteur.UnitAdminCode) Then
                            ' The unit code is appended in parentheses, so 'Nom - Title' becomes
                            ' 'Nom - Title (UA1)', and with no function id the result is ' (UA1)'
                            ' alone.
                            objObjetEntity.NomAuteurOrganisme += " (" & auteur.UnitAdminCode & ")"
                        End If
                    End If
                End If
            End If
            'Fin : Modification mises en évidence titrage
        End With

        Return objObjetEntity
    End Function
#End Region

End Class
