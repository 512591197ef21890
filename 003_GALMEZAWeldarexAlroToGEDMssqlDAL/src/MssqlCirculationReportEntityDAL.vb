' Builds and runs the SQL Server queries behind the circulation reports: the detailed circulation
' report, loan statistics, the list of borrowers and the loan slip. Each public method starts from
' a constant base query whose text ends inside its WHERE clause. It then appends AND filters and
' parameters chosen from the caller's selections and executes the query on the connection and
' transaction of the inherited Session. A private Create...FromDataReader method turns each row
' into a CirculationReportEntity by reading columns by position, so those positions must stay in
' step with the SELECT lists of the matching constants. Database errors are logged and rethrown as
' DALException.
Option Explicit On

Imports System
Imports System.Text
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' Commands always run on Me.Session's connection; the oSession arguments of the public methods are
''' only copied onto the returned entities.
''' </summary>
Public Class MssqlCirculationReportEntityDAL
	Inherits MssqlObjetDAL
	Implements ICirculationReportEntityDAL

	Private m_nbreEtiquette As Integer

#Region "Messages"
	''' <summary>
	''' String.Format fills the placeholder with the method name, and the caught exception's message
	''' is appended after it.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "SQLAPRDOSSIER"
	''' <summary>
	''' Folder report query for objects of type 8 in the convention, with their calendar row,
	''' administrative unit and every circulation linked through SYGID_CIRCULATIONADOSSIERPHYS, so a
	''' folder appears once per linked circulation. The classification join is outer, so folders
	''' without a code class still appear with a NULL code. Its 18 columns are read by position in
	''' CreateDossierPhysiqueFromDataReader.
	''' </summary>
	Private Const SQLFETCHDOSSIERPHYSIQUE As String = "SELECT CONVENTION.CODE, OBJET.TITRE, SYGID_DOSSIERPHYSIQUE.VOLUME, " _
																						 & "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_UNITEADMINISTRATIVE.CODE, " _
																						 & "       CODECLASSIFICATION.CODE, CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
																						 & "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " _
																						 & "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID " _
																						 & "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
																						 & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
																						 & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
																						 & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.idUNITEADMINISTRATIVE " _
																						 & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
																						 & "       INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE " _
																						 & "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
																						 & "WHERE  OBJET.IDCONVENTION = @IdConvention AND " _
																						 & "       OBJET.TYPE = 8 "

	''' <summary>
	''' Document report query for objects of type 7. Calendar, classification and unit come from the
	''' parent folder, reached through OBJET.IDPARENT and the alias OBJET2, while title and ID are
	''' the document's own. It returns the same 18 columns in the same order as the folder query,
	''' which is why GetCirculationReport reads both with the same row reader.
	''' </summary>
	Private Const SQLFETCHDOCUMENTPHYSIQUE As String = "SELECT	CONVENTION.CODE, OBJET.TITRE, SYGID_DOSSIERPHYSIQUE.VOLUME, " _
																							 & "       SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_UNITEADMINISTRATIVE.CODE, " _
																							 & "       CODECLASSIFICATION.CODE, CALENDRIER.IDREGLE, CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
																							 & "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " _
																							 & "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID " _
																							 & "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
																							 & "       INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
																							 & "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
																							 & "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
																							 & "       INNER JOIN OBJET AS OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
																							 & "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
																							 & "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
																							 & "       INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE " _
																							 & "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
																							 & "WHERE  OBJET.IDCONVENTION = @IdConvention AND " _
																							 & "       OBJET.TYPE = 7 "

	''' <summary>
	''' Summary-content query written with comma joins. The convention is matched through the
	''' container object OBJET1, OBJET is the summary content of type 10, and CODECLASSIFICATION and
	''' CC1 are its start and end classifications. Because every join is an inner condition in the
	''' WHERE, a row lacking either classification, a unit or a circulation is dropped. Its 15
	''' columns feed CreateContenuSommaireFromDataReader.
	''' </summary>
	Private Const SQLFETCHCONTENUSOMMAIRE As String = "SELECT	CONVENTION.CODE, OBJET.TITRE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
																									& "       SYGID_CONTENANT.ETAT, SYGID_CONTENUSOMMAIRE.SUPPORT, CODECLASSIFICATION.CODE, CC1.CODE, " _
																									& "       SYGID_CIRCULATION.EMPRUNTEUR, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.TELEPHONE, " _
																									& "       SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, OBJET.ID " _
																									& "FROM	CONVENTION, OBJET AS OBJET1, OBJET, SYGID_CONTENANT, SYGID_UNITEADMINISTRATIVE, " _
																									& "       CODECLASSIFICATION, CODECLASSIFICATION AS CC1, " _
																									& "       SYGID_CONTENUSOMMAIRE, SYGID_CIRCULATIONACONTENUSOMM, SYGID_CIRCULATION " _
																									& "WHERE	CONVENTION.OBJETID = OBJET1.IDCONVENTION AND " _
																									& "       OBJET1.ID = SYGID_CONTENANT.IDCONTENANT AND " _
																									& "       OBJET.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND " _
																									& "       OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE AND " _
																									& "       SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT  AND " _
																									& "       SYGID_CONTENUSOMMAIRE.CLASSIFICATIONDEBUT = CODECLASSIFICATION.ID AND " _
																									& "       SYGID_CONTENUSOMMAIRE.CLASSIFICATIONFIN = CC1.ID AND " _
																									& "       SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE AND " _
																									& "       SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION AND " _
																									& "       OBJET1.IDCONVENTION = @IdConvention AND " _
																									& "       OBJET.TYPE = 10 "
#End Region

#Region "UsagersCirculation"
	''' <summary>
	''' One row per distinct borrower name recorded in SYGID_CIRCULATION for the convention, read by
	''' CreateUsagersFromDataReader.
	''' </summary>
	Private Const SQLFETCHUSAGERSCIRCULATION As String = "SELECT DISTINCT EMPRUNTEUR " _
																										& "FROM   SYGID_CIRCULATION " _
																										& "WHERE  IDCONVENTION = @IdConvention "
#End Region

#Region "SQLGESTIONEMPRUNT"

	''' <summary>
	''' Loan statistics base query for folders (caller code 1). It returns nine columns, ending with
	''' SORTIE and ENHISTORIQUE, in the layout of the 1 and 2 branch of CreateEmpruntFromDataReader.
	''' Column 5 there is CALENDRIER.IDREGLE.
	''' </summary>
	Private Const SQLFETCHEMPRUNTDossierPhysique As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.IDREGLE, " _
															& "		SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE " _
															& "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
															& "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
															& "       INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE  OBJET.IDCONVENTION = @IdConvention AND " _
															& "       OBJET.TYPE = 8 "


	''' <summary>
	''' Loan statistics query for documents (caller code 2), with the same nine-column layout as the
	''' folder version; calendar data comes from the parent folder through IDPARENT.
	''' </summary>
	Private Const SQLFETCHEMPRUNTDocumentPhysique As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.IDREGLE," _
															& "        SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE " _
															& "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "       INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
															& "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
															& "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " _
															& "       INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE  OBJET.IDCONVENTION = @IdConvention AND " _
															& "       OBJET.TYPE = 7 "

	''' <summary>
	''' Loan statistics query for summary contents (caller code 3). OBJET is the container of type
	''' 9, so column 1 is the summary-content ID rather than the object ID. The eight columns follow
	''' the layout of the 3 branch of CreateEmpruntFromDataReader, with the container state as
	''' column 3.
	''' </summary>
	Private Const SQLFETCHEMPRUNTContenuSommaire As String = "SELECT	CONVENTION.CODE, SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE, OBJET.TYPE, SYGID_CONTENANT.ETAT, SYGID_CONTENUSOMMAIRE.SUPPORT," _
															& "        SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.ENHISTORIQUE " _
															& "FROM	OBJET " _
															& " INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "       INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT " _
															& "       INNER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT " _
															& "       INNER JOIN SYGID_CIRCULATIONACONTENUSOMM ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE	OBJET.IDCONVENTION = @IdConvention AND " _
															& "       OBJET.TYPE = 9 "
#End Region

#Region "SQLBordereauEmprunt"

	''' <summary>
	''' Loan slip query for folders. The base text has no convention condition because
	''' GetBordereauEmprunt adds either a circulation-ID list or a convention filter. Its seventeen
	''' columns are read by the case 8 branch of CreateBordereauEmpruntFromDataReader.
	''' </summary>
	Private Const SQLFETCHBEDossierPhysique As String = "SELECT	CONVENTION.CODE, OBJET.ID, OBJET.TYPE, CALENDRIER.ETAT, OBJET.TITRE, " _
															& "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
															& "       SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR, " _
															& "       SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR, " _
															& "       SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE " _
															& " FROM	OBJET " _
															& "       INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
															& "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
															& "       INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CIRCULATIONADOSSIERPHYS.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOSSIERPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE	OBJET.TYPE = 8 "

	''' <summary>
	''' Loan slip query for documents: OBJET is the document and OBJET2 its parent folder of type 8,
	''' so column 1 is the folder ID and column 4 the document ID. Unit and state come from the
	''' folder. Its nineteen columns are read by the case 7 branch.
	''' </summary>
	Private Const SQLFETCHBEDocumentPhysique As String = "SELECT	CONVENTION.CODE, OBJET2.ID, OBJET.TYPE, OBJET2.TITRE, " _
															& "	    OBJET.ID, OBJET.TITRE, CALENDRIER.ETAT, " _
															& "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
															& "       SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR, " _
															& "       SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR, " _
															& "       SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE " _
															& "FROM	OBJET  " _
															& "       INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "      INNER JOIN SYGID_DOCUMENTPHYSIQUE ON OBJET.ID = SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
															& "       INNER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.IDPARENT = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN CALENDRIER ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = CALENDRIER.IDOBJET " _
															& "       INNER JOIN OBJET AS OBJET2 ON OBJET2.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " _
															& "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
															& "      INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS ON SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = SYGID_CIRCULATIONADOCUMENTPHYS.IDDOCUMENTPHYSIQUE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONADOCUMENTPHYS.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE	OBJET.TYPE = 7 AND OBJET2.TYPE = 8 "


	''' <summary>
	''' Loan slip query for summary contents: OBJET is the container (type 9) and OBJET2 the summary
	''' content (type 10), each with its own unit through the second unit alias. The inner join on
	''' SUPPORT drops summary contents whose support has no match there, while the extended location
	''' is optional. Its twenty-six columns are read by the case 10 branch.
	''' </summary>
	Private Const SQLFETCHBEContenuSommaire As String = "SELECT CONVENTION.CODE, OBJET.ID, OBJET.TYPE, SYGID_CONTENANT.ETAT, SYGID_CONTENANT.NOCONTENANT," _
															& "        SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " _
															& "       SYGID_CONTENANT.IDLOCALISATIONETENDUE, SYGID_TYPEDECONTENANT.CODE, SYGID_TYPEDECONTENANT.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE, " _
															& "       SYGID_CONTENUSOMMAIRE.SUPPORT, " _
															& "       SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE, OBJET2.TITRE, " _
															& "       SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION, " _
															& "      SYGID_CIRCULATION.IDCIRCULATION, SYGID_CIRCULATION.RESERVATIONEMPRUNT, SYGID_CIRCULATION.EMPRUNTEUR, " _
															& "       SYGID_CIRCULATION.SORTIE, SYGID_CIRCULATION.RETOURPREVU, SYGID_CIRCULATION.RETOUR, " _
															& "       SYGID_CIRCULATION.TELEPHONE, SYGID_CIRCULATION.POSTE, SYGID_CIRCULATION.COURRIEL, SYGID_CIRCULATION.REMARQUE " _
															& "FROM	 OBJET " _
															& "       INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " _
															& "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " _
															& "       INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT " _
															& "       INNER JOIN SYGID_TYPEDECONTENANT ON SYGID_CONTENANT.IDTYPEDECONTENANT = SYGID_TYPEDECONTENANT.IDTYPEDECONTENANT " _
															& "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE " _
															& "       INNER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT " _
															& "       INNER JOIN SUPPORT ON SYGID_CONTENUSOMMAIRE.SUPPORT = SUPPORT.ID " _
															& "       INNER JOIN OBJET AS OBJET2 ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = OBJET2.ID " _
															& "       INNER JOIN SYGID_UNITEADMINISTRATIVE AS SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE " _
															& "       INNER JOIN SYGID_CIRCULATIONACONTENUSOMM ON SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE = SYGID_CIRCULATIONACONTENUSOMM.IDCONTENUSOMMAIRE " _
															& "       INNER JOIN SYGID_CIRCULATION ON SYGID_CIRCULATIONACONTENUSOMM.IDCIRCULATION = SYGID_CIRCULATION.IDCIRCULATION " _
															& "WHERE	 OBJET.TYPE = 9 AND OBJET2.TYPE = 10 "
#End Region

	''' <summary>
	''' Shared by all instances and used only to log an exception just before it is rethrown.
	''' </summary>
	Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Constructeur"
	Public Sub New()

	End Sub
#End Region

#Region "fonctions"
	''' <summary>
	''' Builds one report query from the selections and returns one entity per row. choixRapport
	''' picks both the base query and the row reader. Any other value leaves the command without a
	''' base query, and the final Select then runs no reader, so an empty list is returned. Filters
	''' are appended in a fixed order (code range, reservation type, state, date criterion, units)
	''' with ORDER BY last, so each added clause must be an AND on the WHERE and the sort must stay
	''' at the end.
	''' </summary>
	Public Function GetCirculationReport(oSession As DALSession, idConvention As Long, choixRapport As String, typeRapport As String, _
																				CodeDe As String, CodeA As String, seqDe As String, seqA As String, _
																				etatReservation As String(), etat As String(), critere As Long, _
																				nbrJours As String, dateDu As Date, dateAu As Date, tri As Long, unitAdmList As List(Of Long)) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetCirculationReport
		' Counts the accepted state labels; it numbers the @etat parameters and decides between
		' AND, AND ( and OR for each term.
		Dim l_nombreEtat As Integer
		Dim listeCirculationReport As New List(Of CirculationReportEntity)()
		Dim oCommand As New SqlCommand()
		Dim oDataReader As SqlDataReader = Nothing

		oCommand.CommandType = CommandType.Text
		oCommand.Connection = Me.Session.Connection
		Me.Session.BindToTransaction(oCommand)

		'Select the command to execute depending on choixRapport: Dossier physique, Document physique, Contenu sommaire
		Select Case choixRapport
			Case "Dossier physique"
				oCommand.CommandText = SQLFETCHDOSSIERPHYSIQUE
			Case "Document physique"
				oCommand.CommandText = SQLFETCHDOCUMENTPHYSIQUE
			Case "Contenu sommaire"
				oCommand.CommandText = SQLFETCHCONTENUSOMMAIRE
		End Select
		' Every base query references @IdConvention, so it is bound here for all three choices;
		' the Long value is sent as Int.
		MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idConvention)

		'Si oui concatèner la clause à la requête exécutée
		If CodeDe <> "TOUS" And CodeA <> "TOUS" Then
			If typeRapport = "Alpha" Then
				' BETWEEN is inclusive and compares text. With de "A" and a "C", a title "C"
				' matches, but "Cabinet" does not because it sorts after "C".
				oCommand.CommandText += " and objet.titre between @de and @a "
				MssqlCommun.AddParamToCommand(oCommand, "de", SqlDbType.VarChar, CodeDe)
				MssqlCommun.AddParamToCommand(oCommand, "a", SqlDbType.VarChar, CodeA)
			ElseIf typeRapport = "Num" Then
				' For the summary-content report, CODECLASSIFICATION is the start classification,
				' so the range tests where a content begins.
				oCommand.CommandText += " and CODECLASSIFICATION.CODE between @de and @a "
				MssqlCommun.AddParamToCommand(oCommand, "de", SqlDbType.VarChar, CodeDe)
				MssqlCommun.AddParamToCommand(oCommand, "a", SqlDbType.VarChar, CodeA)

				' Each sequence bound that is filled in is added, only on the "Num" path, except
				' for summary contents, whose query has no CALENDRIER.
				If (seqDe <> "" Or seqA <> "") And choixRapport <> "Contenu sommaire" Then
					If seqDe <> "" Then oCommand.CommandText += " and CALENDRIER.NUMEROSEQUENCE >= @seqde "
					If seqA <> "" Then oCommand.CommandText += " and CALENDRIER.NUMEROSEQUENCE <= @seqa "
					' Both parameters are bound whenever either bound is filled in, even if only
					' one appears in the text; an empty bound is sent as empty text.
					MssqlCommun.AddParamToCommand(oCommand, "seqde", SqlDbType.VarChar, seqDe)
					MssqlCommun.AddParamToCommand(oCommand, "seqa", SqlDbType.VarChar, seqA)
				End If
			End If

		End If

		'Si oui, concatèner la liste de sélection à la requête exécuté
		Dim IsFound As Boolean = False
		' Collects the reservation codes into an IN list. With {"Emprunt","Retour"}, the appended
		' text is " AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in ('E','L') ". The codes are fixed
		' literals from the mapping below, not caller text.
		Dim strBuilderetatReservation As New StringBuilder()
		strBuilderetatReservation.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")
		For Each rowEtatReservation In etatReservation
			' Empty, Nothing and "Tous" entries are skipped, so an array holding only "Tous"
			' leaves the reservation type unfiltered.
			If rowEtatReservation <> "" And rowEtatReservation <> Nothing And rowEtatReservation <> "Tous" Then
				Select Case rowEtatReservation
					Case "Emprunt"
						strBuilderetatReservation.Append("'E'")
					Case "Réservation"
						strBuilderetatReservation.Append("'R'")
					Case "Retour"
						strBuilderetatReservation.Append("'L'")
					Case "Annulation"
						strBuilderetatReservation.Append("'A'")
				End Select

				strBuilderetatReservation.Append(",")
				IsFound = True
			End If
		Next

		If IsFound Then
			' Drops the comma after the last code before closing the list. This runs only when a
			' label was accepted; otherwise the opening text is discarded and no clause is added.
			strBuilderetatReservation.Remove(strBuilderetatReservation.Length - 1, 1)
			strBuilderetatReservation.Append(") ")
			oCommand.CommandText += strBuilderetatReservation.ToString()
		End If

		'Si oui, concatèner la liste de sélection à la requête exécuté
		For Each rowEtat As String In etat
			If rowEtat <> "" And rowEtat <> Nothing And rowEtat <> "Tous" Then
				l_nombreEtat += 1
				Select Case choixRapport
					Case "Dossier physique", "Document physique"
						If l_nombreEtat > 1 Then
							' Each further accepted state adds an OR term; the group is closed after the loop.
							' With etat = {"Actif","Inactif"} on a folder report, the text
							' becomes " AND (CALENDRIER.ETAT = @etat1 OR CALENDRIER.ETAT =
							' @etat2)" with @etat1 = 0 and @etat2 = 2.
							oCommand.CommandText += " OR CALENDRIER.ETAT = @etat" & l_nombreEtat
						ElseIf UBound(etat) > 0 Then
							' When the array has more than one slot, the first accepted state
							' opens a parenthesis so that the later OR terms stay grouped under a
							' single AND. With a single-slot array, the term is added bare.
							oCommand.CommandText += " AND (CALENDRIER.ETAT = @etat" & l_nombreEtat
						Else
							oCommand.CommandText += " AND CALENDRIER.ETAT = @etat" & l_nombreEtat
						End If
						' Calendar states map as Actif 0, Semi-Actif 1 and Inactif 2, the same
						' codes CreateDossierPhysiqueFromDataReader turns back into labels.
						If rowEtat = "Actif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 0)
						ElseIf rowEtat = "Semi-Actif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 1)
						ElseIf rowEtat = "Inactif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 2)
						End If

					' Summary contents filter on the container's state instead of a calendar row.
					Case "Contenu sommaire"
						If l_nombreEtat > 1 Then
							oCommand.CommandText += " OR SYGID_CONTENANT.ETAT = @etat" & l_nombreEtat
						ElseIf UBound(etat) > 0 Then
							oCommand.CommandText += " AND (SYGID_CONTENANT.ETAT = @etat" & l_nombreEtat
						Else
							oCommand.CommandText += " AND SYGID_CONTENANT.ETAT = @etat" & l_nombreEtat
						End If

						' Container states use the reverse order, Actif 2 and Inactif 0, matching
						' the labels produced by CreateContenuSommaireFromDataReader.
						If rowEtat = "Actif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 2)
						ElseIf rowEtat = "Semi-Actif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 1)
						ElseIf rowEtat = "Inactif" Then
							MssqlCommun.AddParamToCommand(oCommand, "etat" & l_nombreEtat, SqlDbType.Int, 0)
						End If
				End Select
			End If

		Next
		' Closes the group under the same condition that opened it: more than one slot in the
		' array and at least one accepted state.
		If l_nombreEtat > 0 AndAlso UBound(etat) > 0 Then
			oCommand.CommandText += ")"
		End If
		' critere selects a single date condition; any value other than 2 to 5 adds none.
		Select Case critere
			Case 2 'en retard
				oCommand.CommandText += " and sygid_circulation.sortie < @dateDepuis "
				' nbrJours is converted with CInt before the Try block, so a non-numeric value
				' throws here without the DALException wrapping. With nbrJours "30", the query
				' keeps loans that went out before midnight 30 days ago.
				MssqlCommun.AddParamToCommand(oCommand, "dateDepuis", SqlDbType.DateTime, Today.AddDays(-CInt(nbrJours)))
			Case 3 'entre
				' Both dates are inclusive and used as given, with their time part. The loan slip
				' and statistics filters instead push the upper bound one day forward.
				oCommand.CommandText += " and sygid_circulation.sortie between @datedu and @dateau "
				MssqlCommun.AddParamToCommand(oCommand, "datedu", SqlDbType.DateTime, dateDu)
				MssqlCommun.AddParamToCommand(oCommand, "dateau", SqlDbType.DateTime, dateAu)
			Case 4 'prévu
				oCommand.CommandText += " and sygid_circulation.retourprevu between @datedu and @dateau "
				MssqlCommun.AddParamToCommand(oCommand, "datedu", SqlDbType.DateTime, dateDu)
				MssqlCommun.AddParamToCommand(oCommand, "dateau", SqlDbType.DateTime, dateAu)
			Case 5 'en retard retourprevu
				oCommand.CommandText += " and sygid_circulation.retourprevu < @dateToday "
				' Today is midnight of the current date, so an expected return dated at any time
				' today does not count as overdue yet.
				MssqlCommun.AddParamToCommand(oCommand, "dateToday", SqlDbType.DateTime, Today())
		End Select

		' Unit IDs are Long, so their text is digits only and goes into the IN list directly. With
		' {3, 7}, the clause is " AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR
		' OBJET.IDUNITEADMINISTRATIVE IN (3,7))", which also keeps objects with no unit.
		If unitAdmList.Count > 0 Then

			Dim strBuilderUniteAdm As New StringBuilder()
			strBuilderUniteAdm.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN (")
			For Each rowuniteAdm In unitAdmList
				strBuilderUniteAdm.Append(rowuniteAdm.ToString() & ",")
			Next
			' Count > 0 guarantees that at least one trailing comma is there to remove.
			strBuilderUniteAdm.Remove(strBuilderUniteAdm.Length - 1, 1)
			strBuilderUniteAdm.Append("))")
			If choixRapport = "Document physique" Then
				' Replace changes every OBJET in the clause. The document report therefore filters
				' on the parent folder's unit (alias OBJET2), which is the unit its SELECT shows.
				strBuilderUniteAdm = strBuilderUniteAdm.Replace("OBJET", "OBJET2")
			End If
			oCommand.CommandText += strBuilderUniteAdm.ToString()
		End If

		' tri values 1 to 6 pick the sort column, each present in all three base queries; any
		' other value adds no ORDER BY.
		Select Case tri
			Case 1
				oCommand.CommandText += " ORDER BY OBJET.TITRE "
			Case 2
				oCommand.CommandText += " ORDER BY CODECLASSIFICATION.CODE "
			Case 3
				oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE "
			Case 4
				oCommand.CommandText += " ORDER BY SYGID_CIRCULATION.EMPRUNTEUR "
			Case 5
				oCommand.CommandText += " ORDER BY SYGID_CIRCULATION.SORTIE "
			Case 6
				oCommand.CommandText += " ORDER BY SYGID_CIRCULATION.RETOURPREVU "
		End Select

		Try
			Select Case choixRapport
				Case "Dossier physique"
					oDataReader = oCommand.ExecuteReader()
					While oDataReader.Read()
						listeCirculationReport.Add(CreateDossierPhysiqueFromDataReader(oSession, oDataReader))
					End While

				Case "Document physique"
					oDataReader = oCommand.ExecuteReader()
					While oDataReader.Read()
						' Documents reuse the folder reader because their query returns the same
						' columns in the same order.
						listeCirculationReport.Add(CreateDossierPhysiqueFromDataReader(oSession, oDataReader))
					End While

				Case "Contenu sommaire"
					oDataReader = oCommand.ExecuteReader()
					While oDataReader.Read()
						listeCirculationReport.Add(CreateContenuSommaireFromDataReader(oSession, oDataReader))
					End While
			End Select

		Catch objException As Exception
			' Any failure during execution or row mapping is logged and rethrown as DALException,
			' with the original kept as the inner exception.
			m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueCirculation'", objException)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueCirculation") + objException.Message, objException)
		Finally
			' Runs on success and on failure: the command is disposed first, then the reader is
			' closed if it was opened and is still open.
			If (Not oCommand Is Nothing) Then
				oCommand.Dispose()
			End If
			If ((Not oDataReader Is Nothing) AndAlso (Not oDataReader.IsClosed)) Then
				oDataReader.Close()
			End If
		End Try
		Return listeCirculationReport
	End Function


	''' <summary>
	''' Runs one query per code in typeObjet (1 folders, 2 documents, 3 summary contents) and
	''' appends all rows to one list in the order of the codes. The state, reservation and date
	''' filters are rebuilt for each code. An empty array returns an empty list. A code outside 1 to
	''' 3 leaves the command without a base query, so execution fails and comes back as
	''' DALException.
	''' </summary>
	Public Function GetStatsEmprunt(oSession As DALSession, idconvention As Long, typeObjet As Integer(), etat As String(), etatReservation As String(),
																	ucDateEmpruntDe As Date, ucDateEmpruntA As Date) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetStatsEmprunt
		Dim listRapEmpruntReport As New List(Of CirculationReportEntity)()
		Dim oCommand As New SqlCommand()
		Dim oDataReader As SqlDataReader = Nothing

		Try
			For Each rowTypeObj In typeObjet
				' Each code gets a fresh command because each needs its own text and its own
				' parameter set.
				oCommand = New SqlCommand()
				oDataReader = Nothing
				oCommand.CommandType = CommandType.Text
				oCommand.Connection = Me.Session.Connection
				Me.Session.BindToTransaction(oCommand)


				'Selectionner la requête selon le type d'objet sélectionné
				Select Case rowTypeObj
					Case 1
						oCommand.CommandText = SQLFETCHEMPRUNTDossierPhysique
					Case 2
						oCommand.CommandText = SQLFETCHEMPRUNTDocumentPhysique
					Case 3
						oCommand.CommandText = SQLFETCHEMPRUNTContenuSommaire
				End Select


				MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idconvention)

				'Si l'état est différent de tous alors :
				'Affectation de la requête selon chaque état 
				Dim IsFound As Boolean = False
				Dim strBuilderEtat As New StringBuilder()
				Select Case rowTypeObj
					Case 1, 2
						' Uses the same label-to-code mapping as the circulation report, but as
						' literals in an IN list rather than parameters. With {"Actif","Inactif"},
						' the clause is " AND CALENDRIER.ETAT in (0,2) ".
						strBuilderEtat.Append(" AND CALENDRIER.ETAT in (")
						For Each Etatstr As String In etat
							If Etatstr <> "" And Etatstr <> Nothing And Etatstr <> "Tous" Then

								Select Case Etatstr
									Case "Actif"
										strBuilderEtat.Append("0")
									Case "Semi-Actif"
										strBuilderEtat.Append("1")
									Case "Inactif"
										strBuilderEtat.Append("2")
								End Select

								strBuilderEtat.Append(",")
								IsFound = True
							End If
						Next

					Case 3
						' Containers use the reversed codes, so {"Actif"} gives " AND
						' SYGID_CONTENANT.ETAT in (2) ".
						strBuilderEtat.Append(" AND SYGID_CONTENANT.ETAT in (")
						For Each Etatsting As String In etat
							If Etatsting <> "" And Etatsting <> Nothing And Etatsting <> "Tous" Then
								Select Case Etatsting
									Case "Actif"
										strBuilderEtat.Append("2")
									Case "Semi-Actif"
										strBuilderEtat.Append("1")
									Case "Inactif"
										strBuilderEtat.Append("0")
								End Select

								strBuilderEtat.Append(",")
								IsFound = True
							End If
						Next
				End Select


				' If no state was accepted, the opening text built above is discarded and no state
				' clause is added.
				If IsFound Then
					strBuilderEtat.Remove(strBuilderEtat.Length - 1, 1)
					strBuilderEtat.Append(") ")
					oCommand.CommandText += strBuilderEtat.ToString()
				End If

				'Si typereservation<>tous
				Dim IsReservationtypeFound As Boolean = False
				Dim strBuilderReservationType As New StringBuilder()
				' The reservation list follows the same rule: codes are added only for accepted
				' labels, and the clause exists only if at least one was found.
				strBuilderReservationType.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")
				For Each ReservationTypestr As String In etatReservation
					If ReservationTypestr <> "" And ReservationTypestr <> Nothing And ReservationTypestr <> "Tous" Then
						Select Case ReservationTypestr
							Case "Emprunt"
								strBuilderReservationType.Append("'E'")
							Case "Réservation"
								strBuilderReservationType.Append("'R'")
							Case "Retour"
								strBuilderReservationType.Append("'L'")
							' In this method, the cancellation label is "Annulé"; callers must
							' pass that spelling to select code 'A'.
							Case "Annulé"
								strBuilderReservationType.Append("'A'")
						End Select
						strBuilderReservationType.Append(",")
						IsReservationtypeFound = True
					End If
				Next


				If IsReservationtypeFound Then
					strBuilderReservationType.Remove(strBuilderReservationType.Length - 1, 1)
					strBuilderReservationType.Append(") ")
					oCommand.CommandText += strBuilderReservationType.ToString()
				End If

				'Si  dateEmprunt<>nothing alors :
				'Affectation de la requête selon les plages de dates entrées dans les champs Du et Au
				If ucDateEmpruntDe <> Nothing And ucDateEmpruntA <> Nothing Then
					oCommand.CommandText += " and SYGID_CIRCULATION.SORTIE between @ucDateEmpruntDe and @ucDateEmpruntA "
					MssqlCommun.AddParamToCommand(oCommand, "ucDateEmpruntDe", SqlDbType.DateTime, ucDateEmpruntDe)
					MssqlCommun.AddParamToCommand(oCommand, "ucDateEmpruntA", SqlDbType.DateTime, ucDateEmpruntA.AddDays(1))
				End If

				' The reader is closed and the command disposed before the next iteration, because
				' a connection without multiple active result sets cannot open a second reader
				' while one is still open.
				oDataReader = oCommand.ExecuteReader()

				While oDataReader.Read()
					' rowTypeObj is passed so that the row reader picks the 1/2 or the 3 column
					' layout.
					listRapEmpruntReport.Add(CreateEmpruntFromDataReader(oSession, oDataReader, rowTypeObj))
				End While
				oDataReader.Close()
				oCommand.Dispose()

			Next
		Catch objException As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsEmprunt'", objException)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsEmprunt") + objException.Message, objException)
		Finally
			' After a normal run, the last command was already disposed and its reader closed
			' inside the loop; these checks cover a failure partway through.
			If (Not oCommand Is Nothing) Then
				oCommand.Dispose()
			End If
			If ((Not oDataReader Is Nothing) AndAlso (Not oDataReader.IsClosed)) Then
				oDataReader.Close()
			End If
		End Try
		Return listRapEmpruntReport
	End Function

	''' <summary>
	''' Returns one entity per distinct borrower of the convention, each holding only Emprunteur and
	''' the session; no circulation rows give an empty list.
	''' </summary>
	Public Function GetUsagersCirculation(oSession As DALSession, idConvention As Long) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetUsagersCirculation
		Dim listUsagersCirculationReport As New List(Of CirculationReportEntity)()
		Dim oCommand As New SqlCommand()
		Dim oDataReader As SqlDataReader = Nothing

		oCommand.CommandType = CommandType.Text
		oCommand.Connection = Me.Session.Connection
		Me.Session.BindToTransaction(oCommand)

		oCommand.CommandText = SQLFETCHUSAGERSCIRCULATION
		MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idConvention)
		Try
			oDataReader = oCommand.ExecuteReader()
			While oDataReader.Read()
				listUsagersCirculationReport.Add(CreateUsagersFromDataReader(oSession, oDataReader))
			End While


		Catch objException As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetUsagersCirculation'", objException)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetUsagersCirculation") + objException.Message, objException)
		Finally
			If (Not oCommand Is Nothing) Then
				oCommand.Dispose()
			End If
			If ((Not oDataReader Is Nothing) AndAlso (Not oDataReader.IsClosed)) Then
				oDataReader.Close()
			End If
		End Try
		Return listUsagersCirculationReport
	End Function

#End Region

	''' <summary>
	''' Builds the loan slip rows by running the folder, document and summary-content queries in
	''' that fixed order and concatenating their rows. With TraitementParCirculation, the only
	''' filter is the circulation-ID list in selectionMult; convention, dates, units, reservation
	''' types and states are ignored, and an empty selection leaves only the object-type conditions.
	''' Otherwise the convention and each non-empty filter apply, and selectionMult is read as
	''' object IDs.
	''' </summary>
	Public Function GetBordereauEmprunt(osession As DALSession, TraitementParCirculation As Boolean, idconvention As Long, selectionMult As List(Of String), selectionUniteAdm As List(Of Long), etatCirculation As String(), DateEmpruntDe As Date, DateEmpruntA As Date, etat As String()) As List(Of CirculationReportEntity) Implements ICirculationReportEntityDAL.GetBordereauEmprunt

		Dim listBordereauEmprunt As New List(Of CirculationReportEntity)()
		Dim oCommand As New SqlCommand()
		Dim oDataReader As SqlDataReader = Nothing

		' These are the type codes stored in OBJET.TYPE, also used by
		' CreateBordereauEmpruntFromDataReader to pick a layout; the array order fixes the order
		' of the result.
		Dim arrayTypeObjet = New Integer(2) {8, 7, 10}

		Try
			For Each rowTypeObj In arrayTypeObjet
				oCommand = New SqlCommand()
				oDataReader = Nothing
				oCommand.CommandType = CommandType.Text
				oCommand.Connection = Me.Session.Connection
				Me.Session.BindToTransaction(oCommand)

				'Selectionner la requête selon le type d'objet sélectionné
				Select Case rowTypeObj
					Case 8
						oCommand.CommandText = SQLFETCHBEDossierPhysique
					Case 7
						oCommand.CommandText = SQLFETCHBEDocumentPhysique
					Case 10
						oCommand.CommandText = SQLFETCHBEContenuSommaire
				End Select

				'Si traitement par circulation alors :
				'Affectation de la requête selon les circulation sélectionnées
				If TraitementParCirculation Then
					If selectionMult.Count > 0 Then
						Dim strBuilderCirculation As New StringBuilder()
						strBuilderCirculation.Append(" AND (SYGID_CIRCULATION.IDCIRCULATION in (")
						Dim l_indexCirculation As Integer = 0
						' Each ID gets its own numbered parameter. For example, {"15","22"} gives
						' " AND (SYGID_CIRCULATION.IDCIRCULATION in
						' (@idCirculation0,@idCirculation1)) ". CLng throws on non-numeric text,
						' which surfaces as DALException.
						For Each rowidCirculation In selectionMult
							strBuilderCirculation.Append("@idCirculation" & l_indexCirculation & ",")
							MssqlCommun.AddParamToCommand(oCommand, "idCirculation" & l_indexCirculation, SqlDbType.BigInt, CLng(rowidCirculation))
							l_indexCirculation += 1
						Next
						strBuilderCirculation.Remove(strBuilderCirculation.Length - 1, 1)
						strBuilderCirculation.Append(")) ")
						oCommand.CommandText += strBuilderCirculation.ToString()
					End If
				Else
					' The convention is restricted only in this branch, since the loan slip base
					' queries carry no convention condition.
					oCommand.CommandText += " AND OBJET.IDCONVENTION = @IdConvention "
					MssqlCommun.AddParamToCommand(oCommand, "IdConvention", SqlDbType.Int, idconvention)

					'si dateemprunt <>nothing alors :
					'Affectation de la requête selon les plages de dates entrées dans les champs Du et Au
					If DateEmpruntDe <> Nothing And DateEmpruntA <> Nothing Then
						oCommand.CommandText += " AND SYGID_CIRCULATION.SORTIE BETWEEN @DateEmpruntDe AND @DateEmpruntA"
						MssqlCommun.AddParamToCommand(oCommand, "DateEmpruntDe", SqlDbType.DateTime, DateEmpruntDe)
						MssqlCommun.AddParamToCommand(oCommand, "DateEmpruntA", SqlDbType.DateTime, DateEmpruntA.AddDays(1))
					End If

					'Si oui, concatèner la liste de sélection à la requête exécuté
					If selectionMult.Count > 0 Then
						Dim strBuilderObjet As New StringBuilder()
						' For folders and documents, OBJET is the selected object itself. For
						' summary contents, OBJET is the container, so the selection is matched
						' against the summary content OBJET2. For example, {"15","22"} on folders
						' gives " AND (OBJET.ID in (@idObjet0,@idObjet1)) ".
						Select Case rowTypeObj
							Case 7, 8
								strBuilderObjet.Append(" AND (OBJET.ID in (")
							Case 10
								strBuilderObjet.Append(" AND (OBJET2.ID in (")
						End Select

						Dim l_indexObjet As Integer = 0
						For Each rowObjet In selectionMult
							strBuilderObjet.Append("@idObjet" & l_indexObjet & ",")
							MssqlCommun.AddParamToCommand(oCommand, "idObjet" & l_indexObjet, SqlDbType.BigInt, CLng(rowObjet))
							l_indexObjet += 1
						Next
						strBuilderObjet.Remove(strBuilderObjet.Length - 1, 1)
						strBuilderObjet.Append(")) ")
						oCommand.CommandText += strBuilderObjet.ToString()
					End If


					'Si oui, concatèner la liste de sélection à la requête exécuté
					If selectionUniteAdm.Count > 0 Then
						Dim strBuilderUniteAdm As New StringBuilder()
						' Units are tested on the same object as the selection: the folder, the
						' document itself, or the summary content. Rows whose object has no unit
						' are kept. Unlike the circulation report, documents are filtered here on
						' their own unit rather than the parent folder's.
						Select Case rowTypeObj
							Case 7, 8
								strBuilderUniteAdm.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE IN (")
							Case 10
								strBuilderUniteAdm.Append(" AND (OBJET2.IDUNITEADMINISTRATIVE IS NULL OR OBJET2.IDUNITEADMINISTRATIVE IN (")
						End Select

						For Each rowuniteAdm In selectionUniteAdm
							strBuilderUniteAdm.Append(rowuniteAdm.ToString() & ",")
						Next
						strBuilderUniteAdm.Remove(strBuilderUniteAdm.Length - 1, 1)
						strBuilderUniteAdm.Append("))")
						oCommand.CommandText += strBuilderUniteAdm.ToString()
					End If

					'Si typereservation<>tous
					Dim IsFound As Boolean = False
					Dim strBuilderEtatCirculation As New StringBuilder()
					' Only "Emprunt" and "Réservation" are mapped for the loan slip, to 'E' and
					' 'R'.
					strBuilderEtatCirculation.Append(" AND SYGID_CIRCULATION.RESERVATIONEMPRUNT in (")
					For Each EtatCirculationstr As String In etatCirculation
						If EtatCirculationstr <> "" And EtatCirculationstr <> Nothing And EtatCirculationstr <> "Tous" Then
							Select Case EtatCirculationstr
								Case "Emprunt"
									strBuilderEtatCirculation.Append("'E'")
								Case "Réservation"
									strBuilderEtatCirculation.Append("'R'")
							End Select
							strBuilderEtatCirculation.Append(",")
							IsFound = True
						End If
					Next

					If IsFound Then
						strBuilderEtatCirculation.Remove(strBuilderEtatCirculation.Length - 1, 1)
						strBuilderEtatCirculation.Append(") ")
						oCommand.CommandText += strBuilderEtatCirculation.ToString()
					End If

					'Si chkEtat.checked = true alors :
					Dim IsEtatFound = False
					'Affectation de la requête selon chaque état sélectionné

					Dim strBuilderEtat As New StringBuilder()
					' Folders and documents use the calendar codes, and summary contents the
					' reversed container codes, as in GetStatsEmprunt.
					Select Case rowTypeObj
						Case 7, 8
							strBuilderEtat.Append(" AND CALENDRIER.ETAT in (")
							For Each Etatstr As String In etat
								If Etatstr <> "" And Etatstr <> Nothing And Etatstr <> "Tous" Then

									Select Case Etatstr
										Case "Actif"
											strBuilderEtat.Append("0")
										Case "Semi-Actif"
											strBuilderEtat.Append("1")
										Case "Inactif"
											strBuilderEtat.Append("2")
									End Select

									strBuilderEtat.Append(",")
									IsEtatFound = True
								End If
							Next


						Case 10
							strBuilderEtat.Append(" AND SYGID_CONTENANT.ETAT in (")

							For Each Etatsting As String In etat
								If Etatsting <> "" And Etatsting <> Nothing And Etatsting <> "Tous" Then
									Select Case Etatsting
										Case "Actif"
											strBuilderEtat.Append("2")
										Case "Semi-Actif"
											strBuilderEtat.Append("1")
										Case "Inactif"
											strBuilderEtat.Append("0")
									End Select

									strBuilderEtat.Append(",")
									IsEtatFound = True
								End If
							Next
					End Select


					' As with the other lists, the clause is added only when at least one state
					' label was accepted.
					If IsEtatFound Then
						strBuilderEtat.Remove(strBuilderEtat.Length - 1, 1)
						strBuilderEtat.Append(") ")
						oCommand.CommandText += strBuilderEtat.ToString()
					End If

				End If

				' The reader and command are released inside the loop before the next type's
				' command is built, for the same single-open-reader reason as in GetStatsEmprunt.
				oDataReader = oCommand.ExecuteReader()
				While oDataReader.Read()
					' rowTypeObj (8, 7 or 10) selects the column layout in the row reader.
					listBordereauEmprunt.Add(CreateBordereauEmpruntFromDataReader(osession, oDataReader, rowTypeObj))
				End While
				oDataReader.Close()
				oCommand.Dispose()
			Next

		Catch objException As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauEmprunt'", objException)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauEmprunt") + objException.Message, objException)
		Finally
			If (Not oCommand Is Nothing) Then
				oCommand.Dispose()
			End If
			If ((Not oDataReader Is Nothing) AndAlso (Not oDataReader.IsClosed)) Then
				oDataReader.Close()
			End If
		End Try
		Return listBordereauEmprunt
	End Function


	''' <summary>
	''' Maps one row of the folder or document report query to an entity, by column position.
	''' Columns 4, 5 and 17 are read without a DBNull check, so the query must always fill them.
	''' Other columns are copied only when not NULL; otherwise the entity keeps its defaults.
	''' Clearing the local reader variable at the end leaves the caller's reader untouched.
	''' </summary>
	Private Function CreateDossierPhysiqueFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As CirculationReportEntity
		Dim objCirculationReport As New CirculationReportEntity()
		Dim objDataReader As SqlDataReader = objReader


		objCirculationReport.OSession = oSession


		If Not objDataReader.IsDBNull(0) Then
			objCirculationReport.Convention = BaseDAL.EncodeString(objDataReader.GetString(0))
		End If
		If Not objDataReader.IsDBNull(1) Then
			objCirculationReport.Titre = BaseDAL.EncodeString(objDataReader.GetString(1))
		End If
		If Not objDataReader.IsDBNull(2) Then
			objCirculationReport.Volume = CLng(objDataReader.GetDecimal(2))
		End If
		If Not objDataReader.IsDBNull(3) Then
			objCirculationReport.DateOuverture = objDataReader.GetDateTime(3)
		End If

		' Maps calendar state 0 to 4 to its label; any other value leaves Etat unset.
		Select Case objDataReader.GetDecimal(4)
			Case 0
				objCirculationReport.Etat = "Actif"
			Case 1
				objCirculationReport.Etat = "Semi-Actif"
			Case 2
				objCirculationReport.Etat = "Inactif"
			Case 3
				objCirculationReport.Etat = "Détruit"
			Case 4
				objCirculationReport.Etat = "Versé"
		End Select

		' Copy type 1 gives "S" and 2 gives "P"; other values leave TypeExemplaire unset.
		Select Case objDataReader.GetDecimal(5)
			Case 1
				objCirculationReport.TypeExemplaire = "S"
			Case 2
				objCirculationReport.TypeExemplaire = "P"
		End Select

		If Not objDataReader.IsDBNull(6) Then
			objCirculationReport.CodeUnitAdmin = BaseDAL.EncodeString(objDataReader.GetString(6))
		End If

		If Not objDataReader.IsDBNull(7) Then
			objCirculationReport.CodeClass = BaseDAL.EncodeString(objDataReader.GetString(7))
		End If

		' Column 8 is CALENDRIER.IDREGLE in both report queries, and it is stored in Support.
		If Not objDataReader.IsDBNull(8) Then
			objCirculationReport.Support = objDataReader.GetInt64(8)
		End If

		If Not objDataReader.IsDBNull(9) Then
			objCirculationReport.NumeroSequence = BaseDAL.EncodeString(objDataReader.GetString(9))
		End If

		If Not objDataReader.IsDBNull(10) Then
			objCirculationReport.UniteAdm_Description = BaseDAL.EncodeString(objDataReader.GetString(10))
		End If

		If Not objDataReader.IsDBNull(11) Then
			objCirculationReport.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(11))
		End If

		If Not objDataReader.IsDBNull(12) Then
			objCirculationReport.Courriel = BaseDAL.EncodeString(objDataReader.GetString(12))
		End If

		If Not objDataReader.IsDBNull(13) Then
			objCirculationReport.Telephone = BaseDAL.EncodeString(objDataReader.GetString(13))
		End If

		If Not objDataReader.IsDBNull(14) Then
			objCirculationReport.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(14))
		End If

		If Not objDataReader.IsDBNull(15) Then
			objCirculationReport.Sortie = objDataReader.GetDateTime(15)
		End If

		If Not objDataReader.IsDBNull(16) Then
			objCirculationReport.RetourPrevue = objDataReader.GetDateTime(16)
		End If

		' ID is the folder's or document's own OBJET.ID. The full classification code text is
		' looked up from it through Calendrier once per row, while the reader is still open.
		objCirculationReport.ID = objDataReader.GetInt64(17)
		objCirculationReport.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(objCirculationReport.ID)

		objDataReader = Nothing
		Return objCirculationReport
	End Function

	''' <summary>
	''' Maps a summary-content report row by position. Columns 4 and 14 are read without a DBNull
	''' check; all other columns are copied only when present.
	''' </summary>
	Private Function CreateContenuSommaireFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As CirculationReportEntity
		Dim objCirculationReport As New CirculationReportEntity()
		Dim objDataReader As SqlDataReader = objReader


		objCirculationReport.OSession = oSession


		If Not objDataReader.IsDBNull(0) Then
			objCirculationReport.Convention = BaseDAL.EncodeString(objDataReader.GetString(0))
		End If
		If Not objDataReader.IsDBNull(1) Then
			objCirculationReport.Titre = BaseDAL.EncodeString(objDataReader.GetString(1))
		End If

		If Not objDataReader.IsDBNull(2) Then
			objCirculationReport.CodeUnitAdmin = BaseDAL.EncodeString(objDataReader.GetString(2))
		End If
		If Not objDataReader.IsDBNull(3) Then
			objCirculationReport.UniteAdm_Description = BaseDAL.EncodeString(objDataReader.GetString(3))
		End If

		' The container state is stored as text and uses reversed codes: "0" Inactif, "2" Actif
		' and "4" Archives. Any other value leaves Etat unset.
		Select Case BaseDAL.EncodeString(objDataReader.GetString(4))
			Case "0"
				objCirculationReport.Etat = "Inactif"
			Case "1"
				objCirculationReport.Etat = "Semi-Actif"
			Case "2"
				objCirculationReport.Etat = "Actif"
			Case "3"
				objCirculationReport.Etat = "Détruit"
			Case "4"
				objCirculationReport.Etat = "Archives"
		End Select


		If Not objDataReader.IsDBNull(5) Then
			objCirculationReport.SupportContenuSomm = objDataReader.GetInt64(5)
		End If

		' Columns 6 and 7 hold the start and end classification codes of the summary content.
		If Not objDataReader.IsDBNull(6) Then
			objCirculationReport.CodeClassdeb = BaseDAL.EncodeString(objDataReader.GetString(6))
		End If

		If Not objDataReader.IsDBNull(7) Then
			objCirculationReport.CodeClassfin = BaseDAL.EncodeString(objDataReader.GetString(7))
		End If

		If Not objDataReader.IsDBNull(8) Then
			objCirculationReport.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(8))
		End If

		If Not objDataReader.IsDBNull(9) Then
			objCirculationReport.Courriel = BaseDAL.EncodeString(objDataReader.GetString(9))
		End If

		If Not objDataReader.IsDBNull(10) Then
			objCirculationReport.Telephone = BaseDAL.EncodeString(objDataReader.GetString(10))
		End If

		If Not objDataReader.IsDBNull(11) Then
			objCirculationReport.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(11))
		End If

		If Not objDataReader.IsDBNull(12) Then
			objCirculationReport.Sortie = objDataReader.GetDateTime(12)
		End If

		If Not objDataReader.IsDBNull(13) Then
			objCirculationReport.RetourPrevue = objDataReader.GetDateTime(13)
		End If

		' The ID is the summary content's OBJET.ID. No calendar lookup is done for this kind of
		' row.
		objCirculationReport.ID = objDataReader.GetInt64(14)


		objDataReader = Nothing
		Return objCirculationReport
	End Function

	''' <summary>
	''' Maps only column 0, the borrower name, plus the session.
	''' </summary>
	Private Function CreateUsagersFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As CirculationReportEntity
		Dim objCirculationReport As New CirculationReportEntity()
		Dim objDataReader As SqlDataReader = objReader


		objCirculationReport.OSession = oSession


		If Not objDataReader.IsDBNull(0) Then
			objCirculationReport.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(0))
		End If

		objDataReader = Nothing
		Return objCirculationReport
	End Function

	''' <summary>
	''' Maps a loan statistics row. typeObjet is the caller's code 1, 2 or 3, not OBJET.TYPE, and it
	''' decides the column layout. Codes 1 and 2 read the nine-column folder/document layout, and
	''' code 3 reads the eight-column summary layout. Any other code maps only convention, ID and
	''' type.
	''' </summary>
	Private Function CreateEmpruntFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader, typeObjet As Integer) As CirculationReportEntity
		Dim objCirculationReport As New CirculationReportEntity()
		Dim objDataReader As SqlDataReader = objReader


		objCirculationReport.OSession = oSession


		If Not objDataReader.IsDBNull(0) Then
			objCirculationReport.Convention = BaseDAL.EncodeString(objDataReader.GetString(0))
		End If
		If Not objDataReader.IsDBNull(1) Then
			objCirculationReport.ID = objDataReader.GetInt64(1)
		End If
		' Column 2 is tested only for NULL; the stored value is the caller's code, so a folder row
		' gets TypeObjet 1, not 8.
		If Not objDataReader.IsDBNull(2) Then
			objCirculationReport.TypeObjet = typeObjet
		End If
		Select Case typeObjet
			Case 1, 2
				' State and copy type are read without DBNull checks, with the same calendar codes
				' as the report reader.
				Select Case objDataReader.GetDecimal(3)
					Case 0
						objCirculationReport.Etat = "Actif"
					Case 1
						objCirculationReport.Etat = "Semi-Actif"
					Case 2
						objCirculationReport.Etat = "Inactif"
					Case 3
						objCirculationReport.Etat = "Détruit"
					Case 4
						objCirculationReport.Etat = "Versé"
				End Select

				Select Case objDataReader.GetDecimal(4)
					Case 1
						objCirculationReport.TypeExemplaire = "S"
					Case 2
						objCirculationReport.TypeExemplaire = "P"
				End Select

				' Column 5 is CALENDRIER.IDREGLE, read as Int64 into Support. If Support's text
				' contains ", ", each comma-separated part is trimmed and the parts are rejoined
				' with ", " into SupportDescription, leaving SupportDescr as the last part.
				' Otherwise both descriptions take Support as it is.
				If Not objDataReader.IsDBNull(5) Then
					objCirculationReport.Support = objDataReader.GetInt64(5)
					If Not String.IsNullOrEmpty(objCirculationReport.Support) AndAlso objCirculationReport.Support.Contains(", ") Then
						Dim arr() As String = objCirculationReport.Support.Split(New Char() {","c})
						Dim SuppDescrConcat As String = String.Empty
						For Each Val As String In arr
							objCirculationReport.SupportDescr = Val.Trim()
							If String.IsNullOrEmpty(SuppDescrConcat) Then
								SuppDescrConcat = objCirculationReport.SupportDescr
							Else
								SuppDescrConcat = SuppDescrConcat & ", " & objCirculationReport.SupportDescr
							End If
						Next
						objCirculationReport.SupportDescription = SuppDescrConcat
					Else
						objCirculationReport.SupportDescr = objCirculationReport.Support
						objCirculationReport.SupportDescription = objCirculationReport.SupportDescr
					End If

				Else
					' A NULL support yields empty text, so the description is never left as
					' Nothing.
					objCirculationReport.SupportDescription = String.Empty
				End If



				If Not objDataReader.IsDBNull(6) Then
					objCirculationReport.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(6))
				End If

				If Not objDataReader.IsDBNull(7) Then
					objCirculationReport.Sortie = objDataReader.GetDateTime(7)
				End If


				If Not objDataReader.IsDBNull(8) Then
					objCirculationReport.EnHistorique = BaseDAL.EncodeString(objDataReader.GetString(8))
				End If

			Case 3
				' For summary rows, the container state comes from column 3 as text, with reversed
				' codes and no DBNull check.
				Select Case BaseDAL.EncodeString(objDataReader.GetString(3))
					Case "0"
						objCirculationReport.Etat = "Inactif"
					Case "1"
						objCirculationReport.Etat = "Semi-Actif"
					Case "2"
						objCirculationReport.Etat = "Actif"
					Case "3"
						objCirculationReport.Etat = "Détruit"
					Case "4"
						objCirculationReport.Etat = "Archives"
				End Select

				' Summary contents have no copy type, so the field is set to empty text rather
				' than left unset.
				objCirculationReport.TypeExemplaire = ""

				If Not objDataReader.IsDBNull(4) Then
					objCirculationReport.SupportContenuSomm = objDataReader.GetInt64(4)
					' SupportDescription takes the support value as text; a NULL value gives empty
					' text.
					objCirculationReport.SupportDescription = objCirculationReport.SupportContenuSomm
				Else
					objCirculationReport.SupportDescription = ""
				End If

				If Not objDataReader.IsDBNull(5) Then
					objCirculationReport.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(5))
				End If

				If Not objDataReader.IsDBNull(6) Then
					objCirculationReport.Sortie = objDataReader.GetDateTime(6)
				End If
				If Not objDataReader.IsDBNull(7) Then
					objCirculationReport.EnHistorique = BaseDAL.EncodeString(objDataReader.GetString(7))
				End If


		End Select

		objDataReader = Nothing
		Return objCirculationReport
	End Function


	''' <summary>
	''' Maps a loan slip row, with TypeObjet (8, 7 or 10) picking one of three layouts.
	''' rapEmprunt.TypeObjet instead receives OBJET.TYPE from column 2, which in the summary-content
	''' query is the container's type 9. ID from column 1 is the folder for both folder and document
	''' rows, and the container for summary rows.
	''' </summary>
	Private Function CreateBordereauEmpruntFromDataReader(oSession As DALSession, ByRef objReader As SqlDataReader, TypeObjet As Integer) As CirculationReportEntity
		Dim rapEmprunt As New CirculationReportEntity()
		Dim Etat As String = Nothing
		Dim objDataReader As SqlDataReader = objReader


		rapEmprunt.OSession = oSession

		If Not objDataReader.IsDBNull(0) Then
			rapEmprunt.Convention = BaseDAL.EncodeString(objDataReader.GetString(0))
		End If

		If Not objDataReader.IsDBNull(1) Then
			rapEmprunt.ID = objDataReader.GetInt64(1)
		End If

		If Not objDataReader.IsDBNull(2) Then
			rapEmprunt.TypeObjet = CLng(objDataReader.GetDecimal(2))
		End If

		Select Case TypeObjet

			Case 8 'DossierPhysique
				If Not objDataReader.IsDBNull(3) Then
					' The state decimal is kept as text in Etat and turned into a label after the
					' other columns. A NULL state leaves Etat as Nothing, which matches no case.
					Etat = objDataReader.GetDecimal(3)
				End If

				If Not objDataReader.IsDBNull(4) Then
					rapEmprunt.ObjetTitre = BaseDAL.EncodeString(objDataReader.GetString(4))
				End If

				If Not objDataReader.IsDBNull(5) Then
					rapEmprunt.CodeUniteAdministrative = BaseDAL.EncodeString(objDataReader.GetString(5))
				End If
				If Not objDataReader.IsDBNull(6) Then
					rapEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(objDataReader.GetString(6))

				End If

				' Looked up from the folder ID once per row.
				rapEmprunt.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(rapEmprunt.ID)

				If Not objDataReader.IsDBNull(7) Then
					rapEmprunt.IdCirculation = objDataReader.GetInt64(7)
				End If

				If Not objDataReader.IsDBNull(8) Then
					rapEmprunt.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(8))
				End If

				If Not objDataReader.IsDBNull(9) Then
					rapEmprunt.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(9))
				End If

				If Not objDataReader.IsDBNull(10) Then
					rapEmprunt.Sortie = objDataReader.GetDateTime(10)
				End If

				If Not objDataReader.IsDBNull(11) Then
					rapEmprunt.RetourPrevue = objDataReader.GetDateTime(11)
				End If
				If Not objDataReader.IsDBNull(12) Then
					rapEmprunt.Retour = objDataReader.GetDateTime(12)
				End If

				If Not objDataReader.IsDBNull(13) Then
					rapEmprunt.Telephone = BaseDAL.EncodeString(objDataReader.GetString(13))
				End If

				If Not objDataReader.IsDBNull(14) Then
					rapEmprunt.Poste = BaseDAL.EncodeString(objDataReader.GetString(14))
				End If

				If Not objDataReader.IsDBNull(15) Then
					rapEmprunt.Courriel = BaseDAL.EncodeString(objDataReader.GetString(15))
				End If

				If Not objDataReader.IsDBNull(16) Then
					rapEmprunt.Remarque = BaseDAL.EncodeString(objDataReader.GetString(16))
				End If

				' Calendar codes: "0" Actif, "1" Semi-Actif, "2" Inactif, "3" Détruit, "4" Versé;
				' other text leaves the label unset.
				Select Case Etat
					Case "0"
						rapEmprunt.Etat = "Actif"
					Case "1"
						rapEmprunt.Etat = "Semi-Actif"
					Case "2"
						rapEmprunt.Etat = "Inactif"
					Case "3"
						rapEmprunt.Etat = "Détruit"
					Case "4"
						rapEmprunt.Etat = "Versé"
				End Select
			Case 7 'DocumentPhysique

				If Not objDataReader.IsDBNull(3) Then
					rapEmprunt.ObjetTitre = BaseDAL.EncodeString(objDataReader.GetString(3))
				End If

				If Not objDataReader.IsDBNull(4) Then
					' The document's own ID and title come from columns 4 and 5, kept apart from
					' the folder's ID and title.
					rapEmprunt.IdDocumentPhysique = objDataReader.GetInt64(4)
				End If

				If Not objDataReader.IsDBNull(5) Then
					rapEmprunt.TitreDocumentPhysique = BaseDAL.EncodeString(objDataReader.GetString(5))
				End If

				If Not objDataReader.IsDBNull(6) Then
					Etat = objDataReader.GetDecimal(6)
				End If

				If Not objDataReader.IsDBNull(7) Then
					rapEmprunt.CodeUniteAdministrative = BaseDAL.EncodeString(objDataReader.GetString(7))
				End If
				If Not objDataReader.IsDBNull(8) Then
					rapEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(objDataReader.GetString(8))
				End If

				' For documents, ID is the parent folder, so the classification text is the
				' folder's.
				rapEmprunt.CalendrierCodeClassComplet = Calendrier.GetCalendrierCodeClassComplet(rapEmprunt.ID)

				If Not objDataReader.IsDBNull(9) Then
					rapEmprunt.IdCirculation = objDataReader.GetInt64(9)
				End If

				If Not objDataReader.IsDBNull(10) Then
					rapEmprunt.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(10))
				End If

				If Not objDataReader.IsDBNull(11) Then
					rapEmprunt.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(11))
				End If

				If Not objDataReader.IsDBNull(12) Then
					rapEmprunt.Sortie = objDataReader.GetDateTime(12)
				End If

				If Not objDataReader.IsDBNull(13) Then
					rapEmprunt.RetourPrevue = objDataReader.GetDateTime(13)
				End If
				If Not objDataReader.IsDBNull(14) Then
					rapEmprunt.Retour = objDataReader.GetDateTime(14)
				End If

				If Not objDataReader.IsDBNull(15) Then
					rapEmprunt.Telephone = BaseDAL.EncodeString(objDataReader.GetString(15))
				End If

				If Not objDataReader.IsDBNull(16) Then
					rapEmprunt.Poste = BaseDAL.EncodeString(objDataReader.GetString(16))
				End If

				If Not objDataReader.IsDBNull(17) Then
					rapEmprunt.Courriel = BaseDAL.EncodeString(objDataReader.GetString(17))
				End If
				If Not objDataReader.IsDBNull(18) Then
					rapEmprunt.Remarque = BaseDAL.EncodeString(objDataReader.GetString(18))
				End If
				' Uses the same calendar code mapping as the folder case.
				Select Case Etat
					Case "0"
						rapEmprunt.Etat = "Actif"
					Case "1"
						rapEmprunt.Etat = "Semi-Actif"
					Case "2"
						rapEmprunt.Etat = "Inactif"
					Case "3"
						rapEmprunt.Etat = "Détruit"
					Case "4"
						rapEmprunt.Etat = "Versé"
				End Select
			Case 10 'ContenuSommaire

				' The local Etat is filled here, but the label at the end is taken by reading
				' column 3 again directly.
				If Not objDataReader.IsDBNull(3) Then
					Etat = BaseDAL.EncodeString(objDataReader.GetString(3))
				End If

				If Not objDataReader.IsDBNull(4) Then
					rapEmprunt.NoContenant = BaseDAL.EncodeString(objDataReader.GetString(4))
				End If

				If Not objDataReader.IsDBNull(5) Then
					rapEmprunt.CodeUniteAdministrative = BaseDAL.EncodeString(objDataReader.GetString(5))
				End If
				If Not objDataReader.IsDBNull(6) Then
					rapEmprunt.DescrUnitAdmin = BaseDAL.EncodeString(objDataReader.GetString(6))
				End If

				If Not objDataReader.IsDBNull(7) Then
					rapEmprunt.IdLocalisationEtendue = objDataReader.GetInt64(7)
				End If

				' The container type text is "code-description" and is set only when both parts
				' are present; code "X" with description "Y" gives "X-Y".
				If Not objDataReader.IsDBNull(8) And Not objDataReader.IsDBNull(9) Then
					rapEmprunt.TypeContenant = BaseDAL.EncodeString(objDataReader.GetString(8)) + "-" + BaseDAL.EncodeString(objDataReader.GetString(9))

				End If

				If Not objDataReader.IsDBNull(10) Then
					rapEmprunt.CodeLocalisationEtendue = BaseDAL.EncodeString(objDataReader.GetString(10))
				End If

				If Not objDataReader.IsDBNull(11) Then
					rapEmprunt.SupportContenuSomm = objDataReader.GetInt64(11)
				End If

				' Summary content identity and title come from OBJET2. Its unit, in columns 14 and
				' 15, is kept separate from the container's unit in columns 5 and 6.
				If Not objDataReader.IsDBNull(12) Then
					rapEmprunt.IdContenuSommaire = objDataReader.GetInt64(12)
				End If

				If Not objDataReader.IsDBNull(13) Then
					rapEmprunt.TitreContenuSommaire = BaseDAL.EncodeString(objDataReader.GetString(13))
				End If

				If Not objDataReader.IsDBNull(14) Then
					rapEmprunt.CodeUnitAdmin2 = BaseDAL.EncodeString(objDataReader.GetString(14))
				End If
				If Not objDataReader.IsDBNull(15) Then
					rapEmprunt.DescrUnitAdmin2 = BaseDAL.EncodeString(objDataReader.GetString(15))
				End If

				If Not objDataReader.IsDBNull(16) Then
					rapEmprunt.IdCirculation = objDataReader.GetInt64(16)
				End If

				If Not objDataReader.IsDBNull(17) Then
					rapEmprunt.ReservationEmprunt = BaseDAL.EncodeString(objDataReader.GetString(17))
				End If

				If Not objDataReader.IsDBNull(18) Then
					rapEmprunt.Emprunteur = BaseDAL.EncodeString(objDataReader.GetString(18))
				End If

				If Not objDataReader.IsDBNull(19) Then
					rapEmprunt.Sortie = objDataReader.GetDateTime(19)
				End If

				If Not objDataReader.IsDBNull(20) Then
					rapEmprunt.RetourPrevue = objDataReader.GetDateTime(20)
				End If
				If Not objDataReader.IsDBNull(21) Then
					rapEmprunt.Retour = objDataReader.GetDateTime(21)
				End If

				If Not objDataReader.IsDBNull(22) Then
					rapEmprunt.Telephone = BaseDAL.EncodeString(objDataReader.GetString(22))
				End If

				If Not objDataReader.IsDBNull(23) Then
					rapEmprunt.Poste = BaseDAL.EncodeString(objDataReader.GetString(23))
				End If

				If Not objDataReader.IsDBNull(24) Then
					rapEmprunt.Courriel = BaseDAL.EncodeString(objDataReader.GetString(24))
				End If
				If Not objDataReader.IsDBNull(25) Then
					rapEmprunt.Remarque = BaseDAL.EncodeString(objDataReader.GetString(25))
				End If
				' The container state is read again without a DBNull check and uses reversed
				' codes: "0" Inactif, "2" Actif and "4" Archives. Any other text leaves Etat
				' unset.
				Select Case BaseDAL.EncodeString(objDataReader.GetString(3))
					Case "0"
						rapEmprunt.Etat = "Inactif"
					Case "1"
						rapEmprunt.Etat = "Semi-Actif"
					Case "2"
						rapEmprunt.Etat = "Actif"
					Case "3"
						rapEmprunt.Etat = "Détruit"
					Case "4"
						rapEmprunt.Etat = "Archives"
				End Select
		End Select


		objDataReader = Nothing
		Return rapEmprunt
	End Function
End Class
