Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entites
Imports System.Web
Imports System.Configuration.Configuration
Imports GALMEZA.AntiXSSProtection
Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

    ''' <summary>
    ''' The one piece of per-instance state in this part of the class. Every other member here is a
    ''' Const, so it is fixed and the same for every instance, whereas this field belongs to each
    ''' instance separately and keeps its value between calls on that instance. Visual Basic sets an
    ''' Integer field to 0 when the object is created, so it reads 0 until something assigns it.
    ''' None of the SQL constants below reads it.
    ''' </summary>
    Private m_nbrEtiquette As Integer

#Region " Déclarations de constantes "

    ''' <summary>
    ''' This is a String.Format pattern whose {0} receives the command text or name. It ends
    ''' with ": " so the exception message can be appended directly.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Every output column carries an alias of the form TABLE_COLUMN, and each alias is at most
    ''' 30 characters, the identifier limit on older Oracle releases.
    ''' LOCALISATIONDEBASE_DESCRIPTION is exactly 30, and DOSSIERPHYSIQUE_ANNEEFINANC and
    ''' UNITEADMINISTRATIVE_DESCRIP are cut short to fit. Any reader that looks columns up by
    ''' alias depends on these exact spellings. The inner joins drop a file that lacks a
    ''' CALENDRIER row or an administrative unit. The left joins keep such a file but fill the
    ''' missing side with NULLs. A file in two containers through SYGID_CONTENUDETAILLE, or with
    ''' two SYGID_LOCALISATIONDEBASE rows, comes back once per combination, so 2 containers and
    ''' 2 base locations give 4 rows. SUPPRIME &lt;&gt; 'O' also excludes rows whose SUPPRIME is
    ''' NULL, because a comparison with NULL is never true.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPHYSIQUE As String = " SELECT CALENDRIER.DATEDESTRUCTION AS CALENDRIER_DATEDESTRUCTION, " _
                                                        & "CALENDRIER.DATEDISPOSITION AS CALENDRIER_DATEDISPOSITION, " _
                                                        & "CALENDRIER.DATETRANSFERT AS CALENDRIER_DATETRANSFERT, " _
                                                        & "CALENDRIER.ETAT AS CALENDRIER_ETAT, " _
                                                        & "CALENDRIER.EXEMPLAIRE AS CALENDRIER_EXEMPLAIRE, " _
                                                        & "       CALENDRIER.IDOBJET AS CALENDRIER_IDOBJET, " _
                                                        & "CALENDRIER.IDREGLE AS CALENDRIER_IDREGLE, " _
                                                        & "CALENDRIER.NUMEROSEQUENCE AS CALENDRIER_NUMEROSEQUENCE, " _
                                                        & "CALENDRIER.IDSUBDNOMINATIVE AS CALENDRIER_IDSUBDNOMINATIVE, " _
                                                        & "       CALENDRIER.IDSUBDUNIFORME AS CALENDRIER_IDSUBDUNIFORME, " _
                                                        & "CALENDRIER.IDSUBDSPECIFIQUE AS CALENDRIER_IDSUBDSPECIFIQUE, " _
                                                        & "CODECLASSIFICATION.CODE AS CODECLASSIFICATION_CODE, " _
                                                        & "CODECLASSIFICATION.IDPARENT AS CODECLASSIFICATION_IDPARENT, " _
                                                        & "       CODECLASSIFICATION.TITRE AS CODECLASSIFICATION_TITRE, " _
                                                        & "CONVENTION.CODE AS CONVENTION_CODE, " _
                                                        & "OBJET.CREELE AS OBJET_CREELE, " _
                                                        & "OBJET.DESCRIPTION AS OBJET_DESCRIPTION, " _
                                                        & "OBJET.ID AS OBJET_ID, " _
                                                        & "OBJET.IDCONVENTION AS OBJET_IDCONVENTION, " _
                                                        & "OBJET.IDPARENT AS OBJET_IDPARENT, " _
                                                        & "       OBJET.MODIFIELE AS OBJET_MODIFIELE, " _
                                                        & "OBJET.TITRE AS OBJET_TITRE, " _
                                                        & "OBJETCONTENANT.DESCRIPTION AS OBJETCONTENANT_DESCRIPTION, " _
                                                        & "REGLECONSERVATION.CODE AS REGLECONSERVATION_CODE, " _
                                                        & "SYGID_CONTENANT.IDDEPOT AS CONTENANT_IDDEPOT, " _
                                                        & "       SYGID_CONTENANT.NOCONTENANT AS CONTENANT_NOCONTENANT, " _
                                                        & "SYGID_DEPOT.CODE AS DEPOT_CODE, " _
                                                        & "SYGID_DOSSIERPHYSIQUE.ANNEEFINANCIERE AS DOSSIERPHYSIQUE_ANNEEFINANC, " _
                                                        & "SYGID_DOSSIERPHYSIQUE.DATEFERMETURE AS DOSSIERPHYSIQUE_DATEFERMETURE, " _
                                                        & "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE AS DOSSIERPHYSIQUE_DATEOUVERTURE, " _
                                                        & "SYGID_DOSSIERPHYSIQUE.NBRECHEMISE AS DOSSIERPHYSIQUE_NBRECHEMISE, " _
                                                        & "SYGID_DOSSIERPHYSIQUE.NBREETIQUETTE AS DOSSIERPHYSIQUE_NBREETIQUETTE, " _
                                                        & "       SYGID_DOSSIERPHYSIQUE.REPETITIF AS DOSSIERPHYSIQUE_REPETITIF, " _
                                                        & "SYGID_DOSSIERPHYSIQUE.VOLUME AS DOSSIERPHYSIQUE_VOLUME, " _
                                                        & "SYGID_LOCALISATIONDEBASE.BOITE AS LOCALISATIONDEBASE_BOITE, " _
                                                        & "SYGID_LOCALISATIONDEBASE.CLASSEUR AS LOCALISATIONDEBASE_CLASSEUR, " _
                                                        & "       SYGID_LOCALISATIONDEBASE.DESCRIPTION AS LOCALISATIONDEBASE_DESCRIPTION, " _
                                                        & "SYGID_LOCALISATIONDEBASE.DISPOSITION AS LOCALISATIONDEBASE_DISPOSITION, " _
                                                        & "SYGID_LOCALISATIONDEBASE.IDDEPOT AS LOCALISATIONDEBASE_IDDEPOT, " _
                                                        & "       SYGID_LOCALISATIONDEBASE.ETAGERE AS LOCALISATIONDEBASE_ETAGERE, " _
                                                        & "SYGID_LOCALISATIONDEBASE.LOCAL AS LOCALISATIONDEBASE_LOCAL, " _
                                                        & "SYGID_LOCALISATIONDEBASE.MICROFILM AS LOCALISATIONDEBASE_MICROFILM, " _
                                                        & "       SYGID_LOCALISATIONDEBASE.RANGEE AS LOCALISATIONDEBASE_RANGEE, " _
                                                        & "SYGID_LOCALISATIONDEBASE.REFERENCE AS LOCALISATIONDEBASE_REFERENCE, " _
                                                        & "SYGID_LOCALISATIONDEBASE.TABLETTE AS LOCALISATIONDEBASE_TABLETTE, " _
                                                        & "SYGID_LOCALISATIONDEBASE.TIROIR AS LOCALISATIONDEBASE_TIROIR, " _
                                                        & "       SYGID_LOCALISATIONETENDUE.CODE AS LOCALISATIONETENDUE_CODE, " _
                                                        & "SYGID_LOCALISATIONETENDUE.IDDEPOT AS LOCALISATIONETENDUE_IDDEPOT, " _
                                                        & "SYGID_UNITEADMINISTRATIVE.CODE AS UNITEADMINISTRATIVE_CODE, " _
                                                        & "SYGID_UNITEADMINISTRATIVE.DESCRIPTION AS UNITEADMINISTRATIVE_DESCRIP " _
                                                        & "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                        & "       LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID " _
                                                        & "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " _
                                                        & "       LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " _
                                                        & "       LEFT OUTER JOIN SYGID_CONTENUDETAILLE ON SYGID_CONTENUDETAILLE.IDDOSSIERPHYSIQUE = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUDETAILLE.IDCONTENANT " _
                                                        & "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE " _
                                                        & "       LEFT OUTER JOIN OBJET OBJETContenant ON OBJETContenant.ID = SYGID_CONTENANT.IDCONTENANT " _
                                                        & "WHERE OBJET.IDCONVENTION = :IdConvention AND OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O'"

    ''' <summary>
    ''' This returns at most one classification for the given id, and no row when the id does
    ''' not exist. The returned IDPARENT can be bound as the next :IdParent to climb the plan
    ''' one level per execution.
    ''' </summary>
    Private Const SQLFETCHTItrePlan As String = "SELECT	IDPARENT, TITRE " _
                                                & "FROM CODECLASSIFICATION " _
                                                & "WHERE CODECLASSIFICATION.ID = :IdParent "

    ''' <summary>
    ''' No column has an alias, and names repeat: CODE four times, DESCRIPTION four times, TITRE
    ''' and IDPARENT twice each. The 35 values must therefore be read by position, and inserting
    ''' or reordering a column shifts every later index. The joins and filters match
    ''' SQLFETCHDOSSIERPHYSIQUE except that REGLECONSERVATION and SYGID_LOCALISATIONETENDUE are
    ''' not joined, so no rule code or extended location comes back. The same row multiplication
    ''' through containers and base locations applies.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPHYSIQUEEXCEL As String = " SELECT CONVENTION.CODE, OBJET.TITRE, SYGID_DOSSIERPHYSIQUE.VOLUME, " _
                                                        & "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_UNITEADMINISTRATIVE.CODE, " _
                                                        & "       CODECLASSIFICATION.CODE, CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       OBJET.CREELE, SYGID_DOSSIERPHYSIQUE.NBREETIQUETTE, CALENDRIER.DATETRANSFERT, CALENDRIER.DATEDISPOSITION, OBJET.ID, " _
                                                        & "       SYGID_LOCALISATIONDEBASE.CLASSEUR, SYGID_LOCALISATIONDEBASE.BOITE, SYGID_DEPOT.CODE, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, " _
                                                        & "       OBJET.IDCONVENTION, OBJET.IDPARENT, OBJET.MODIFIELE, SYGID_DOSSIERPHYSIQUE.ANNEEFINANCIERE, OBJET.DESCRIPTION, SYGID_DOSSIERPHYSIQUE.NBRECHEMISE, " _
                                                        & "       CODECLASSIFICATION.TITRE, SYGID_DOSSIERPHYSIQUE.REPETITIF, CODECLASSIFICATION.IDPARENT, SYGID_CONTENANT.NOCONTENANT, OBJETCONTENANT.DESCRIPTION, SYGID_DOSSIERPHYSIQUE.DATEFERMETURE, SYGID_LOCALISATIONDEBASE.DESCRIPTION " _
                                                        & "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                        & "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " _
                                                        & "       LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " _
                                                        & "       LEFT OUTER JOIN SYGID_CONTENUDETAILLE ON SYGID_CONTENUDETAILLE.IDDOSSIERPHYSIQUE = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUDETAILLE.IDCONTENANT " _
                                                        & "       LEFT OUTER JOIN OBJET OBJETContenant ON OBJETContenant.ID = SYGID_CONTENANT.IDCONTENANT " _
                                                        & "WHERE  OBJET.IDCONVENTION = :IdConvention AND OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O'"

    ''' <summary>
    ''' A file is kept only when it carries the 'T' marker with value 'ICO' and all three of
    ''' Cote, Auteur and Remarque. Missing any one of them drops the file, and duplicated titles
    ''' repeat rows. The ANSI joins bind before the comma, so the metadata tables after it are
    ''' tied to OBJET only through the WHERE conditions.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSICONOGR As String = "SELECT CONVENTION.CODE, OBJET.TITRE, OBJET.DESCRIPTION, " _
                                                        & "        SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, SYGID_DOSSIERPHYSIQUE.DATEFERMETURE, " _
                                                        & "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       GED_INSTANCEMETADONNEE1.VALEURE AS COTE, " _
                                                        & "       GED_INSTANCEMETADONNEE2.VALEURE AS AUTEUR, " _
                                                        & "       GED_INSTANCEMETADONNEE3.VALEURE AS REMARQUES " _
                                                        & "FROM 	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " _
                                                        & "       GED_INSTANCEMETADONNEE, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE3 " _
                                                        & "WHERE 	OBJET.IDCONVENTION = :IdConvention AND " _
                                                        & "       OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O' AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'ICO' AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Cote') AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('Auteur') AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE3.TITRE) = UPPER('Remarque') "

    ''' <summary>
    ''' The first metadata alias selects the kind by an exact TITRE 'T' and VALEURE 'DEL' match.
    ''' The five others are matched by title without regard to case. A file missing any one of
    ''' the five titles is dropped entirely, because the comma joins act as inner joins. An
    ''' object with two rows under the same title repeats every row, so two 'Avis' rows double
    ''' the output. TO_DATE requires the yyyy-mm-dd form, and a stored value in any other form
    ''' makes Oracle raise a conversion error for the whole statement instead of skipping that
    ''' row. The IS NOT NULL test removes files whose date value is empty. The accented title
    ''' literal relies on the client and database character sets carrying it intact.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPROCESVERBAUX As String = "SELECT CONVENTION.CODE, OBJET.TITRE, OBJET.DESCRIPTION, " _
                                                        & "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       GED_INSTANCEMETADONNEE1.VALEURE AS COTE, " _
                                                        & "       GED_INSTANCEMETADONNEE2.VALEURE AS AVIS, " _
                                                        & "       GED_INSTANCEMETADONNEE3.VALEURE AS DESCRIPTEUR, " _
                                                        & "       GED_INSTANCEMETADONNEE4.VALEURE AS IDENTIFICATEUR, " _
                                                        & "       TO_DATE(GED_INSTANCEMETADONNEE5.VALEURE, 'yyyy-mm-dd') AS DATEDELIBERATION " _
                                                        & "FROM OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " _
                                                        & "       GED_INSTANCEMETADONNEE, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE3, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE4, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE5  " _
                                                        & "WHERE OBJET.IDCONVENTION = :IdConvention AND " _
                                                        & "       OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O' AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'DEL' AND " _
                                                        & "      OBJET.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Cote') AND " _
                                                        & "      OBJET.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('Avis') AND " _
                                                        & "      OBJET.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE3.TITRE) = UPPER('Descripteur') AND " _
                                                        & "      OBJET.ID = GED_INSTANCEMETADONNEE4.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE4.TITRE) = UPPER('Identificateur') AND " _
                                                        & "      OBJET.ID = GED_INSTANCEMETADONNEE5.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE5.TITRE) = UPPER('DateDélibération') AND GED_INSTANCEMETADONNEE5.valeure is not null"


    ''' <summary>
    ''' This uses the same metadata pattern as SQLFETCHDOSSIERSICONOGR with the marker value
    ''' 'BIB'. A file must have both Auteur and AdresseBibliographique to appear. It has no unit
    ''' join, so a file without an administrative unit can still appear.
    ''' </summary>
    Private Const SQLFETCHREFBIBLIO As String = "SELECT CONVENTION.CODE, OBJET.TITRE, " _
                                                & "        GED_INSTANCEMETADONNEE1.VALEURE AS Auteur, " _
                                                & "       GED_INSTANCEMETADONNEE2.VALEURE AS AdrBiblio " _
                                                & "FROM 	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE, " _
                                                & "       GED_INSTANCEMETADONNEE, " _
                                                & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " _
                                                & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2 " _
                                                & "WHERE 	OBJET.IDCONVENTION = :IdConvention AND " _
                                                & "        OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O' and " _
                                                & "       OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'BIB' AND " _
                                                & "       OBJET.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Auteur') AND " _
                                                & "       OBJET.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('AdresseBibliographique') "

    ''' <summary>
    ''' This uses the same metadata pattern with the marker value 'CAT'. It requires all of
    ''' Auteur, AnnéeAcquisitionouPublication and Cote. The accented title literal must reach
    ''' the database unaltered for UPPER to match.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSCATALOGR As String = "SELECT CONVENTION.CODE, OBJET.TITRE, " _
                                                        & "       GED_INSTANCEMETADONNEE1.VALEURE AS AUTEUR, " _
                                                        & "       GED_INSTANCEMETADONNEE2.VALEURE AS ANNEEACQUISPUBLI, " _
                                                        & "       GED_INSTANCEMETADONNEE3.VALEURE AS COTE " _
                                                        & "FROM 	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE, " _
                                                        & "       GED_INSTANCEMETADONNEE, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2, " _
                                                        & "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE3 " _
                                                        & "WHERE 	OBJET.IDCONVENTION = :IdConvention AND " _
                                                        & "       OBJET.TYPE = 8 AND OBJET.SUPPRIME <> 'O' AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'CAT' AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Auteur') AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('AnnéeAcquisitionouPublication') AND " _
                                                        & "       OBJET.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE3.TITRE) = UPPER('Cote') "

    ''' <summary>
    ''' Each row pairs one principal task on a document with one task grouped under it, one
    ''' assignee and one metadata entry. The row count is the product of these, so 2 grouped
    ''' tasks with 3 assignees each and 5 listed metadata entries give 2 × 3 × 5 = 30 rows, and
    ''' the reader must fold them back per task. A document with no principal task, no grouped
    ''' task, no task object or no task type is dropped, because those joins are inner. This
    ''' statement has no bind variable and no convention filter, so it spans every convention.
    ''' Positions from the eleventh column on differ from the _Fichier and _Courriel statements,
    ''' because VOLUME, EXEMPLAIRE, OBJET2.ID and OBJET2.TITRE appear only here. Many column
    ''' names repeat (CODE, TITRE, DESCRIPTION, NOM, PRENOM, USERNAME, CC), so values can only
    ''' be read by ordinal. The administrative unit comes from the parent file OBJET2 and is
    ''' inner-joined, and CODECLASSIFICATION is inner-joined here, unlike in the other two
    ''' correspondence statements.
    ''' </summary>
    Private Const SQLFETCHCORRESPONDANCES As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, CODECLASSIFICATION.TITRE, CONFIDENTIALITYDocument.DESCRIPTION, CODECLASSIFICATION.CODE, " _
                                                        & "       CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, " _
                                                        & "       SYGID_DOSSIERPHYSIQUE.VOLUME, SYGID_DOSSIERPHYSIQUE.EXEMPLAIRE,  " _
                                                        & "       OBJET1.TITRE, OBJET1.DESCRIPTION, CONFIDENTIALITYDossier.DESCRIPTION, SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE, SYGID_DOCUMENTPHYSIQUE.DATEDUDOCUMENT, " _
                                                        & "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, OBJETTacheDtl.TITRE, OBJETTacheDtl.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, " _
                                                        & "       WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.USERNAME, PGDOC_PROFILE_a.USERNAME, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, OBJET2.ID, OBJET2.TITRE, " _
                                                        & "       WOFL_TASKASSIGNEDTO.CC, WOFL_TASKTYPE.LLEVEL, OBJETTacheDtl.IDPARENT, " _
                                                        & "       TASK_PRINC.IDTASK, TASK_PRINC.REMARK, TASK_PRINC.TRANSMITTEDDATE, TASK_PRINC.DUEDATE, TASK_PRINC.POSTPONEMENTDATE, TASK_PRINC.COMPLETEDDATE, WOFL_TASK.TASK_NUMBER, TASK_PRINC.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CC " _
                                                        & "FROM	OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET1.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET1.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
                                                        & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                        & "       INNER JOIN OBJET OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                        & "       LEFT OUTER JOIN CONFIDENTIALITY CONFIDENTIALITYDossier ON Objet1.idconfidentiality = CONFIDENTIALITYDossier.idconfidentiality " _
                                                        & "       LEFT OUTER JOIN CONFIDENTIALITY CONFIDENTIALITYDocument ON Objet2.idconfidentiality = CONFIDENTIALITYDocument.idconfidentiality " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Index_Spécialisé', 'Date_réception', 'Destinataire', 'Répondant', 'Signataire', 'Nom_auteur_Organisme', 'Titre_de_fonction', 'Date_transmis', 'Transmis_de', 'Transmis_a', 'Remarque', 'Date_du_Document', 'Mémo_Document', 'Mode_Réception', 'Appellation', 'Dossier_BSM', 'SyGID_SC', 'Adresse', 'Ville', 'Province', 'Code_postal', 'Pays', 'Téléphone', 'Télécopieur', 'Courriel', 'Langue', 'Langue_de_correspondance', 'Événement', 'Code_Géographique', 'Suivi_CodeSuivi_Description', 'Mode_Transmission')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 7 AND OBJET2.TYPE = 8 AND  " _
                                                        & "       OBJET1.SUPPRIME <> 'O'  AND OBJET2.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4   AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' Each row of VERSIONFICHIER for the file repeats every result row, so a file with 3
    ''' versions triples the task, assignee and metadata product described for
    ''' SQLFETCHCORRESPONDANCES. The calendar is reached through FICHIER.OBJETID.
    ''' CODECLASSIFICATION and the unit are left-joined, so a file without them is kept with
    ''' NULLs. There is no bind variable, and the column list is shorter than the
    ''' physical-document statement's, so ordinals must be taken from this list.
    ''' </summary>
    Private Const SQLFETCHCORRESPONDANCES_Fichier As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, CODECLASSIFICATION.TITRE, CONFIDENTIALITYFichier.DESCRIPTION, CODECLASSIFICATION.CODE, " _
                                                        & "       CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, " _
                                                        & "       OBJET1.TITRE, OBJET1.DESCRIPTION, FICHIER.OBJETID, FICHIER.DATEDUDOCUMENT, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, OBJETTacheDtl.TITRE, OBJETTacheDtl.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, " _
                                                        & "       WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.USERNAME, PGDOC_PROFILE_a.USERNAME, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, " _
                                                        & "       WOFL_TASKASSIGNEDTO.CC, WOFL_TASKTYPE.LLEVEL, OBJETTacheDtl.IDPARENT, " _
                                                        & "       TASK_PRINC.IDTASK, TASK_PRINC.REMARK, TASK_PRINC.TRANSMITTEDDATE, TASK_PRINC.DUEDATE, TASK_PRINC.POSTPONEMENTDATE, TASK_PRINC.COMPLETEDDATE, WOFL_TASK.TASK_NUMBER, TASK_PRINC.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CC " _
                                                        & "FROM	OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN FICHIER ON OBJET1.ID = FICHIER.OBJETID " _
                                                        & "       INNER JOIN VERSIONFICHIER ON OBJET1.ID = VERSIONFICHIER.FICHIERID " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET " _
                                                        & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                        & "       LEFT OUTER JOIN CONFIDENTIALITY CONFIDENTIALITYFichier On Objet1.idconfidentiality = CONFIDENTIALITYFichier.idconfidentiality " _
                                                        & "       LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Index_Spécialisé', 'Date_réception', 'Destinataire', 'Répondant', 'Signataire', 'Nom_auteur_Organisme', 'Titre_de_fonction', 'Date_transmis', 'Transmis_de', 'Transmis_a', 'Remarque', 'Date_du_Document', 'Mémo_Document', 'Mode_Réception', 'Appellation', 'Dossier_BSM', 'SyGID_SC', 'Adresse', 'Ville', 'Province', 'Code_postal', 'Pays', 'Téléphone', 'Télécopieur', 'Courriel', 'Langue', 'Langue_de_correspondance', 'Événement', 'Code_Géographique', 'Suivi_CodeSuivi_Description', 'Mode_Transmission')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 2 AND " _
                                                        & "       OBJET1.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4  AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' This statement has the same shape as SQLFETCHCORRESPONDANCES_Fichier, but the document
    ''' comes from EMAIL with no version join. One row per version therefore does not occur
    ''' here. The task, assignee and metadata multiplication still applies.
    ''' </summary>
    Private Const SQLFETCHCORRESPONDANCES_Courriel As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, CODECLASSIFICATION.TITRE, CONFIDENTIALITYEmail.DESCRIPTION, CODECLASSIFICATION.CODE, " _
                                                        & "       CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, " _
                                                        & "       OBJET1.TITRE, OBJET1.DESCRIPTION, EMAIL.OBJETID, EMAIL.DATEDUDOCUMENT, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, OBJETTacheDtl.TITRE, OBJETTacheDtl.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, " _
                                                        & "       WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.USERNAME, PGDOC_PROFILE_a.USERNAME, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, " _
                                                        & "       WOFL_TASKASSIGNEDTO.CC, WOFL_TASKTYPE.LLEVEL, OBJETTacheDtl.IDPARENT, " _
                                                        & "       TASK_PRINC.IDTASK, TASK_PRINC.REMARK, TASK_PRINC.TRANSMITTEDDATE, TASK_PRINC.DUEDATE, TASK_PRINC.POSTPONEMENTDATE, TASK_PRINC.COMPLETEDDATE, WOFL_TASK.TASK_NUMBER, TASK_PRINC.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CC " _
                                                        & "FROM	OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN EMAIL ON OBJET1.ID = EMAIL.OBJETID " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN CALENDRIER ON EMAIL.OBJETID = CALENDRIER.IDOBJET " _
                                                        & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                        & "       LEFT OUTER JOIN CONFIDENTIALITY CONFIDENTIALITYEmail On Objet1.idconfidentiality = CONFIDENTIALITYEmail.idconfidentiality " _
                                                        & "       LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Index_Spécialisé', 'Date_réception', 'Destinataire', 'Répondant', 'Signataire', 'Nom_auteur_Organisme', 'Titre_de_fonction', 'Date_transmis', 'Transmis_de', 'Transmis_a', 'Remarque', 'Date_du_Document', 'Mémo_Document', 'Mode_Réception', 'Appellation', 'Dossier_BSM', 'SyGID_SC', 'Adresse', 'Ville', 'Province', 'Code_postal', 'Pays', 'Téléphone', 'Télécopieur', 'Courriel', 'Langue', 'Langue_de_correspondance', 'Événement', 'Code_Géographique', 'Suivi_CodeSuivi_Description', 'Mode_Transmission')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 11 AND " _
                                                        & "       OBJET1.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4  AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' This is only the SELECT part of a statement. It must be followed by SQLFETCHAVISfromDe
    ''' or SQLFETCHAVISfromA, then SQLFETCHAVISwhere. It names OBJETtache, so both FROM
    ''' fragments must keep that alias.
    ''' </summary>
    Private Const SQLFETCHAVISselect As String = "SELECT	OBJETtache.ID, OBJETtache.IDPARENT  "
    ''' <summary>
    ''' This fragment joins the users through the task author. It keeps the alias PGDOC_PROFILE
    ''' so that any condition on that alias works after either FROM fragment. The trailing space
    ''' lets the WHERE fragment follow directly.
    ''' </summary>
    Private Const SQLFETCHAVISfromDe As String = "FROM	OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETtache ON OBJETtache.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME "
    ''' <summary>
    ''' This fragment joins the users through the task assignees instead of the author. An
    ''' assignee-less task is kept with NULL user columns, and a task with several assignees
    ''' repeats once per assignee. The alias names match SQLFETCHAVISfromDe so that the same
    ''' SELECT and WHERE fragments fit both.
    ''' </summary>
    Private Const SQLFETCHAVISfromA As String = "FROM   OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETtache ON OBJETtache.ID = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER ON PGDOC_USAGER.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME "

    ''' <summary>
    ''' This fragment keeps only tasks whose principal and grouped task both lack a completion
    ''' date. It references only OBJET1, TASK_PRINC and WOFL_TASK, which both FROM fragments
    ''' define. It has no leading space, so the FROM fragment before it must end with one.
    ''' </summary>
    Private Const SQLFETCHAVISwhere As String = "WHERE	OBJET1.TYPE in(2, 7, 11) AND OBJET1.SUPPRIME <> 'O' AND " _
                                                        & "       TASK_PRINC.STATUS <> 4 AND TASK_PRINC.COMPLETEDDATE IS NULL AND " _
                                                        & "       WOFL_TASK.STATUS <> 4 AND WOFL_TASK.COMPLETEDDATE IS NULL "


    ''' <summary>
    ''' The unit is the document's own and is left-joined, so a document with no unit is kept
    ''' with NULL unit columns. The author's function is joined by the id stored on the task.
    ''' The assignee's functions are joined by USERNAME, so an assignee holding three function
    ''' rows repeats the task three times, each with its own unit. Only the two listed metadata
    ''' titles are joined, so each task appears up to twice more per assignee. Unlike
    ''' SQLFETCHAVISwhere, completed tasks are not filtered out here.
    ''' </summary>
    Private Const SQLFETCHAVIS_Fichier As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, OBJET1.TITRE, OBJET1.ID, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, " _
                                                        & "       WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_de.CODE, SYGID_UNITEADMINISTRATIVE_de.DESCRIPTION, " _
                                                        & "       PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_a.CODE, SYGID_UNITEADMINISTRATIVE_a.DESCRIPTION, " _
                                                        & "       OBJETTacheDtl.IDPARENT, OBJETTacheDtl.TITRE, WOFL_TASKTYPE.LLEVEL, TASK_PRINC.IDTASK, TASK_PRINC.TASK_NUMBER, WOFL_TASK.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CCC " _
                                                        & "FROM   OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_de ON SYGID_UNITEADMINISTRATIVE_de.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_de.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_a ON SYGID_UNITEADMINISTRATIVE_a.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_a.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Nom_auteur_Organisme', 'SyGID_SC')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 2 AND " _
                                                        & "       OBJET1.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4  AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' The unit comes from the parent file OBJET2 through an inner join, so a document whose
    ''' parent file has no unit is dropped. The rest follows SQLFETCHAVIS_Fichier, with the same
    ''' assignee and metadata multiplication and no filter on completion. Column positions match
    ''' SQLFETCHAVIS_Fichier and SQLFETCHAVIS_Courriel except for the fourth, which is
    ''' IDDOCUMENTPHYSIQUE here and OBJET1.ID there.
    ''' </summary>
    Private Const SQLFETCHAVIS_DocumentPhysique As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, OBJET1.TITRE, SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, " _
                                                        & "       WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_de.CODE, SYGID_UNITEADMINISTRATIVE_de.DESCRIPTION, " _
                                                        & "       PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_a.CODE, SYGID_UNITEADMINISTRATIVE_a.DESCRIPTION, " _
                                                        & "       OBJETTacheDtl.IDPARENT, OBJETTacheDtl.TITRE, WOFL_TASKTYPE.LLEVEL, TASK_PRINC.IDTASK, TASK_PRINC.TASK_NUMBER, WOFL_TASK.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CCC " _
                                                        & "FROM   OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET1.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET1.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
                                                        & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                        & "       INNER JOIN OBJET OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_de ON SYGID_UNITEADMINISTRATIVE_de.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_de.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_a ON SYGID_UNITEADMINISTRATIVE_a.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_a.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Nom_auteur_Organisme', 'SyGID_SC')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 7 AND OBJET2.TYPE = 8 AND " _
                                                        & "       OBJET1.SUPPRIME <> 'O' AND OBJET2.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4  AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' This statement has the same columns and joins as SQLFETCHAVIS_Fichier, restricted to
    ''' OBJET1.TYPE = 11. The same per-function and per-metadata repetition applies, and
    ''' completed tasks are included.
    ''' </summary>
    Private Const SQLFETCHAVIS_Courriel As String = "SELECT	OBJET1.IDCONVENTION, CONVENTION.CODE, OBJET1.TITRE, OBJET1.ID, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
                                                        & "       WOFL_TASK.IDTASK, WOFL_TASK.RANK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.AUTHORID, " _
                                                        & "       WOFL_TASK.TRANSMITTEDDATE, WOFL_TASK.DUEDATE, WOFL_TASK.POSTPONEMENTDATE, WOFL_TASK.COMPLETEDDATE, WOFL_TASK.REMARK, WOFL_TASKTYPE.TITLE, " _
                                                        & "       GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, " _
                                                        & "       PGDOC_PROFILE_de.NOM, PGDOC_PROFILE_de.PRENOM, PGDOC_USAGERFONCTIONS_de.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_de.CODE, SYGID_UNITEADMINISTRATIVE_de.DESCRIPTION, " _
                                                        & "       PGDOC_PROFILE_a.NOM, PGDOC_PROFILE_a.PRENOM, PGDOC_USAGERFONCTIONS_a.TITREFONCTION, SYGID_UNITEADMINISTRATIVE_a.CODE, SYGID_UNITEADMINISTRATIVE_a.DESCRIPTION, " _
                                                        & "       OBJETTacheDtl.IDPARENT, OBJETTacheDtl.TITRE, WOFL_TASKTYPE.LLEVEL, TASK_PRINC.IDTASK, TASK_PRINC.TASK_NUMBER, WOFL_TASK.TASK_NUMBER, WOFL_TASKASSIGNEDTO.CCC " _
                                                        & "FROM   OBJET OBJET1 " _
                                                        & "       INNER JOIN CONVENTION ON OBJET1.IDCONVENTION = CONVENTION.OBJETID " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
                                                        & "       INNER JOIN WOFL_TASK TASK_PRINC  ON TASK_PRINC.idrefprincipal = OBJET1.ID " _
                                                        & "       INNER JOIN WOFL_TASK ON WOFL_TASK.GROUPTASK = TASK_PRINC.IDTASK " _
                                                        & "       INNER JOIN OBJET OBJETTacheDtl ON OBJETTacheDtl.ID = WOFL_TASK.IDTASK " _
                                                        & "       INNER JOIN WOFL_TASKTYPE ON WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASK.IDTASKTYPE " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_de ON PGDOC_USAGER_de.ID = WOFL_TASK.AUTHORID " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_de ON PGDOC_PROFILE_de.USERNAME = PGDOC_USAGER_de.USERNAME " _
                                                        & "       left outer join PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_de on PGDOC_USAGERFONCTIONS_de.id = wofl_task.authoruserfctid " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_de ON SYGID_UNITEADMINISTRATIVE_de.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_de.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN WOFL_TASKASSIGNEDTO ON WOFL_TASKASSIGNEDTO.IDTASK = WOFL_TASK.IDTASK " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGER PGDOC_USAGER_a ON PGDOC_USAGER_a.ID = WOFL_TASKASSIGNEDTO.IDUSER " _
                                                        & "       LEFT OUTER JOIN PGDOC_PROFILE PGDOC_PROFILE_a ON PGDOC_PROFILE_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN PGDOC_USAGERFONCTIONS PGDOC_USAGERFONCTIONS_a ON PGDOC_USAGERFONCTIONS_a.USERNAME = PGDOC_USAGER_a.USERNAME " _
                                                        & "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE_a ON SYGID_UNITEADMINISTRATIVE_a.IDUNITEADMINISTRATIVE = PGDOC_USAGERFONCTIONS_a.IDUNITEADMINISTRATIVE " _
                                                        & "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " _
                                                        & "       (GED_INSTANCEMETADONNEE.TITRE in ('Nom_auteur_Organisme', 'SyGID_SC')) ) " _
                                                        & "WHERE	OBJET1.TYPE = 11 AND " _
                                                        & "       OBJET1.SUPPRIME <> 'O' AND " _
                                                        & "       WOFL_TASK.STATUS <> 4  AND TASK_PRINC.STATUS <> 4 "

    ''' <summary>
    ''' An empty result means the user has no unit flagged DEFAULT_ = 'O'. Several rows come
    ''' back when more than one unit is flagged. DESCRIPTION is unqualified, so it must exist in
    ''' only one of the two joined tables, otherwise Oracle reports an ambiguous column.
    ''' </summary>
    Private Const SQLFETCHUAUserName As String = "SELECT	DESCRIPTION " _
                                                        & "FROM	SYGID_UNITADMSECURITY SYGID_UNITADMSECURITY " _
                                                        & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = SYGID_UNITADMSECURITY.IDUNITEADMINISTRATIVE " _
                                                        & "WHERE	SYGID_UNITADMSECURITY.USERNAME = :UserName AND " _
                                                        & "       SYGID_UNITADMSECURITY.DEFAULT_ = 'O' "

    ''' <summary>
    ''' Duplicate column names (CODE three times, DESCRIPTION twice, TITRE twice) force reading
    ''' by position. REGLECONSERVATION.CODE is NULL when the calendar has no matching rule. A
    ''' file with several SYGID_LOCALISATIONDEBASE rows appears once per row, each with its own
    ''' BOITE.
    ''' </summary>
    Private Const SQLFETCHTRANSFERTDOCUMENTS As String = " " _
                                                    & "SELECT	CONVENTION.CODE, OBJET.IDCONVENTION, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, " _
                                                    & "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, SYGID_DOSSIERPHYSIQUE.DATEFERMETURE, " _
                                                    & "       CALENDRIER.ETAT, CALENDRIER.IDREGLE, REGLECONSERVATION.CODE, CALENDRIER.NUMEROSEQUENCE, 		" _
                                                    & "CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " _
                                                    & "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, SYGID_LOCALISATIONDEBASE.BOITE, " _
                                                    & "       SYGID_DOSSIERPHYSIQUE.ANNEEFINANCIERE, CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE " _
                                                    & "FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                    & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                    & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                    & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE " _
                                                    & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
                                                    & "       LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID " _
                                                    & "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " _
                                                    & "       LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " _
                                                    & "WHERE	OBJET.IDCONVENTION = :IdConvention AND " _
                                                    & "       OBJET.TYPE = 8 AND " _
                                                    & "       OBJET.SUPPRIME <> 'O' "

    ''' <summary>
    ''' ODP.NET binds parameters by position unless BindByName is set on the command, so
    ''' :IdConvention must be added before :idUniteAdm. COUNT(*) counts joined rows rather than
    ''' distinct files: a file with two SYGID_LOCALISATIONDEBASE rows or two CALENDRIER rows is
    ''' counted twice. With no matching file the aggregate still returns one row, holding 0 and
    ''' two NULL dates, so the second and third columns must be checked for DBNull.
    ''' </summary>
    Private Const SQLFETCHNBRDOSSIERSPHYSIQUES As String = " " _
                                                    & "SELECT	COUNT(*), MIN(DATEOUVERTURE), MAX(DATEFERMETURE) " _
                                                    & "FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
                                                    & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
                                                    & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
                                                    & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE " _
                                                    & "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " _
                                                    & "       LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " _
                                                    & "WHERE	OBJET.IDCONVENTION = :IdConvention AND " _
                                                    & "       OBJET.TYPE = 8 AND " _
                                                    & "       OBJET.SUPPRIME <> 'O' AND " _
                                                    & "        SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = :idUniteAdm "

#End Region


End Class
