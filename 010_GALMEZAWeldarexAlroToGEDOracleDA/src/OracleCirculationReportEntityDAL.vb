' Builds and runs the Oracle queries behind circulation reports: a filtered list of loans and
' reservations, lending statistics, the distinct borrowers of a convention, and loan slips. Each
' public method takes one or more fixed SQL texts and appends filter clauses, with their bind
' parameters, from the caller's choices. It runs the command on Session's connection and
' transaction and turns each row into a CirculationReportEntity. A private mapper does that
' conversion, and its column positions mirror the SELECT list of the query it reads. The
' statistics and slip methods run one query per object kind and add every row to a single list in
' loop order. Failures inside the execution block are logged and rethrown as a DALException built
' from ERRORMESSAGE.
Option Explicit On

Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

''' <summary>
''' Oracle implementation of ICirculationReportEntityDAL on top of OracleObjetDAL. Each public
''' method creates, fills and disposes its own OracleCommand and reader, so calls do not share
''' command state.
''' </summary>
Public Class OracleCirculationReportEntityDAL
    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ICirculationReportEntityDAL

    Private m_nbreEtiquette As Integer
    ''' <summary>
    ''' Shared by every instance; each public method logs through it just before wrapping an
    ''' exception into a DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger


    ''' <summary>
    ''' Template for DALException messages. {0} receives the operation name, and the caller appends
    ''' the original exception's message after the trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Report rows for objects of type 8 in one convention, one row per circulation record linked
    ''' through SYGID_CIRCULATIONADOSSIERPHYS, so an object with three circulation records gives
    ''' three rows. Classification is a left join, so a calendar without a code keeps its row with a
    ''' null in column 7. CreateDossierPhysiqueFromDataReader reads the 18 columns by position, so
    ''' reordering them needs the same change there. The text ends on a complete condition and a
    ''' space, so GetCirculationReport can append more ' and ...' clauses and an ORDER BY.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPHYSIQUE As String = "SELECT CONVENTION.CODE, OBJET.TITRE, SYGID_DOSSIERPHYSIQUE.VOLUME, " & _
    "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_UNITEADMINISTRATIVE.CODE, " & _
    "       CODECLASSIFICATION.CODE, CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
    "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " & _
    "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID" & _
    " " & _
    "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
    "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
    "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
    "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE" & _
    "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
    "        INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE" & _
    "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
    " " & _
    "WHERE  OBJET.IDCONVENTION = :IdConvention AND " & _
    "       OBJET.TYPE = 8 "

    ''' <summary>
    ''' Same 18-column layout as the folder query, so the same mapper reads it. Here the type 7
    ''' object takes its calendar, classification and unit from its parent through OBJET.IDPARENT.
    ''' OBJET2 is that parent row, which is why GetCirculationReport applies the unit restriction to
    ''' OBJET2 for this report. Circulation is joined through the document link table, so the rows
    ''' are the document's own circulation records, not the parent's.
    ''' </summary>
    Private Const SQLFETCHDOCUMENTPHYSIQUE As String = "SELECT	CONVENTION.CODE, OBJET.TITRE, SYGID_DOSSIERPHYSIQUE.VOLUME, " & _
    "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_UNITEADMINISTRATIVE.CODE, " & _
    "       CODECLASSIFICATION.CODE, CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
    "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " & _
    "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID" & _
    " " & _
    "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
    "        INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE" & _
    "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
    "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
    "        INNER JOIN OBJET OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
    "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
    "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
    "        INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE" & _
    "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
    " " & _
    "WHERE  OBJET.IDCONVENTION = :IdConvention AND " & _
    "       OBJET.TYPE = 7 "

    ''' <summary>
    ''' Comma-style join of 15 columns for objects of type 10. The convention is tested on OBJET1,
    ''' the container row, not on the summary's own object. CODECLASSIFICATION holds the start code
    ''' and CC1 the end code; both are inner conditions, so a summary lacking either code is left
    ''' out. Because the start-code table keeps its plain name, the Num range filter and sort 2 in
    ''' GetCirculationReport act on the start code. Column order must match
    ''' CreateContenuSommaireFromDataReader.
    ''' </summary>
    Private Const SQLFETCHCONTENUSOMMAIRE As String = "SELECT	CONVENTION.CODE, OBJET.TITRE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
    "       SYGID_CONTENANT.ETAT, SYGID_CONTENUSOMMAIRE.SUPPORT, CODECLASSIFICATION.CODE, CC1.CODE, " & _
    "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " & _
    "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID" & _
    " " & _
    "FROM	CONVENTION, OBJET OBJET1, OBJET, SYGID_CONTENANT, SYGID_UNITEADMINISTRATIVE, " & _
    "       CODECLASSIFICATION, CODECLASSIFICATION CC1, " & _
    "       SYGID_CONTENUSOMMAIRE, SYGID_CIRCULATIONACONTENUSOMM, SYGID_CIRCULATION" & _
    " " & _
    "WHERE	CONVENTION.OBJETID = OBJET1.IDCONVENTION AND " & _
    "       OBJET1.ID = SYGID_CONTENANT.IDCONTENANT AND " & _
    "       OBJET.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND " & _
    "       OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE AND " & _
    "       SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT  AND " & _
    "       SYGID_CONTENUSOMMAIRE.CLASSIFICATIONDEBUT = CODECLASSIFICATION.ID AND " & _
    "       SYGID_CONTENUSOMMAIRE.CLASSIFICATIONFIN = CC1.ID AND " & _
    "       SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE AND " & _
    "       SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION AND " & _
    "       OBJET1.IDCONVENTION = :IdConvention AND " & _
    "       OBJET.TYPE = 10 "

    ''' <summary>
    ''' DISTINCT gives one row per borrower value within the convention, with a null borrower
    ''' appearing at most once; no order is imposed.
    ''' </summary>
    Private Const SQLFETCHUSAGERSCIRCULATION As String = "SELECT DISTINCT EMPRUNTEUR FROM   SYGID_CIRCULATION" & _
    " WHERE  IDCONVENTION = :IdConvention "

    ''' <summary>
    ''' Nine columns read by CreateEmpruntFromDataReader for codes 1 and 2: convention code, object
    ''' id, type, calendar state, exemplar, rule id, reservation flag, checkout date and history
    ''' flag. The classification left join adds no selected column. GetStatsEmprunt appends its
    ''' state, reservation and date clauses after the closing type condition.
    ''' </summary>
    Private Const SQLFETCHEMPRUNTDossierPhysique As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.IDREGLE, " & _
                                                            "		SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE" & _
                                                            " FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
                                                            "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
                                                            "        INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " WHERE  OBJET.IDCONVENTION = :IdConvention AND " & _
                                                            "       OBJET.TYPE = 8 "

    ''' <summary>
    ''' Same nine columns as the folder statistics query. Here state, exemplar and rule come from
    ''' the parent's calendar through OBJET.IDPARENT, while the circulation records come from the
    ''' document's own link table.
    ''' </summary>
    Private Const SQLFETCHEMPRUNTDocumentPhysique As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.IDREGLE," & _
                                                            "        SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE" & _
                                                            " FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "        INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
                                                            "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID" & _
                                                            "        INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " WHERE  OBJET.IDCONVENTION = :IdConvention AND " & _
                                                            "       OBJET.TYPE = 7 "

    ''' <summary>
    ''' Eight columns read by CreateEmpruntFromDataReader for code 3. OBJET is the container here,
    ''' of type 9, so the convention test and the state filter apply to the container. Column 1 is
    ''' the summary id taken from the link table, so each circulation record of each summary in the
    ''' container gives one row.
    ''' </summary>
    Private Const SQLFETCHEMPRUNTContenuSommaire As String = "SELECT	CONVENTION.CODE, SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE, OBJET.TYPE, SYGID_CONTENANT.ETAT, SYGID_CONTENUSOMMAIRE.SUPPORT," & _
                                                            "        SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE" & _
                                                            " FROM	OBJET  INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "        INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT" & _
                                                            "        INNER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT" & _
                                                            "        INNER JOIN SYGID_CIRCULATIONACONTENUSOMM ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " WHERE	OBJET.IDCONVENTION = :IdConvention AND " & _
                                                            "       OBJET.TYPE = 9 "

    ''' <summary>
    ''' Loan-slip rows for type 8 objects. The query has no convention test because
    ''' GetBordereauEmprunt either restricts by circulation ids or appends the convention condition
    ''' itself. The DossierPhysique branch of CreateBordereauEmpruntFromDataReader reads columns 0
    ''' to 16 by position.
    ''' </summary>
    Private Const SQLFETCHBEDossierPhysique As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, OBJET.TITRE, " & _
                                                            "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                            "        SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR," & _
                                                            "        SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR," & _
                                                            "        SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE  " & _
                                                            "FROM	 OBJET " & _
                                                            "       INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                            "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
                                                            "        INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " " & _
                                                            "WHERE	 OBJET.TYPE = 8 "

    ''' <summary>
    ''' Column 1 is the parent OBJET2's id and column 4 the document's own id, so the mapped
    ''' entity's ID is the parent's. The OBJET2.TYPE = 8 test keeps only documents whose parent has
    ''' type 8. The 19 columns match the DocumentPhysique branch of
    ''' CreateBordereauEmpruntFromDataReader.
    ''' </summary>
    Private Const SQLFETCHBEDocumentPhysique As String = "SELECT CONVENTION.CODE, OBJET2.ID, OBJET.TYPE, OBJET2.TITRE," & _
                                                            "        OBJET.ID, OBJET.TITRE, CALENDRIER.ETAT," & _
                                                            "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                            "        SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR," & _
                                                            "        SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR," & _
                                                            "        SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE" & _
                                                            " FROM	OBJET " & _
                                                            "        INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "       INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET" & _
                                                            "        INNER JOIN OBJET OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                            "       INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " WHERE	OBJET.TYPE = 7 AND OBJET2.TYPE = 8 "

    ''' <summary>
    ''' 26 columns for containers (OBJET, type 9) and their summaries (OBJET2, type 10), with a
    ''' second unit alias for the summary's own unit. The extended location join is outer, so a
    ''' container without a location keeps its row with a null code in column 10. The SUPPORT join
    ''' is inner, so a summary whose support has no SUPPORT row is dropped even though no SUPPORT
    ''' column is selected. Since OBJET2 is the summary, GetBordereauEmprunt tests OBJET2.ID for
    ''' this kind.
    ''' </summary>
    Private Const SQLFETCHBEContenuSommaire As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, SYGID_CONTENANT.ETAT, SYGID_CONTENANT.NOCONTENANT," & _
                                                            "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION," & _
                                                            "        SYGID_CONTENANT.IDLOCALISATIONETENDUE, SYGID_TYPEDECONTENANT.CODE, SYGID_TYPEDECONTENANT.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE," & _
                                                            "        SYGID_CONTENUSOMMAIRE.SUPPORT," & _
                                                            "        SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE, OBJET2.TITRE," & _
                                                            "        SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION," & _
                                                            "       SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR," & _
                                                            "        SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR," & _
                                                            "        SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE" & _
                                                            " FROM	OBJET" & _
                                                            "        INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
                                                            "        INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE" & _
                                                            "        INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT" & _
                                                            "        INNER JOIN SYGID_TYPEDECONTENANT ON SYGID_CONTENANT.IDTYPEDECONTENANT = SYGID_TYPEDECONTENANT.IDTYPEDECONTENANT" & _
                                                            "        LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE" & _
                                                            "        INNER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT" & _
                                                            "        INNER JOIN SUPPORT ON SYGID_CONTENUSOMMAIRE.SUPPORT = SUPPORT.ID" & _
                                                            "        INNER JOIN OBJET OBJET2 ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = OBJET2.ID" & _
                                                            "        INNER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE" & _
                                                            "        INNER JOIN SYGID_CIRCULATIONACONTENUSOMM ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE" & _
                                                            "        INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION" & _
                                                            " WHERE  OBJET.TYPE = 9 AND OBJET2.TYPE = 10 "

    ''' <summary>
    ''' Builds one report query chosen by choixRapport, then appends in this order: title or
    ''' classification range, reservation states, object states, date criterion, unit restriction
    ''' and sort. The sort must come last because every other piece is a WHERE condition. Range,
    ''' state and date values are bound as parameters, while reservation letters and unit ids are
    ''' written into the text. Any other choixRapport sets no base query, so only the appended
    ''' clauses would remain.
    ''' </summary>
    Public Function GetCirculationReport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal choixRapport As String, ByVal typeRapport As String, ByVal CodeDe As String, ByVal CodeA As String, _
                                         ByVal seqDe As String, ByVal seqA As String, ByVal etatReservation() As String, ByVal etat() As String, _
                                         ByVal critere As Long, ByVal nbrJours As String, ByVal dateDu As Date, ByVal dateAu As Date, ByVal tri As Long, ByVal unitAdmList As List(Of Long)) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetCirculationReport
        Dim resultList As New List(Of CirculationReportEntity)
        Dim CommandeOracle As OracleCommand = New OracleCommand
        Dim dataReader As OracleDataReader = Nothing
        Dim i As Integer
        CommandeOracle.CommandType = CommandType.Text
        ' Connection and transaction come from Session; the oSession argument only reaches the row
        ' mappers.
        CommandeOracle.Connection = Session.Connection
        Session.BindToTransaction(CommandeOracle)
        Select Case choixRapport
            Case "Dossier physique"
                CommandeOracle.CommandText = SQLFETCHDOSSIERPHYSIQUE

            Case "Document physique"
                CommandeOracle.CommandText = SQLFETCHDOCUMENTPHYSIQUE

            Case "Contenu sommaire"
                CommandeOracle.CommandText = SQLFETCHCONTENUSOMMAIRE
        End Select

        ' Parameters are added in the same order as their placeholders appear in the text, so
        ' binding matches whether the provider binds by name or by position.
        OracleCommon.AddParamToCommand(CommandeOracle, "IdConvention", OracleDbType.Int64, idConvention)

        ' The range applies only when neither bound is 'TOUS'. With 'Alpha' it compares titles,
        ' with 'Num' classification codes, and both sides go through UPPER so case is ignored.
        ' BETWEEN includes both ends, so CodeDe 'a' and CodeA 'c' keep titles 'A', 'B' and exactly
        ' 'C', but not 'CA'. Any other typeRapport adds no range.
        If CodeDe <> "TOUS" And CodeA <> "TOUS" And typeRapport = "Alpha" Then
            CommandeOracle.CommandText &= " and UPPER(objet.titre) between UPPER(:de) and UPPER(:a)"
            OracleCommon.AddParamToCommand(CommandeOracle, "de", OracleDbType.Varchar2, CodeDe)
            OracleCommon.AddParamToCommand(CommandeOracle, "a", OracleDbType.Varchar2, CodeA)
        ElseIf CodeDe <> "TOUS" And CodeA <> "TOUS" And typeRapport = "Num" Then
            ' For 'Contenu sommaire' the plain CODECLASSIFICATION is the start code, so the range
            ' tests the start code only.
            CommandeOracle.CommandText &= " and UPPER(CODECLASSIFICATION.CODE) between UPPER(:de) and UPPER(:a)"
            OracleCommon.AddParamToCommand(CommandeOracle, "de", OracleDbType.Varchar2, CodeDe)
            OracleCommon.AddParamToCommand(CommandeOracle, "a", OracleDbType.Varchar2, CodeA)
            ' Each non-empty sequence bound is added only inside a Num classification range,
            ' except for content summaries, whose query has no CALENDRIER.
            If seqDe <> "" And choixRapport <> "Contenu sommaire" Then
                CommandeOracle.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                OracleCommon.AddParamToCommand(CommandeOracle, "seqde", OracleDbType.Varchar2, seqDe)
            End If
            If seqA <> "" And choixRapport <> "Contenu sommaire" Then
                CommandeOracle.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                OracleCommon.AddParamToCommand(CommandeOracle, "seqa", OracleDbType.Varchar2, seqA)
            End If
        End If

        ' Reservation states become a literal IN list. For example, {'Emprunt', 'Retour'} gives '
        ' AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in ('E','L') ', and 'Annulation' maps to 'A'.
        ' Empty, Nothing and 'Tous' entries are skipped, and when none remain no clause is added,
        ' so every reservation state passes.
        Dim critereSelected As Boolean = False
        Dim cmdEtatReserv As New StringBuilder
        cmdEtatReserv.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")

        For Each etatResv As String In etatReservation
            If etatResv <> "" And etatResv <> Nothing And etatResv <> "Tous" Then
                Select Case etatResv
                    Case "Emprunt"
                        cmdEtatReserv.Append("'E'")
                    Case "Réservation"
                        cmdEtatReserv.Append("'R'")
                    Case "Retour"
                        cmdEtatReserv.Append("'L'")
                    Case "Annulation"
                        cmdEtatReserv.Append("'A'")
                End Select
                cmdEtatReserv.Append(",")
                critereSelected = True
            End If
        Next
        If critereSelected Then
            ' Reached only when at least one entry was accepted, so the last character is always
            ' the comma written after that entry.
            cmdEtatReserv.Remove(cmdEtatReserv.Length - 1, 1)
            cmdEtatReserv.Append(") ")
            CommandeOracle.CommandText &= cmdEtatReserv.ToString
        End If

        ' Each accepted state gets its own parameter, :etat1, :etat2 and so on, numbered by i. The
        ' first writes ' AND (' when the array has more than one slot, later ones write ' OR ',
        ' and the group is closed after the loop. For a folder report, {'Actif', 'Inactif'} gives
        ' ' AND (CALENDRIER.ETAT = :etat1 OR CALENDRIER.ETAT = :etat2)' bound to 0 and 2. The
        ' parentheses keep the OR chain from loosening the earlier AND conditions.
        For Each etattype As String In etat
            If etattype <> "" And etattype <> Nothing And etattype <> "Tous" Then
                i = i + 1
                Select Case choixRapport
                    Case "Dossier physique", "Document physique"
                        If i > 1 Then
                            CommandeOracle.CommandText &= " OR CALENDRIER.ETAT = :etat" & i
                        Else
                            ' UBound counts array slots, not accepted entries, so {'Tous',
                            ' 'Actif'} still opens a parenthesis around a single test. The closing
                            ' check after the loop uses the same slot count, so the pair stays
                            ' balanced.
                            If UBound(etat) > 0 Then
                                CommandeOracle.CommandText &= " AND (CALENDRIER.ETAT = :etat" & i
                            Else
                                CommandeOracle.CommandText &= " AND CALENDRIER.ETAT = :etat" & i
                            End If
                        End If
                        ' Calendar states bind as 0 for Actif, 1 for Semi-Actif and 2 for Inactif,
                        ' the same numbering CreateDossierPhysiqueFromDataReader decodes.
                        If etattype = "Actif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 0)
                        ElseIf etattype = "Semi-Actif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 1)
                        ElseIf etattype = "Inactif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 2)
                        End If
                    Case "Contenu sommaire"
                        If i > 1 Then
                            CommandeOracle.CommandText &= " OR SYGID_CONTENANT.ETAT = :etat" & i
                        Else
                            If UBound(etat) > 0 Then
                                CommandeOracle.CommandText &= " AND (SYGID_CONTENANT.ETAT = :etat" & i
                            Else
                                CommandeOracle.CommandText &= " AND SYGID_CONTENANT.ETAT = :etat" & i
                            End If
                        End If
                        ' Container states use the reverse numbering, 2 for Actif and 0 for
                        ' Inactif, as CreateContenuSommaireFromDataReader decodes them.
                        If etattype = "Actif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 2)
                        ElseIf etattype = "Semi-Actif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 1)
                        ElseIf etattype = "Inactif" Then
                            OracleCommon.AddParamToCommand(CommandeOracle, "etat" & i, OracleDbType.Int64, 0)
                        End If
                End Select
            End If
        Next
        ' The group opened by the first accepted state is closed after the last one.
        If i > 0 AndAlso UBound(etat) > 0 Then
            CommandeOracle.CommandText &= ")"
        End If
        ' critere selects the date condition. 1 adds nothing. 2 keeps checkouts strictly before
        ' midnight of today minus nbrJours days, so '30' keeps loans older than thirty days. 3 and
        ' 4 apply an inclusive BETWEEN on checkout or on expected return, with dateDu and dateAu
        ' used as given. 5 keeps expected returns before today's midnight. Other values add
        ' nothing.
        Select Case critere
            Case 1
            Case 2
                CommandeOracle.CommandText &= " and sygid_circulation.sortie < :dateDepuis "
                ' CInt runs before the Try, so a non-numeric nbrJours raises an
                ' InvalidCastException directly to the caller instead of a DALException.
                OracleCommon.AddParamToCommand(CommandeOracle, "dateDepuis", OracleDbType.Date, Today.AddDays(-CInt(nbrJours)))
            Case 3
                CommandeOracle.CommandText &= " and sygid_circulation.sortie between :datedu and :dateau "
                OracleCommon.AddParamToCommand(CommandeOracle, "datedu", OracleDbType.Date, dateDu)
                OracleCommon.AddParamToCommand(CommandeOracle, "dateau", OracleDbType.Date, dateAu)
            Case 4
                CommandeOracle.CommandText &= " and sygid_circulation.retourprevu between :datedu and :dateau "
                OracleCommon.AddParamToCommand(CommandeOracle, "datedu", OracleDbType.Date, dateDu)
                OracleCommon.AddParamToCommand(CommandeOracle, "dateau", OracleDbType.Date, dateAu)
            Case 5
                CommandeOracle.CommandText &= " and sygid_circulation.retourprevu < :dateToday "
                OracleCommon.AddParamToCommand(CommandeOracle, "dateToday", OracleDbType.Date, Today)
        End Select

        ' GetStringUnitAdmGrantRead builds the restriction, and an empty list adds nothing.
        ' Documents are tested on their parent's unit (OBJET2), the unit the report selects.
        ' Folders and summaries are tested on their own object's unit.
        If unitAdmList.Count > 0 Then
            Dim objectName As String = "OBJET.IDUNITEADMINISTRATIVE"
            If choixRapport = "Document physique" Then objectName = "OBJET2.IDUNITEADMINISTRATIVE"
            CommandeOracle.CommandText &= Me.GetStringUnitAdmGrantRead(unitAdmList, objectName)
        End If

        ' Codes 1 to 6 sort by title, classification code, unit code, borrower, checkout date and
        ' expected return; any other value leaves the database order. For summaries, code 2 sorts
        ' by the start code.
        Select Case tri
            Case 1
                CommandeOracle.CommandText &= " ORDER BY OBJET.TITRE "
            Case 2
                CommandeOracle.CommandText &= " ORDER BY CODECLASSIFICATION.CODE "
            Case 3
                CommandeOracle.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE "
            Case 4
                CommandeOracle.CommandText &= " ORDER BY SYGID_CIRCULATION.EMPRUNTEUR "
            Case 5
                CommandeOracle.CommandText &= " ORDER BY SYGID_CIRCULATION.SORTIE "
            Case 6
                CommandeOracle.CommandText &= " ORDER BY SYGID_CIRCULATION.RETOURPREVU "
        End Select
        Try
            ' Folder and document rows share one mapper because their SELECT lists have the same
            ' 18 columns in the same order; summaries have their own 15-column layout. Rows are
            ' added in the order the query returns them.
            Select Case choixRapport
                Case "Dossier physique"
                    dataReader = CommandeOracle.ExecuteReader
                    While dataReader.Read()
                        resultList.Add(CreateDossierPhysiqueFromDataReader(oSession, dataReader))
                    End While
                Case "Document physique"
                    dataReader = CommandeOracle.ExecuteReader
                    While dataReader.Read()
                        resultList.Add(CreateDossierPhysiqueFromDataReader(oSession, dataReader))
                    End While
                Case "Contenu sommaire"
                    dataReader = CommandeOracle.ExecuteReader
                    While dataReader.Read()
                        resultList.Add(CreateContenuSommaireFromDataReader(oSession, dataReader))
                    End While
            End Select
        Catch ex As Exception
            ' Every report kind is logged and reported as 'GetDossierPhysiqueCirculation', and the
            ' original exception becomes the inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueCirculation'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueCirculation") & ex.Message, ex)
        Finally
            ' Runs on success and on failure: the reader is closed and disposed only if it is
            ' still open, and the command is disposed whenever it exists.
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not CommandeOracle Is Nothing Then
                CommandeOracle.Dispose()
            End If
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Runs one query per entry of typeObjet and adds every row to one list in loop order, so {3,
    ''' 1} gives summary rows before folder rows. Code 1 selects the DossierPhysique query, 2 the
    ''' DocumentPhysique one and 3 the ContenuSommaire one. The state and reservation clauses are
    ''' rebuilt on each pass because the state column and its numbering differ by kind. Each pass
    ''' uses a fresh command and closes its reader and command before the next; on failure the
    ''' Finally block releases the last pair.
    ''' </summary>
    Public Function GetStatsEmprunt(ByVal osession As DALSession, ByVal idconvention As Long, ByVal typeObjet() As Integer, ByVal etat() As String, ByVal etatReservation() As String, ByVal ucDateEmpruntDe As Date, ByVal ucDateEmpruntA As Date) As System.Collections.Generic.List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetStatsEmprunt
        Dim resultList As New List(Of CirculationReportEntity)
        Dim commandeOracle As New OracleCommand
        Dim dataReader As OracleDataReader = Nothing
        Try
            For Each unTypeObjet As Integer In typeObjet
                commandeOracle = New OracleCommand
                dataReader = Nothing
                commandeOracle.CommandType = CommandType.Text
                commandeOracle.Connection = Session.Connection
                Session.BindToTransaction(commandeOracle)
                ' Any code other than 1, 2 or 3 leaves the command with no query text.
                Select Case unTypeObjet
                    Case 1
                        commandeOracle.CommandText = SQLFETCHEMPRUNTDossierPhysique

                    Case 2
                        commandeOracle.CommandText = SQLFETCHEMPRUNTDocumentPhysique

                    Case 3
                        commandeOracle.CommandText = SQLFETCHEMPRUNTContenuSommaire
                End Select

                ' This is the only bound parameter besides the optional dates; state and
                ' reservation values are written into the text as literals.
                OracleCommon.AddParamToCommand(commandeOracle, "IdConvention", OracleDbType.Int64, idconvention)

                Dim critereSelected As Boolean = False
                Dim cmdEtatClause As New StringBuilder

                ' States go into a literal IN list. Codes 1 and 2 use calendar numbering (Actif 0,
                ' Semi-Actif 1, Inactif 2), and code 3 uses the reverse container numbering (Actif
                ' 2, Inactif 0). For example, {'Actif', 'Semi-Actif'} with code 3 gives ' AND
                ' SYGID_CONTENANT.ETAT in (2,1) '. Empty, Nothing and 'Tous' entries are skipped,
                ' and with none left no clause is added.
                Select Case unTypeObjet
                    Case 1, 2
                        cmdEtatClause.Append(" AND CALENDRIER.ETAT in (")
                        For Each etattype As String In etat
                            If etattype <> "" And etattype <> Nothing And etattype <> "Tous" Then
                                Select Case etattype
                                    Case "Actif"
                                        cmdEtatClause.Append("0")
                                    Case "Semi-Actif"
                                        cmdEtatClause.Append("1")
                                    Case "Inactif"
                                        cmdEtatClause.Append("2")
                                End Select
                                cmdEtatClause.Append(",")
                                critereSelected = True
                            End If
                        Next
                    Case 3
                        cmdEtatClause.Append(" AND SYGID_CONTENANT.ETAT in (")
                        For Each etattype As String In etat
                            If etattype <> "" And etattype <> Nothing And etattype <> "Tous" Then
                                Select Case etattype
                                    Case "Actif"
                                        cmdEtatClause.Append("2")
                                    Case "Semi-Actif"
                                        cmdEtatClause.Append("1")
                                    Case "Inactif"
                                        cmdEtatClause.Append("0")
                                End Select
                                cmdEtatClause.Append(",")
                                critereSelected = True
                            End If
                        Next
                End Select

                If critereSelected Then
                    cmdEtatClause.Remove(cmdEtatClause.Length - 1, 1)
                    cmdEtatClause.Append(") ")
                    commandeOracle.CommandText &= cmdEtatClause.ToString
                End If

                ' Reset so the reservation clause depends only on its own entries. This method
                ' maps 'Annulé', not 'Annulation', to 'A'.
                critereSelected = False
                Dim cmdEtatReserv As New StringBuilder
                cmdEtatReserv.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")

                For Each etatResv As String In etatReservation
                    If etatResv <> "" And etatResv <> Nothing And etatResv <> "Tous" Then
                        Select Case etatResv
                            Case "Emprunt"
                                cmdEtatReserv.Append("'E'")
                            Case "Réservation"
                                cmdEtatReserv.Append("'R'")
                            Case "Retour"
                                cmdEtatReserv.Append("'L'")
                            Case "Annulé"
                                cmdEtatReserv.Append("'A'")
                        End Select
                        cmdEtatReserv.Append(",")
                        critereSelected = True
                    End If
                Next
                If critereSelected Then
                    cmdEtatReserv.Remove(cmdEtatReserv.Length - 1, 1)
                    cmdEtatReserv.Append(") ")
                    commandeOracle.CommandText &= cmdEtatReserv.ToString
                End If


                ' A Date compared with Nothing is compared with its default value, so the checkout
                ' range applies only when both bounds are set. The upper bound moves one day later
                ' so checkouts after midnight of the last selected day still match. For example,
                ' ucDateEmpruntA at midnight of day D becomes midnight of D+1, and BETWEEN also
                ' keeps a checkout at exactly that instant.
                If ucDateEmpruntDe <> Nothing And ucDateEmpruntA <> Nothing Then
                    commandeOracle.CommandText &= " and SYGID_CIRCULATION.SORTIE between :ucDateEmpruntDe and :ucDateEmpruntA "
                    OracleCommon.AddParamToCommand(commandeOracle, "ucDateEmpruntDe", OracleDbType.Date, ucDateEmpruntDe)
                    OracleCommon.AddParamToCommand(commandeOracle, "ucDateEmpruntA", OracleDbType.Date, ucDateEmpruntA.AddDays(1))
                End If

                dataReader = commandeOracle.ExecuteReader
                While dataReader.Read()
                    ' The loop's code is passed on, and it decides which column layout
                    ' CreateEmpruntFromDataReader reads.
                    resultList.Add(CreateEmpruntFromDataReader(osession, dataReader, unTypeObjet))
                End While
                ' Closing here lets the next pass open its own reader and command; the Finally
                ' block only covers the pair that is current when it runs.
                dataReader.Close()
                commandeOracle.Dispose()

            Next
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsEmprunt'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetStatsEmprunt") & ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not commandeOracle Is Nothing Then
                commandeOracle.Dispose()
            End If
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Lists the distinct borrowers of a convention; each entity carries only OSession and
    ''' Emprunteur. The command is prepared before the Try, so only execution and reading failures
    ''' are logged and wrapped.
    ''' </summary>
    Public Function GetUsagersCirculation(ByVal oSession As DALSession, ByVal idConvention As Long) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetUsagersCirculation
        Dim resultList As New List(Of CirculationReportEntity)
        Dim CommandeOracle As OracleCommand = New OracleCommand
        Dim dataReader As OracleDataReader = Nothing
        CommandeOracle.CommandType = CommandType.Text
        CommandeOracle.Connection = Session.Connection
        Session.BindToTransaction(CommandeOracle)
        CommandeOracle.CommandText = SQLFETCHUSAGERSCIRCULATION
        OracleCommon.AddParamToCommand(CommandeOracle, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            dataReader = CommandeOracle.ExecuteReader
            While dataReader.Read()
                resultList.Add(CreateUsagersFromDataReader(oSession, dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUsagersCirculation'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetUsagersCirculation") & ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not CommandeOracle Is Nothing Then
                CommandeOracle.Dispose()
            End If
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Collects loan-slip rows for three kinds, each with its own query and mapper branch. With
    ''' TraitementParCirculation set, rows are chosen only by the circulation ids in selectionMult.
    ''' Otherwise they are limited to the convention and narrowed by checkout dates, object ids,
    ''' units, reservation state and object state. In circulation mode an empty selectionMult adds
    ''' no condition at all, so every row the joins and type tests allow comes back, across all
    ''' conventions.
    ''' </summary>
    Public Function GetBordereauEmprunt(ByVal osession As DALSession, ByVal TraitementParCirculation As Boolean, ByVal idconvention As Long, ByVal selectionMult As List(Of String), ByVal selectionUniteAdm As List(Of Long), ByVal etatCirculation() As String, ByVal DateEmpruntDe As Date, ByVal DateEmpruntA As Date, ByVal etat() As String) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetBordereauEmprunt

        Dim resultList As New List(Of CirculationReportEntity)
        Dim commandeOracle As OracleCommand = New OracleCommand
        Dim dataReader As OracleDataReader = Nothing
        ' The order of this array is the order in which each kind's rows appear in the result.
        Dim tableOfTypeObjet() As Integer = {GEDObjetTypes.DossierPhysique, GEDObjetTypes.DocumentPhysique, GEDObjetTypes.ContenuSommaire}

        Try
            For Each typeobjet As Integer In tableOfTypeObjet
                ' Each kind gets a fresh command, since each query has its own text and parameter
                ' set.
                commandeOracle = New OracleCommand
                dataReader = Nothing
                commandeOracle.CommandType = CommandType.Text
                commandeOracle.Connection = Session.Connection
                Session.BindToTransaction(commandeOracle)

                Select Case typeobjet
                    Case GEDObjetTypes.DossierPhysique
                        commandeOracle.CommandText = SQLFETCHBEDossierPhysique
                    Case GEDObjetTypes.DocumentPhysique
                        commandeOracle.CommandText = SQLFETCHBEDocumentPhysique
                    Case GEDObjetTypes.ContenuSommaire
                        commandeOracle.CommandText = SQLFETCHBEContenuSommaire
                End Select
                If TraitementParCirculation = True Then
                    ' selectionMult holds circulation ids here and object ids in the other branch.
                    ' In both branches its entries bind as Varchar2 parameters named idSelection0,
                    ' idSelection1 and so on. For example, {'12', '15'} gives ' AND
                    ' (SYGID_CIRCULATION.IDCIRCULATION in (:idSelection0,:idSelection1)) '.
                    If selectionMult.Count > 0 Then
                        Dim commandSelect As New StringBuilder
                        commandSelect.Append(" AND (SYGID_CIRCULATION.IDCIRCULATION in (")
                        Dim paramIndex As Integer = 0
                        For Each idCirculation As String In selectionMult

                            commandSelect.Append(":idSelection" & paramIndex & ",")
                            OracleCommon.AddParamToCommand(commandeOracle, "idSelection" & paramIndex, OracleDbType.Varchar2, idCirculation)
                            paramIndex += 1
                        Next
                        ' This block runs only for a non-empty list, so there is always a trailing
                        ' comma after the last placeholder to remove.
                        commandSelect.Remove(commandSelect.Length - 1, 1)
                        commandSelect.Append(")) ")
                        commandeOracle.CommandText &= commandSelect.ToString
                    End If
                Else
                    ' The slip queries carry no convention test of their own, so it is added here.
                    ' It is bound before any other parameter, keeping placeholder and parameter
                    ' order aligned.
                    commandeOracle.CommandText &= " AND OBJET.IDCONVENTION = :IdConvention "
                    OracleCommon.AddParamToCommand(commandeOracle, "IdConvention", OracleDbType.Int64, idconvention)

                    ' The same one-day extension as in GetStatsEmprunt: the end bound moves to the
                    ' next midnight so the whole last selected day counts.
                    If DateEmpruntDe <> Nothing And DateEmpruntA <> Nothing Then
                        commandeOracle.CommandText &= " AND SYGID_CIRCULATION.SORTIE BETWEEN :DateEmpruntDe AND :DateEmpruntA"
                        OracleCommon.AddParamToCommand(commandeOracle, "DateEmpruntDe", OracleDbType.Date, DateEmpruntDe)
                        OracleCommon.AddParamToCommand(commandeOracle, "DateEmpruntA", OracleDbType.Date, DateEmpruntA.AddDays(1))
                    End If

                    If selectionMult.Count > 0 Then
                        Dim commandSelect As New StringBuilder
                        ' The selected ids test the object being picked: OBJET.ID for folders and
                        ' documents, and OBJET2.ID, the summary row, for summaries.
                        Select Case typeobjet
                            Case GEDObjetTypes.DocumentPhysique, GEDObjetTypes.DossierPhysique
                                commandSelect.Append(" AND (OBJET.ID in (")
                            Case GEDObjetTypes.ContenuSommaire
                                commandSelect.Append(" AND (OBJET2.ID in (")
                        End Select

                        Dim paramIndex As Integer = 0
                        For Each id As String In selectionMult

                            commandSelect.Append(":idSelection" & paramIndex & ",")
                            OracleCommon.AddParamToCommand(commandeOracle, "idSelection" & paramIndex, OracleDbType.Varchar2, id)
                            paramIndex += 1
                        Next
                        commandSelect.Remove(commandSelect.Length - 1, 1)
                        commandSelect.Append(")) ")
                        commandeOracle.CommandText &= commandSelect.ToString
                    End If

                    If selectionUniteAdm.Count > 0 Then
                        Dim objectName As String = "OBJET.IDUNITEADMINISTRATIVE"
                        ' When typeobjet equals 10 the unit test applies to OBJET2. Otherwise it
                        ' applies to OBJET, which in the document query is the document row, not
                        ' the parent whose unit is selected.
                        If typeobjet = 10 Then objectName = "OBJET2.IDUNITEADMINISTRATIVE"
                        commandeOracle.CommandText &= Me.GetStringUnitAdmGrantRead(selectionUniteAdm, objectName)
                    End If

                    ' Only 'Emprunt' (E) and 'Réservation' (R) produce letters here. Empty,
                    ' Nothing and 'Tous' entries are skipped, and with none left every reservation
                    ' state passes.
                    Dim critereSelected As Boolean = False
                    Dim cmdEtatReservation As New StringBuilder
                    cmdEtatReservation.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")

                    For Each etatCirc As String In etatCirculation
                        If etatCirc <> "" And etatCirc <> Nothing And etatCirc <> "Tous" Then
                            Select Case etatCirc
                                Case "Emprunt"
                                    cmdEtatReservation.Append("'E'")
                                Case "Réservation"
                                    cmdEtatReservation.Append("'R'")
                            End Select
                            cmdEtatReservation.Append(",")
                            critereSelected = True
                        End If
                    Next

                    If critereSelected Then
                        cmdEtatReservation.Remove(cmdEtatReservation.Length - 1, 1)
                        cmdEtatReservation.Append(") ")
                        commandeOracle.CommandText &= cmdEtatReservation.ToString
                    End If

                    '''''''ETAT''''''
                    critereSelected = False
                    Dim cmdEtat As New StringBuilder
                    ' The same literal state lists as GetStatsEmprunt: calendar numbering for
                    ' folders and documents, reversed container numbering for summaries.
                    Select Case typeobjet
                        Case GEDObjetTypes.DocumentPhysique, GEDObjetTypes.DossierPhysique
                            cmdEtat.Append(" AND CALENDRIER.ETAT in (")
                            For Each etattype As String In etat
                                If etattype <> "" And etattype <> Nothing And etattype <> "Tous" Then
                                    Select Case etattype
                                        Case "Actif"
                                            cmdEtat.Append("0")
                                        Case "Semi-Actif"
                                            cmdEtat.Append("1")
                                        Case "Inactif"
                                            cmdEtat.Append("2")
                                    End Select
                                    cmdEtat.Append(",")
                                    critereSelected = True
                                End If
                            Next
                        Case GEDObjetTypes.ContenuSommaire
                            cmdEtat.Append(" AND SYGID_CONTENANT.ETAT in (")
                            For Each etattype As String In etat
                                If etattype <> "" And etattype <> Nothing And etattype <> "Tous" Then
                                    Select Case etattype
                                        Case "Actif"
                                            cmdEtat.Append("2")
                                        Case "Semi-Actif"
                                            cmdEtat.Append("1")
                                        Case "Inactif"
                                            cmdEtat.Append("0")
                                    End Select
                                    cmdEtat.Append(",")
                                    critereSelected = True
                                End If
                            Next
                    End Select
                    If critereSelected Then
                        cmdEtat.Remove(cmdEtat.Length - 1, 1)
                        cmdEtat.Append(") ")
                        commandeOracle.CommandText &= cmdEtat.ToString
                    End If
                End If

                ' Runs in both modes; the mapper receives the loop's kind so it reads the right
                ' column layout.
                dataReader = commandeOracle.ExecuteReader
                While dataReader.Read()
                    resultList.Add(CreateBordereauEmpruntFromDataReader(osession, dataReader, typeobjet))
                End While
                dataReader.Close()
                commandeOracle.Dispose()

            Next
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauEmprunt'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetBordereauEmprunt") & ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not commandeOracle Is Nothing Then
                commandeOracle.Dispose()
            End If
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Maps one row of the folder or document report query by column position, 0 to 17. Nullable
    ''' columns are checked first and left at the entity's defaults when null, and text columns pass
    ''' through BaseDAL.EncodeString. State (4), exemplar (5) and ID (17) are read without a null
    ''' check, so those columns must hold values. After the ID is set, one lookup per row fills
    ''' CalendrierCodeClassComplet, so n rows cost n extra calls.
    ''' </summary>
    Private Function CreateDossierPhysiqueFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As CirculationReportEntity
        Dim dossier As New CirculationReportEntity()

        With objReader

            dossier.OSession = oSession

            If Not .IsDBNull(0) Then
                dossier.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                DirectCast(dossier, GEDObjet).Titre = BaseDAL.EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                ' Volume is converted through its text form, so a fractional NUMBER such as 2.5
                ' makes Long.Parse throw.
                dossier.Volume = Long.Parse(.GetDecimal(2).ToString)
            End If

            If Not .IsDBNull(3) Then
                DirectCast(dossier, GEDObjet).DateOuverture = .GetDateTime(3)
            End If

            ' States 0 to 4 map to labels; any other value leaves Etat unset.
            Select Case .GetDecimal(4)
                Case 0
                    dossier.Etat = "Actif"
                Case 1
                    dossier.Etat = "Semi-Actif"
                Case 2
                    dossier.Etat = "Inactif"
                Case 3
                    dossier.Etat = "Détruit"
                Case 4
                    dossier.Etat = "Versé"
            End Select

            ' Exemplar 1 maps to 'S' and 2 to 'P'; other values leave TypeExemplaire unset.
            Select Case .GetDecimal(5)
                Case 1
                    dossier.TypeExemplaire = "S"
                Case 2
                    dossier.TypeExemplaire = "P"
            End Select

            If Not .IsDBNull(6) Then
                dossier.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                dossier.CodeClass = BaseDAL.EncodeString(.GetString(7))
            End If

            ' In both report queries column 8 is CALENDRIER.IDREGLE, and its value is stored in
            ' Support as text.
            If Not .IsDBNull(8) Then
                dossier.Support = CStr(.GetInt64(8))
            End If

            If Not .IsDBNull(9) Then
                dossier.NumeroSequence = BaseDAL.EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                dossier.UniteAdm_Description = BaseDAL.EncodeString(.GetString(10))
            End If

            If Not .IsDBNull(11) Then
                dossier.Emprunteur = BaseDAL.EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                dossier.Courriel = BaseDAL.EncodeString(.GetString(12))
            End If
            If Not .IsDBNull(13) Then
                dossier.Telephone = BaseDAL.EncodeString(.GetString(13))
            End If
            If Not .IsDBNull(14) Then
                dossier.ReservationEmprunt = BaseDAL.EncodeString(.GetString(14))
            End If
            If Not .IsDBNull(15) Then
                dossier.Sortie = .GetDateTime(15)
            End If
            If Not .IsDBNull(16) Then
                dossier.RetourPrevue = .GetDateTime(16)
            End If

            ' The ID must be set before the lookup below, which uses it as its key.
            DirectCast(dossier, GEDObjet).ID = .GetInt64(17)

            dossier.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(DirectCast(dossier, GEDObjet).ID)

        End With

        Return dossier
    End Function

    ''' <summary>
    ''' Maps one row of the summary report query, 15 columns. The state in column 4 is read as text
    ''' with no null check and decoded with container numbering: 0 is Inactif, 2 is Actif (the
    ''' reverse of calendar states), and 4 is 'Archives'. Other values leave Etat unset.
    ''' </summary>
    Private Function CreateContenuSommaireFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As CirculationReportEntity
        Dim contenuSommaire As New CirculationReportEntity()

        With objReader
            contenuSommaire.OSession = oSession

            If Not .IsDBNull(0) Then
                contenuSommaire.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                DirectCast(contenuSommaire, GEDObjet).Titre = BaseDAL.EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                contenuSommaire.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                contenuSommaire.UniteAdm_Description = BaseDAL.EncodeString(.GetString(3))
            End If

            Select Case BaseDAL.EncodeString(.GetString(4))

                Case "0"
                    contenuSommaire.Etat = "Inactif"
                Case "1"
                    contenuSommaire.Etat = "Semi-Actif"
                Case "2"
                    contenuSommaire.Etat = "Actif"
                Case "3"
                    contenuSommaire.Etat = "Détruit"
                Case "4"
                    contenuSommaire.Etat = "Archives"
            End Select

            ' Column 5 is SYGID_CONTENUSOMMAIRE.SUPPORT, kept as the text of its numeric value.
            If Not .IsDBNull(5) Then
                contenuSommaire.SupportContenuSomm = CStr(.GetInt64(5))
            End If

            ' Columns 6 and 7 are the start and end classification codes, from CODECLASSIFICATION
            ' and its CC1 alias.
            If Not .IsDBNull(6) Then
                contenuSommaire.CodeClassdeb = BaseDAL.EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                contenuSommaire.CodeClassfin = BaseDAL.EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                contenuSommaire.Emprunteur = BaseDAL.EncodeString(.GetString(8))
            End If
            If Not .IsDBNull(9) Then
                contenuSommaire.Courriel = BaseDAL.EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                contenuSommaire.Telephone = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                contenuSommaire.ReservationEmprunt = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then
                contenuSommaire.Sortie = .GetDateTime(12)
            End If
            If Not .IsDBNull(13) Then
                contenuSommaire.RetourPrevue = .GetDateTime(13)
            End If
            DirectCast(contenuSommaire, GEDObjet).ID = .GetInt64(14)
        End With

        Return contenuSommaire
    End Function

    ''' <summary>
    ''' The distinct-borrower query returns only this one column, so every other field keeps its
    ''' default.
    ''' </summary>
    Private Function CreateUsagersFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As CirculationReportEntity
        Dim usagers As New CirculationReportEntity()

        With objReader
            usagers.OSession = oSession

            If Not .IsDBNull(0) Then
                usagers.Emprunteur = BaseDAL.EncodeString(.GetString(0))
            End If
        End With

        Return usagers
    End Function

    ''' <summary>
    ''' Maps a statistics row. The code passed by GetStatsEmprunt selects the layout: 1 and 2 read
    ''' the nine-column calendar layout, and 3 reads the eight-column container layout, where each
    ''' later column sits one position earlier. The entity's TypeObjet receives that code, not the
    ''' database type in column 2, and only when column 2 is non-null. Any other code leaves
    ''' everything after column 2 unread.
    ''' </summary>
    Private Function CreateEmpruntFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal typeObjet As Integer) As CirculationReportEntity
        Dim Emprunt As New CirculationReportEntity()

        With objReader

            Emprunt.OSession = oSession

            If Not .IsDBNull(0) Then
                Emprunt.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                DirectCast(Emprunt, GEDObjet).ID = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                Emprunt.TypeObjet = typeObjet
            End If


            Select Case typeObjet
                Case 1, 2
                    ' State and exemplar are read without a null check, so these columns must hold
                    ' values; unlisted values leave the fields unset.
                    Select Case .GetDecimal(3)
                        Case 0
                            Emprunt.Etat = "Actif"
                        Case 1
                            Emprunt.Etat = "Semi-Actif"
                        Case 2
                            Emprunt.Etat = "Inactif"
                        Case 3
                            Emprunt.Etat = "Détruit"
                        Case 4
                            Emprunt.Etat = "Versé"
                    End Select

                    Select Case .GetDecimal(4)
                        Case 1
                            Emprunt.TypeExemplaire = "S"
                        Case 2
                            Emprunt.TypeExemplaire = "P"
                    End Select

                    ' Column 5 is the calendar rule id. When its text contains ', ', it is split
                    ' on commas, each piece is trimmed and the pieces are rejoined with ', ', so
                    ' 'a,  b' becomes 'a, b'. Otherwise the text is copied as it is. SupportDescr
                    ' ends up holding the last piece, and a null column leaves SupportDescription
                    ' empty.
                    If Not .IsDBNull(5) Then

                        Emprunt.Support = CStr(.GetInt64(5))
                        If Not String.IsNullOrEmpty(Emprunt.Support) AndAlso Emprunt.Support.Contains(", ") Then
                            Dim listSupport As String = Emprunt.Support
                            Dim tabSupports As String() = listSupport.Split(","c)
                            Dim supportDescription As String = String.Empty
                            For Each supportDescr As String In tabSupports
                                Emprunt.SupportDescr = supportDescr.Trim()
                                If (String.IsNullOrEmpty(supportDescription)) Then
                                    supportDescription = Emprunt.SupportDescr
                                Else
                                    supportDescription &= ", " & Emprunt.SupportDescr
                                End If
                            Next

                            Emprunt.SupportDescription = supportDescription
                        Else
                            Emprunt.SupportDescr = Emprunt.Support
                            Emprunt.SupportDescription = Emprunt.SupportDescr
                        End If
                    Else
                        Emprunt.SupportDescription = String.Empty
                    End If


                    If Not .IsDBNull(6) Then
                        Emprunt.ReservationEmprunt = BaseDAL.EncodeString(.GetString(6))
                    End If
                    If Not .IsDBNull(7) Then
                        Emprunt.Sortie = .GetDateTime(7)
                    End If
                    If Not .IsDBNull(8) Then
                        Emprunt.EnHistorique = BaseDAL.EncodeString(.GetString(8))
                    End If

                Case 3

                    ' The container state is decoded from text with the reverse numbering of
                    ' SYGID_CONTENANT, and this column is read without a null check. Summaries
                    ' have no exemplar, so TypeExemplaire is set to empty.
                    Select Case BaseDAL.EncodeString(.GetString(3))
                        Case "0"
                            Emprunt.Etat = "Inactif"
                        Case "1"
                            Emprunt.Etat = "Semi-Actif"
                        Case "2"
                            Emprunt.Etat = "Actif"
                        Case "3"
                            Emprunt.Etat = "Détruit"
                        Case "4"
                            Emprunt.Etat = "Archives"
                    End Select

                    Emprunt.TypeExemplaire = String.Empty

                    If Not .IsDBNull(4) Then
                        Emprunt.SupportContenuSomm = CStr(.GetInt64(4))
                    End If

                    ' SupportDescription mirrors the support text when it is present and is empty
                    ' otherwise, so this layout never leaves it unset.
                    If Not .IsDBNull(4) Then
                        Emprunt.SupportDescription = Emprunt.SupportContenuSomm
                    Else
                        Emprunt.SupportDescription = String.Empty
                    End If


                    If Not .IsDBNull(5) Then
                        Emprunt.ReservationEmprunt = BaseDAL.EncodeString(.GetString(5))
                    End If
                    If Not .IsDBNull(6) Then
                        Emprunt.Sortie = .GetDateTime(6)
                    End If
                    If Not .IsDBNull(7) Then
                        Emprunt.EnHistorique = BaseDAL.EncodeString(.GetString(7))
                    End If
            End Select
        End With

        Return Emprunt
    End Function

    ''' <summary>
    ''' Maps one loan-slip row. TypeObjet, the kind GetBordereauEmprunt is querying, selects one of
    ''' three column layouts, while column 2 stores the database type on the entity. The state is
    ''' captured first and decoded after the other fields: calendar numbering for folders and
    ''' documents, container numbering for summaries. A kind matching no case yields an entity with
    ''' only session, convention, ID and type set.
    ''' </summary>
    Private Function CreateBordereauEmpruntFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal TypeObjet As Integer) As CirculationReportEntity
        Dim BEmprunt As New CirculationReportEntity()
        Dim etat As String = Nothing

        With objReader
            BEmprunt.OSession = oSession

            If Not .IsDBNull(0) Then
                BEmprunt.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                DirectCast(BEmprunt, GEDObjet).ID = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                BEmprunt.TypeObjet = Long.Parse(.GetDecimal(2).ToString)
            End If

            Select Case TypeObjet
                Case GEDObjetTypes.DossierPhysique
                    If Not .IsDBNull(3) Then
                        etat = CStr(.GetDecimal(3))
                    End If
                    If Not .IsDBNull(4) Then
                        BEmprunt.ObjetTitre = BaseDAL.EncodeString(.GetString(4))
                    End If
                    If Not .IsDBNull(5) Then
                        DirectCast(BEmprunt, GEDObjet).CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(5))
                    End If
                    If Not .IsDBNull(6) Then
                        BEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(.GetString(6))
                    End If

                    ' Folders look up the code class by their own ID, taken from column 1.
                    BEmprunt.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(DirectCast(BEmprunt, GEDObjet).ID)

                    If Not .IsDBNull(7) Then
                        BEmprunt.IdCirculation = .GetInt64(7)
                    End If

                    If Not .IsDBNull(8) Then
                        BEmprunt.ReservationEmprunt = BaseDAL.EncodeString(.GetString(8))
                    End If

                    If Not .IsDBNull(9) Then
                        BEmprunt.Emprunteur = BaseDAL.EncodeString(.GetString(9))
                    End If

                    If Not .IsDBNull(10) Then
                        BEmprunt.Sortie = .GetDateTime(10)
                    End If

                    If Not .IsDBNull(11) Then
                        BEmprunt.RetourPrevue = .GetDateTime(11)
                    End If

                    If Not .IsDBNull(12) Then
                        BEmprunt.Retour = .GetDateTime(12)
                    End If

                    If Not .IsDBNull(13) Then
                        BEmprunt.Telephone = BaseDAL.EncodeString(.GetString(13))
                    End If

                    If Not .IsDBNull(14) Then
                        BEmprunt.Poste = BaseDAL.EncodeString(.GetString(14))
                    End If

                    If Not .IsDBNull(15) Then
                        BEmprunt.Courriel = BaseDAL.EncodeString(.GetString(15))
                    End If

                    If Not .IsDBNull(16) Then
                        BEmprunt.Remarque = BaseDAL.EncodeString(.GetString(16))
                    End If

                    ' A null state leaves etat as Nothing, which matches no case, so Etat stays
                    ' unset.
                    Select Case etat
                        Case "0"
                            BEmprunt.Etat = "Actif"
                        Case "1"
                            BEmprunt.Etat = "Semi-Actif"
                        Case "2"
                            BEmprunt.Etat = "Inactif"
                        Case "3"
                            BEmprunt.Etat = "Détruit"
                        Case "4"
                            BEmprunt.Etat = "Versé"
                    End Select

                Case GEDObjetTypes.DocumentPhysique
                    ' For documents, column 1 held the parent's ID (OBJET2.ID), so ObjetTitre is
                    ' the parent's title. The document's own id and title go to IdDocumentPhysique
                    ' and TitreDocumentPhysique.
                    If Not .IsDBNull(3) Then
                        BEmprunt.ObjetTitre = BaseDAL.EncodeString(.GetString(3))
                    End If
                    If Not .IsDBNull(4) Then
                        BEmprunt.IdDocumentPhysique = .GetInt64(4)
                    End If
                    If Not .IsDBNull(5) Then
                        BEmprunt.TitreDocumentPhysique = BaseDAL.EncodeString(.GetString(5))
                    End If
                    If Not .IsDBNull(6) Then
                        etat = CStr(.GetDecimal(6))
                    End If
                    If Not .IsDBNull(7) Then
                        DirectCast(BEmprunt, GEDObjet).CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(7))
                    End If
                    If Not .IsDBNull(8) Then
                        BEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(.GetString(8))
                    End If

                    ' The lookup key is the parent's ID, so the document gets its parent's code
                    ' class.
                    BEmprunt.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(DirectCast(BEmprunt, GEDObjet).ID)

                    If Not .IsDBNull(9) Then
                        BEmprunt.IdCirculation = .GetInt64(9)
                    End If

                    If Not .IsDBNull(10) Then
                        BEmprunt.ReservationEmprunt = BaseDAL.EncodeString(.GetString(10))
                    End If

                    If Not .IsDBNull(11) Then
                        BEmprunt.Emprunteur = BaseDAL.EncodeString(.GetString(11))
                    End If

                    If Not .IsDBNull(12) Then
                        BEmprunt.Sortie = .GetDateTime(12)
                    End If

                    If Not .IsDBNull(13) Then
                        BEmprunt.RetourPrevue = .GetDateTime(13)
                    End If

                    If Not .IsDBNull(14) Then
                        BEmprunt.Retour = .GetDateTime(14)
                    End If

                    If Not .IsDBNull(15) Then
                        BEmprunt.Telephone = BaseDAL.EncodeString(.GetString(15))
                    End If

                    If Not .IsDBNull(16) Then
                        BEmprunt.Poste = BaseDAL.EncodeString(.GetString(16))
                    End If

                    If Not .IsDBNull(17) Then
                        BEmprunt.Courriel = BaseDAL.EncodeString(.GetString(17))
                    End If

                    If Not .IsDBNull(18) Then
                        BEmprunt.Remarque = BaseDAL.EncodeString(.GetString(18))
                    End If

                    Select Case etat
                        Case "0"
                            BEmprunt.Etat = "Actif"
                        Case "1"
                            BEmprunt.Etat = "Semi-Actif"
                        Case "2"
                            BEmprunt.Etat = "Inactif"
                        Case "3"
                            BEmprunt.Etat = "Détruit"
                        Case "4"
                            BEmprunt.Etat = "Versé"
                    End Select


                Case GEDObjetTypes.ContenuSommaire

                    ' For summaries the entity's ID is the container's (OBJET.ID); the summary's
                    ' own id and title come from columns 12 and 13.
                    If Not .IsDBNull(3) Then
                        etat = BaseDAL.EncodeString(.GetString(3))
                    End If

                    If Not .IsDBNull(4) Then
                        BEmprunt.NoContenant = BaseDAL.EncodeString(.GetString(4))
                    End If
                    If Not .IsDBNull(5) Then
                        DirectCast(BEmprunt, GEDObjet).CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(5))
                    End If
                    If Not .IsDBNull(6) Then
                        BEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(.GetString(6))
                    End If

                    If Not .IsDBNull(7) Then
                        BEmprunt.IdLocalisationEtendue = .GetInt64(7)
                    End If

                    ' Code and description are joined with '-', so 'B' and 'Boîte' give 'B-Boîte';
                    ' if either is null, TypeContenant stays unset.
                    If Not .IsDBNull(8) And Not .IsDBNull(9) Then
                        BEmprunt.TypeContenant = BaseDAL.EncodeString(.GetString(8)) & "-" & BaseDAL.EncodeString(.GetString(9))
                    End If

                    If Not .IsDBNull(10) Then
                        BEmprunt.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(10))
                    End If

                    If Not .IsDBNull(11) Then
                        BEmprunt.SupportContenuSomm = CStr(.GetInt64(11))
                    End If

                    If Not .IsDBNull(12) Then
                        BEmprunt.IdContenuSommaire = .GetInt64(12)
                    End If

                    If Not .IsDBNull(13) Then
                        BEmprunt.TitreContenuSommaire = BaseDAL.EncodeString(.GetString(13))
                    End If

                    If Not .IsDBNull(14) Then
                        BEmprunt.CodeUnitAdmin2 = BaseDAL.EncodeString(.GetString(14))
                    End If

                    If Not .IsDBNull(15) Then
                        BEmprunt.DescrUnitAdmin2 = BaseDAL.EncodeString(.GetString(15))
                    End If

                    If Not .IsDBNull(16) Then
                        BEmprunt.IdCirculation = .GetInt64(16)
                    End If

                    If Not .IsDBNull(17) Then
                        BEmprunt.ReservationEmprunt = BaseDAL.EncodeString(.GetString(17))
                    End If

                    If Not .IsDBNull(18) Then
                        BEmprunt.Emprunteur = BaseDAL.EncodeString(.GetString(18))
                    End If

                    If Not .IsDBNull(19) Then
                        BEmprunt.Sortie = .GetDateTime(19)
                    End If

                    If Not .IsDBNull(20) Then
                        BEmprunt.RetourPrevue = .GetDateTime(20)
                    End If

                    If Not .IsDBNull(21) Then
                        BEmprunt.Retour = .GetDateTime(21)
                    End If

                    If Not .IsDBNull(22) Then
                        BEmprunt.Telephone = BaseDAL.EncodeString(.GetString(22))
                    End If

                    If Not .IsDBNull(23) Then
                        BEmprunt.Poste = BaseDAL.EncodeString(.GetString(23))
                    End If

                    If Not .IsDBNull(24) Then
                        BEmprunt.Courriel = BaseDAL.EncodeString(.GetString(24))
                    End If

                    If Not .IsDBNull(25) Then
                        BEmprunt.Remarque = BaseDAL.EncodeString(.GetString(25))
                    End If

                    ' Decoding reads column 3 again directly, so this branch needs a non-null
                    ' container state. Container numbering gives 0 Inactif, 2 Actif and 4
                    ' 'Archives'.
                    Select Case BaseDAL.EncodeString(.GetString(3))
                        Case "0"
                            BEmprunt.Etat = "Inactif"
                        Case "1"
                            BEmprunt.Etat = "Semi-Actif"
                        Case "2"
                            BEmprunt.Etat = "Actif"
                        Case "3"
                            BEmprunt.Etat = "Détruit"
                        Case "4"
                            BEmprunt.Etat = "Archives"
                    End Select

            End Select
        End With

        Return BEmprunt
    End Function

#Region "toolbox"
    ''' <summary>
    ''' Returns a fragment that keeps rows whose unit column is null or equals one of the listed
    ''' ids, with the ids written as literals. For example, {3, 7} with
    ''' 'OBJET.IDUNITEADMINISTRATIVE' gives ' AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR
    ''' OBJET.IDUNITEADMINISTRATIVE=3 OR OBJET.IDUNITEADMINISTRATIVE=7)'. The leading space lets
    ''' callers append it directly, and an empty list returns an empty string. objectName is
    ''' inserted as given; both callers pass fixed column names.
    ''' </summary>
    Private Function GetStringUnitAdmGrantRead(ByVal securUnitAdmGrantReadList As List(Of Long), ByVal objectName As String) As String
        Dim result As String = String.Empty
        If securUnitAdmGrantReadList.Count > 0 Then
            Dim commandSelect As New StringBuilder
            commandSelect.Append(" AND (" & objectName & " IS NULL")
            For Each idUnitAdm As Long In securUnitAdmGrantReadList
                commandSelect.Append(" OR " & objectName & "=" & idUnitAdm.ToString)
            Next
            commandSelect.Append(")")
            result = commandSelect.ToString()
        End If
        Return result
    End Function
#End Region

End Class
