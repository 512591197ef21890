' Holds the Oracle SQL text that this partial class uses to pull report data for one convention:
' slip and summary lists of objects, per-respondent counts, elimination statistics per
' administrative unit, follow-up sheets for documents, files and emails, and a correspondence
' summary built from workflow tasks. Most statements take the convention id as the named bind
' variable :IdConvention and drop objects whose SUPPRIME column is 'O'. Several are fragments that
' only become a full statement when joined with another constant or further text. Outer joins to
' metadata, tasks and assignees return one row per matching combination, so one object can span
' several result rows. The row reader must fold those rows back together.
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types


Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DTO
Imports GALMEZA.Weldarex.AlroTo.Commun.DTO
Imports GALMEZA.Weldarex.AlroTo.Commun.Impression
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Ged.Oracle.Facades

Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.DAL


Partial Public Class OracleObjetsReportEntityDAL
       Inherits OracleObjetDAL
       Implements IObjetsReportEntityDAL


       'Début - traitement pour Impression par répondant
       Private m_nbreEtiquette As Integer
       'Fin - traitement pour Impression par répondant

       'Dans les bordereaux on ne montre aucun objet qui est supprimé 
       'Les bordereaux comprennent aussi les assemblages et les fichiers 


       '****************************************************************************
#Region "Variables Privées"
       '****************************************************************************

       Private Const SQLFETCHOBJETS As String = _
           " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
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
           "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " & _
           "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & _
           "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
           "        LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.IDPARENT = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE" & _
           "        LEFT OUTER JOIN CONFIDENTIALITY On Objet.idconfidentiality = CONFIDENTIALITY.idconfidentiality" & _
           "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " & _
           "      (GED_INSTANCEMETADONNEE.TITRE in ('Nom', 'Prénom', 'Titre_de_fonction', 'Organisme', 'Adresse', 'Ville', 'Province', 'Code_postal', 'Téléphone', 'Télécopieur', 'Courriel', 'Date_réception', 'Langue', 'Langue_de_correspondance', 'Date_du_Document', 'Document_joint', 'Pays', 'Poste') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Appellation%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Répondant%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Index_Spécialisé%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_Suivi%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Provenance%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Localisation%') OR " & _
           "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_géographique%'))) "

       ''' <summary>
       ''' WHERE clause for the slip (bordereau) list, shaped to follow SQLFETCHOBJETS. That SELECT
       ''' has no WHERE of its own, and this text starts with a space and refers only to OBJET. It
       ''' keeps object types 2, 7 and 11 and skips deleted objects, which matches the class comment
       ''' that slips never show a deleted object. An object with five matching metadata rows still
       ''' yields five rows, because the filter adds no DISTINCT.
       ''' </summary>
       Private Const SQLFETCHOBJETS_Bordereau_Where As String = _
           " WHERE  OBJET.IDCONVENTION = :IdConvention AND" & _
           "        OBJET.TYPE IN (2, 7, 11) AND" & _
           "        OBJET.SUPPRIME <> 'O' "

       ''' <summary>
       ''' Same filter as the slip WHERE clause, but for the summary (résumé) list. The only
       ''' difference is that type 8 is added to the allowed object types, giving 2, 7, 8 and 11. It
       ''' is also meant to follow SQLFETCHOBJETS, so it must keep the same table names as that
       ''' SELECT. The :IdConvention bind name must match the parameter name given for it.
       ''' </summary>
       Private Const SQLFETCHOBJETS_Resume_Where As String = _
           " WHERE  OBJET.IDCONVENTION = :IdConvention AND" & _
           "        OBJET.TYPE IN (2, 7, 8, 11) AND" & _
           "        OBJET.SUPPRIME <> 'O' "

       ''' <summary>
       ''' Counts rows for one respondent value, bound as :MetaValeure, within one convention. It
       ''' mixes an ANSI inner join with comma-listed metadata aliases, and the WHERE clause
       ''' supplies the conditions for those aliases. An object is counted only if it has a metadata
       ''' row whose title starts with Répondant and equals the value, and also a Date_réception
       ''' row. The count is taken over join rows. An object with two matching Répondant titles, or
       ''' two Date_réception rows, adds 2 rather than 1. An object with no Date_réception row adds
       ''' 0.
       ''' </summary>
       Private Const SQLFETCHNBROBJETS As String = _
           " SELECT count(*) FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID," & _
           "        GED_INSTANCEMETADONNEE META1, GED_INSTANCEMETADONNEE META2 WHERE" & _
           "	OBJET.IDCONVENTION = :IdConvention AND " & _
           "        OBJET.SUPPRIME <> 'O'   AND" & _
           "        OBJET.ID = META1.IDOBJETPROPRIETAIRE AND UPPER(META1.TITRE) LIKE UPPER('Répondant%') AND" & _
           "        OBJET.ID = META2.IDOBJETPROPRIETAIRE AND UPPER(META2.TITRE) = UPPER('Date_réception') AND" & _
           "        META1.VALEURE = :MetaValeure "

       ''' <summary>
       ''' Reference listing. The SELECT returns both ends of an OBJET_REF link together with the
       ''' type, title, description and parent of an OBJET row. The conditions in this text touch
       ''' only OBJET: the convention and the deletion flag. The text ends with a trailing space, so
       ''' further AND conditions can be appended directly.
       ''' </summary>
       Private Const SQLFETCHREFERENCES As String = _
       " SELECT	OBJET_REF.ID_OBJET1, OBJET_REF.ID_OBJET2, OBJET.TYPE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.IDPARENT" & _
           " FROM	OBJET_REF, OBJET" & _
           " WHERE	OBJET.IDCONVENTION = :IdConvention AND" & _
           "        OBJET.SUPPRIME <> 'O' "

       ''' <summary>
       ''' Returns the distinct second-end ids of OBJET_REF links where that id is the principal
       ''' reference of some WOFL_TASK. The first end of the link must be a value found in
       ''' WOFL_TASK.GROUPTASK. The text stops inside the IN subquery, with no WHERE and no closing
       ''' parenthesis. It only parses once more text is appended, including a closing parenthesis.
       ''' Unlike most queries here, it has no convention or deletion filter of its own.
       ''' </summary>
       Private Const SQLFETCHIds As String = _
       "SELECT DISTINCT OBJET_REF.ID_OBJET2" & _
       " FROM   OBJET_REF, WOFL_TASK " & _
       " WHERE  WOFL_TASK.IDREFPRINCIPAL = OBJET_REF.ID_OBJET2 AND" & _
       "        OBJET_REF.ID_OBJET1 IN (SELECT DISTINCT WOFL_TASK.GROUPTASK " & _
       "								FROM   WOFL_TASK "


       ''' <summary>
       ''' SELECT part of the single-type object fetch, meant to be followed by SQLFETCHOBJET_From
       ''' and SQLFETCHOBJET_Where. It returns 18 columns: convention code, the object, its parent
       ''' object, classification codes for the object and its parent, the administrative unit, and
       ''' one metadata row. Several column names repeat (CODE, TITRE, DESCRIPTION), so a reader has
       ''' to go by position rather than by name.
       ''' </summary>
       Private Const SQLFETCHOBJET_Select As String = _
       " SELECT	CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
           "        OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE," & _
           "        CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
           "        CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
           "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
           "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE "

       ''' <summary>
       ''' FROM part matching SQLFETCHOBJET_Select. It supplies the aliases CALENDRIER2,
       ''' CODECLASSIFICATION2 and OBJETPARENT that the SELECT refers to, so the two must change
       ''' together. The metadata join here has no title filter, unlike SQLFETCHOBJETS. Every
       ''' metadata row of the object comes back, one result row per row. An object with no metadata
       ''' still appears once, with nulls in the last three columns.
       ''' </summary>
       Private Const SQLFETCHOBJET_From As String = _
           " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
           "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
           "        LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
           "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " & _
           "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & _
           "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
           "        LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID" & _
           "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) "

       ''' <summary>
       ''' WHERE part for the single-type fetch. It takes two named binds, :IdConvention and
       ''' :ObjetType, so exactly one object type is returned per execution. Deleted objects are
       ''' excluded. It starts with a leading space so it can be concatenated directly after
       ''' SQLFETCHOBJET_From.
       ''' </summary>
       Private Const SQLFETCHOBJET_Where As String = _
           " WHERE  OBJET.IDCONVENTION = :IdConvention AND" & _
           "        OBJET.TYPE = :ObjetType  AND" & _
           "        OBJET.SUPPRIME <> 'O' "

       ''' <summary>
       ''' Lists each distinct respondent value, paired with the convention code, for objects that
       ''' carry both a Répondant% metadata row and a Date_réception row. The respondent test is
       ''' case-insensitive, because both sides go through UPPER. The Date_réception test is exact
       ''' apart from case. DISTINCT collapses repeated values. Two objects with the respondent
       ''' value 'X' give a single row. The resulting values are the same ones that
       ''' SQLFETCHNBROBJETS counts against through :MetaValeure.
       ''' </summary>
       Private Const SQLFETCHSTATSREPONDANT As String = _
           " SELECT	DISTINCT META1.VALEURE AS REPONDANT, CONVENTION.CODE" & _
           " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID," & _
                  "        GED_INSTANCEMETADONNEE META1," & _
                  "        GED_INSTANCEMETADONNEE META2" & _
           " WHERE	OBJET.IDCONVENTION = :IdConvention AND" & _
                  "        OBJET.SUPPRIME <> 'O' AND" & _
                  "        OBJET.ID = META1.IDOBJETPROPRIETAIRE AND UPPER(META1.TITRE) LIKE UPPER('Répondant%') AND" & _
                  "        OBJET.ID = META2.IDOBJETPROPRIETAIRE AND UPPER(META2.TITRE) = UPPER('Date_réception') "

       ''' <summary>
       ''' Elimination statistics for each administrative unit that has at least one qualifying
       ''' object in the convention. An object qualifies when its type is 2, 7, 8, 11 or 13, its
       ''' calendar state is 0 or 1, and the primary inactive delay of its rule has code 'D'. The
       ''' WHERE tests on R and D discard the rows where those outer joins found nothing. Each
       ''' correlated subquery then counts one type for the outer unit OBJ. Type 7 is counted
       ''' differently: its calendar and unit come from the parent dossier (OBJ8), not from the
       ''' object itself. DISTINCT reduces the many outer rows per unit to one row. Four
       ''' placeholders appear, in text order :IdConvention, :IdConvention2, :IdConvention3 and
       ''' :IdConvention4, and each must receive the convention id.
       ''' </summary>
       Private Const SQLFETCHSTATSELIMINATION As String = _
           " SELECT	 DISTINCT CONVENTION.CODE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
               "        (SELECT COUNT(*) " & _
               "        FROM	OBJET INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
               "               LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & _
               "	            LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & _
               "		 WHERE	OBJET.TYPE = 2 AND OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND CALENDRIER.ETAT in (0,1) AND" & _
               "                DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType2," & _
               "        (SELECT	COUNT(*) " & _
               "        FROM	OBJET  " & _
               "		        INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
               "		        INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & _
               "		        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & _
               "		        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " & _
               "		        INNER JOIN OBJET OBJ8 ON OBJ8.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & _
               "		        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJ8.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
               "               LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & _
               "				LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & _
               "        WHERE	OBJET.IDCONVENTION = :IdConvention AND " & _
               "		        OBJET.TYPE = 7 AND " & _
               "		        OBJ8.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND " & _
               "		        CALENDRIER.ETAT in (0,1) AND " & _
               "				DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType7," & _
               "        (SELECT count(*) " & _
               "        FROM   OBJET " & _
               "               INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
               "               LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & _
               "				LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & _
               "        WHERE  OBJET.TYPE = 8 AND " & _
               "               OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND " & _
               "               CALENDRIER.ETAT in (0,1) AND " & _
               "				DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType8," & _
               "        (SELECT count(*) " & _
               "        FROM   OBJET " & _
               "               INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
               "               LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & _
               "				LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & _
               "        WHERE  OBJET.TYPE = 11 AND " & _
               "               OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND " & _
               "               CALENDRIER.ETAT in (0,1) AND " & _
               "				DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType11," & _
               "        (SELECT count(*) " & _
               "        FROM   OBJET " & _
               "               INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
               "               LEFT OUTER JOIN REGLECONSERVATION ON REGLECONSERVATION.ID = CALENDRIER.IDREGLE " & _
               "				LEFT OUTER JOIN DELAISCONSERVATION ON DELAISCONSERVATION.ID = REGLECONSERVATION.PRIMAIREDELAISINACTIF " & _
               "        WHERE  OBJET.TYPE = 13 AND " & _
               "               OBJET.IDUNITEADMINISTRATIVE = OBJ.IDUNITEADMINISTRATIVE AND " & _
               "               CALENDRIER.ETAT in (0,1) AND " & _
               "				DELAISCONSERVATION.CODE = 'D' AND REGLECONSERVATION.IDCONVENTION = OBJ.IDCONVENTION AND DELAISCONSERVATION.IDCONVENTION = OBJ.IDCONVENTION) AS nObjType13" & _
               " FROM	OBJET OBJ" & _
                       "        INNER JOIN CONVENTION ON OBJ.IDCONVENTION = CONVENTION.OBJETID" & _
                       "        INNER JOIN CALENDRIER ON OBJ.ID = CALENDRIER.IDOBJET" & _
                       "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJ.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                       "        LEFT OUTER JOIN REGLECONSERVATION R ON R.ID = CALENDRIER.IDREGLE" & _
                       "        LEFT OUTER JOIN DELAISCONSERVATION D ON D.ID = R.PRIMAIREDELAISINACTIF" & _
               " WHERE	OBJ.IDCONVENTION = :IdConvention2 AND R.IDCONVENTION = :IdConvention3 AND D.IDCONVENTION = :IdConvention4 AND" & _
                       "        OBJ.TYPE IN (2,7,8,11,13) AND" & _
                       "        CALENDRIER.ETAT in (0,1) AND" & _
                       "        D.CODE = 'D' "

       ''' <summary>
       ''' Follow-up sheet rows for objects of type 2 or 7. The object must sit at the second end of
       ''' an OBJET_REF link of TYPEREF 3. The first end of that link must be a non-deleted
       ''' follow-up object that has a WOFL_TASK, and these three inner joins drop objects without
       ''' one. The unit is read both from the object and from its parent
       ''' (SYGID_UNITEADMINISTRATIVE2). Metadata is limited to a fixed title list plus the
       ''' Destinataire% and Répondant% prefixes. An object followed by two tasks, each with three
       ''' matching metadata rows, yields six rows.
       ''' </summary>
       Private Const SQLFETCHFICHES As String = _
           " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE," & _
                  "        CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                  "        CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                  "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                  "        SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION," & _
                  "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, OBJET.IDPARENT," & _
                  "        SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT, OBJETSuivi.ID, OBJETSuivi.IDParent, TaskSuivi.TASK_NUMBER, TaskSuivi.RANK" & _
           " FROM   OBJET " & _
                  "		INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                  "        LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE" & _
                  "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                  "        LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                  "        LEFT OUTER JOIN OBJET OBJET2 ON OBJET.IDPARENT = OBJET2.ID" & _
                  "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE" & _
                  "        LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET" & _
                  "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
                  "        LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & _
                  "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID" & _
                  "        INNER JOIN OBJET_REF ON OBJET.ID = OBJET_REF.ID_OBJET2" & _
                  "        INNER JOIN OBJET OBJETSuivi ON OBJET_REF.ID_OBJET1 = OBJETSuivi.ID" & _
                  "        INNER JOIN WOFL_TASK TaskSuivi ON OBJETSuivi.ID = TaskSuivi.IDTASK" & _
                  "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND" & _
                  "        (GED_INSTANCEMETADONNEE.TITRE in ('Date_réception', 'Dossier_BSM', 'SyGID_SC', 'Nom_auteur_organisme', 'Nom_auteur_Organisme', 'Nom_copie_conforme_organisme', 'Nom_copie_conforme_Organisme') OR" & _
                  "        UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Destinataire%') OR" & _
                  "        UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Répondant%')))" & _
           " WHERE  OBJET.IDCONVENTION = :IdConvention AND" & _
                  "        OBJET.TYPE IN (2, 7) AND" & _
                  "        OBJET.SUPPRIME <> 'O' AND OBJETSuivi.SUPPRIME <> 'O' AND" & _
                  "        OBJET_REF.TYPEREF = 3 "


       ''' <summary>
       ''' Follow-up rows for physical documents (type 7). These are documents that are the
       ''' principal reference of a top-level follow-up task, meaning SUIVI_O.IDPARENT = 0.
       ''' Classification and unit come from the parent dossier (DOSSIERPHYS_O), not from the
       ''' document. Because the WHERE clause tests COMMANDE_O.SUPPRIME and COMMANDE.STATUS without
       ''' an IS NULL branch, a follow-up with no child command gives no row. Actions stay optional
       ''' through their IS NULL tests. The six metadata joins match whole uppercased titles, not
       ''' prefixes. The 31 columns follow the same order as the file and email variants.
       ''' </summary>
       Private Const SQLFETCHFICHES_Documents As String = _
                 "SELECT CONVENTION.CODE, " & _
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
                   "WHERE DOCUMENTPHYS_O.IDCONVENTION = :IdConvention AND " & _
                   "DOCUMENTPHYS_O.SUPPRIME <> 'O' AND " & _
                   "COMMANDE_O.SUPPRIME <> 'O' AND " & _
                   "SUIVI_O.SUPPRIME <> 'O' AND " & _
                   "(ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND " & _
                   "SUIVI_O.IDPARENT = 0 AND DOCUMENTPHYS_O.TYPE = 7 AND " & _
                   "SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND " & _
                   "(ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

       ''' <summary>
       ''' File variant of the follow-up query, for objects of type 2. It is joined to FICHIER
       ''' through OBJETID. Unlike the document variant, the calendar, classification and unit are
       ''' taken from the file object itself, not from a parent. The command and action rules are
       ''' the same: a non-deleted child command with status other than 4 is required, and the
       ''' action is optional. The column count and order match the document and email queries, so
       ''' column 28 here is FICHIER.DATEDUDOCUMENT.
       ''' </summary>
       Private Const SQLFETCHFICHES_Fichiers As String = _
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
                   "WHERE FICHIER_O.IDCONVENTION = :IdConvention AND " & _
                   "FICHIER_O.SUPPRIME <> 'O' AND " & _
                   "SUIVI_O.SUPPRIME <> 'O' AND " & _
                    "COMMANDE_O.SUPPRIME <> 'O' AND " & _
                    "(ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND " & _
                    "SUIVI_O.IDPARENT = 0 AND FICHIER_O.TYPE = 2 AND " & _
                       "SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND " & _
                       "(ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

       ''' <summary>
       ''' Email variant of the follow-up query, for objects of type 11, joined to EMAIL through
       ''' OBJETID. Classification, calendar and unit come from the email object itself. The filters
       ''' on deletion flags and on status 4 match the file variant. A follow-up with one command
       ''' holding two non-deleted actions returns two rows for the email. A command with no actions
       ''' returns one row with null action columns.
       ''' </summary>
       Private Const SQLFETCHFICHES_Emails As String = _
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
                    "WHERE EMAIL_O.IDCONVENTION = :IdConvention AND " & _
                    "EMAIL_O.SUPPRIME <> 'O' AND " & _
                    "SUIVI_O.SUPPRIME <> 'O' AND " & _
                    "COMMANDE_O.SUPPRIME <> 'O' AND " & _
                    "(ACTION_O.SUPPRIME IS NULL OR ACTION_O.SUPPRIME <> 'O') AND " & _
                    "SUIVI_O.IDPARENT = 0 AND EMAIL_O.TYPE = 11 AND " & _
                       "SUIVI.STATUS <> 4 AND COMMANDE.STATUS <> 4 AND " & _
                       "(ACTION.STATUS IS NULL OR ACTION.STATUS <> 4) "

       ''' <summary>
       ''' Correspondence summary. The SELECT returns one row per task grouped under a follow-up
       ''' object (WOFL_TASK.GROUPTASK), excluding tasks with status 3 or 4. Each row is joined with
       ''' its task type, its detail object, and its assignees with their profile and function. It
       ''' also carries the task's principal reference with that object's unit, calendar and
       ''' classification, and the parent's classification and unit. Unlike the other queries, the
       ''' metadata LIKE tests here do not use UPPER, so they depend on the case of the stored
       ''' title. Rows multiply by assignee and by metadata: two assignees and four metadata rows
       ''' give eight rows per task. WOFL_TASKASSIGNEDTO.CC is selected twice.
       ''' </summary>
       Private Const SQLFETCSOMMCORR As String = _
           " SELECT CONVENTION.CODE, OBJETTacheSuivi.ID, OBJETTacheSuivi.TITRE, OBJETTacheSuivi.DESCRIPTION," & _
                   "        OBJETTacheDtl.IDPARENT, OBJETTacheDtl.TITRE, OBJETTacheDtl.DESCRIPTION," & _
                   "        WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK," & _
                   "        WOFL_TASKTYPE.TITLE, WOFL_TASKTYPE.LLEVEL," & _
                   "        WOFL_TASKASSIGNEDTO.CC, PGDOC_PROFILE.ID, PGDOC_PROFILE.NOM, PGDOC_PROFILE.PRENOM, PGDOC_USAGERFONCTIONS.TITREFONCTION," & _
                   "        OBJETRefPrinc.ID, OBJETRefPrinc.IDPARENT, FICHIER.DATEDUDOCUMENT, OBJETRefPrinc.TITRE, OBJETRefPrinc.DESCRIPTION, OBJETRefPrinc.TYPE," & _
                   "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE," & _
                   "        SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT," & _
                   "        SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION,  CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE," & _
                   "        GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, WOFL_TASK.POSTPONEMENTDATE, WOFL_TASK.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CC" & _
                   " FROM	OBJET OBJETTacheSuivi" & _
                   "        INNER JOIN CONVENTION ON CONVENTION.OBJETID = OBJETTacheSuivi.IDCONVENTION" & _
                   "        INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = OBJETTacheSuivi.ID AND WOFL_TASK.STATUS <> 3 AND WOFL_TASK.STATUS <> 4" & _
                   "        INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE" & _
                   "        INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID =  WOFL_TASK.IDTASK" & _
                   "        LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK" & _
                   "        LEFT OUTER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = WOFL_TASKASSIGNEDTO.IDUSER" & _
                   "        LEFT OUTER JOIN PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME" & _
                   "        LEFT OUTER JOIN PGDOC_USAGERFONCTIONS ON PGDOC_USAGERFONCTIONS.USERNAME = PGDOC_USAGER.USERNAME AND WOFL_TASKASSIGNEDTO.IDUSERFUNCTION =  PGDOC_USAGERFONCTIONS.ID" & _
                   "        LEFT OUTER JOIN OBJET OBJETRefPrinc ON OBJETRefPrinc.ID = WOFL_TASK.IDREFPRINCIPAL" & _
                   "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = OBJETRefPrinc.IDUNITEADMINISTRATIVE" & _
                   "        LEFT OUTER JOIN CALENDRIER ON CALENDRIER.IDOBJET = OBJETRefPrinc.ID" & _
                   "        LEFT OUTER JOIN CODECLASSIFICATION ON CODECLASSIFICATION.ID = CALENDRIER.IDCODE" & _
                   "        LEFT OUTER JOIN SYGID_DOCUMENTPHYSIQUE ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = OBJETRefPrinc.ID" & _
                   "        LEFT OUTER JOIN FICHIER ON FICHIER.OBJETID = OBJETRefPrinc.ID" & _
                   "        LEFT OUTER JOIN OBJET OBJETParentRefPrinc ON OBJETParentRefPrinc.ID = OBJETRefPrinc.IDPARENT" & _
                   "        LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON CALENDRIER2.IDOBJET = OBJETRefPrinc.IDPARENT" & _
                   "        LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CODECLASSIFICATION2.ID = CALENDRIER2.IDCODE" & _
                   "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE2 ON OBJETParentRefPrinc.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE" & _
                   "        LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJETRefPrinc.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND" & _
                   "        (GED_INSTANCEMETADONNEE.TITRE in ('Date_réception', 'Dossier_BSM', 'Index_Spécialisé', 'SyGID_SC', 'Nom_auteur_organisme', 'Nom_auteur_Organisme') OR" & _
                   "        GED_INSTANCEMETADONNEE.TITRE like ('Destinataire%') OR GED_INSTANCEMETADONNEE.TITRE like ('Répondant%')))" & _
                   " WHERE	OBJETTacheSuivi.IDCONVENTION = :IdConvention AND OBJETTacheSuivi.SUPPRIME <> 'O' AND OBJETTacheDtl.SUPPRIME <> 'O' "

#End Region
       '****************************************************************************

   End Class
