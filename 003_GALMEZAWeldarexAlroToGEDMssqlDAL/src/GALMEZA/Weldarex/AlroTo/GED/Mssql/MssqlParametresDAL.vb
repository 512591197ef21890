' Provides the SQL Server side of a data access class that implements IParametresDAL on top of
' BaseDAL. The class holds the SELECT text that reads all listed columns from the PGDOC_PARAMETRES
' table. It also keeps a format string for describing failed commands and a logger created once
' for the whole type. A private property exposes the session's current connection as a
' SqlConnection, so commands run on the connection the session holds at the time of the call. The
' constructor performs no setup of its own.
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.Constantes
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.Exceptions
Imports System.Data.SqlClient

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql

	Partial Public Class MssqlParametresDAL
		Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
		Implements IParametresDAL

#Region "Commands"

		''' <summary>
		''' Composite format string where {0} receives the name of the command that failed. The text
		''' ends in a colon and a space, so anything appended after the formatted result reads as
		''' the cause.
		''' </summary>
		Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
		''' <summary>
		''' Shared, so the field initializer runs once for the type and every instance uses the same
		''' logger returned by LoggingManager.GetLogger.
		''' </summary>
		Private Shared m_logger As Logger = LoggingManager.GetLogger()

		''' <summary>
		''' There is no WHERE clause, so every row of PGDOC_PARAMETRES is returned, and if columns
		''' are read by index, their positions follow this list. Each fragment carries its own comma
		''' or space at a join. For example, "AUTOGENERATE_RESOLUTION_NUMBER" is followed by ",
		''' RESOLUTION_NUMBER_STATIC_PART", and the space after "BLOCKEDITFORMINAPPROVAL " keeps it
		''' apart from "FROM". Dropping one of these separators would merge two names into a single
		''' invalid identifier, so new columns need the same care.
		''' </summary>
		Private Const SQLFETCHPARAMETRES As String = "SELECT IDPARAMETRES, IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, MASQUECODECLASSIFICATION, VALIDCODEAVECPLAN, " &
																					"GENERERTITREPLAN, MODIFPERIODESCONSERVATION, " &
																					"VALIDDUREEAVECCALENDRIER, SUBDUNIFORME, SUBDNOMINATIVE, SUBDSPECIFIQUE, " &
																					"SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, SUBDSPECIFIQUEMASQUE, " &
																					"SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, " &
																					"MOISDEBUTANNEEFINANCIERE, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, " &
																					"CALCDATELECTSAI, TYPESAISIEDATEOUVERTURE, TYPESAISIEDATEFERMETURE, " &
																					"TYPESAISIEANNEEFINANCIERE, " &
																					"MASQUELOCALISATION, DELAIEMPRUNT, GENERERNOCONTENANT, VALIDERLOCALISATION, " &
																					"NBRESEGMENTS, MASQUESEQUENCE, CREELE, CREEPAR, " &
																					"MODIFIELE, MODIFIEPAR, MASQUENOCONTENANT, SECUR_ONUNITEADM, SECUR_ONOBJECT, " &
																					"SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, MANAGECONTAINER, SECUR_ONCONVENTION, " &
																					"MODELTASK, SECUR_ONSTATE, ADDTASKONOBJET, AUTOLOCKTASK, VALIDMAINDOCTASK, " &
																					"MUSTHAVEOPENCLOSEDATE, NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, " &
																					"DESCORGANISMEPUBLIC, MAXOBJSUPPR, " &
																					"NBROBJSUPPR, GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, AUTOBUILDSENDEMAIL, " &
																					"ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, ACTIVERNOSEQ_FICHIER, " &
																					"NOMBREETIQUETTESDEFAUT, MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, " &
																					"DECLAS_CONFIDENT_ASA, DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, " &
																					"CSP_CONV, CSP_INBOXID, CSP_FORMSID, SECUR_PERMISSIVE, " &
																					"HIDEDENIEDOBJECTS, AUTOGENERATE_RESOLUTION_NUMBER" &
																					", RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX" &
																					", RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, RESOLUTION_WORDING," &
																					" START_TIME_AND_DURATION, MUNICIPALCOUNCIL, EXTRACT_CONTENT_FORM" &
																					", LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION" &
																					", RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, STYLESECTIONBOLD, STYLESECTIONUNDERLINE" &
																					", STYLESECTIONITALIC, STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC" &
																					", STYLEOTHERITEMBOLD, STYLEOTHERITEMUNDERLINE, STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION" &
																					", DECLAS_CONFIDENT_ASA_ELEC, DECLAS_CONFIDENT_AINA_ELEC, DECLAS_CONFIDENT_SAINA_ELEC" &
																					", GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, AUTO_LOCK_MODIFY_FILE" &
																					", TEMPLATE_DIARYID, TITLEMODELMETACSP, SCHEDULEMETAVALUE" &
																					", DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, CONVIDGD" &
																					", CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2" &
																					", TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, CREDITCERTIFICATE_WORDING" &
																					", CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE" &
																					", CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS" &
																					", REPONSE_COURRIEL_PREDEFINI, ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD" &
																					", CONVIDCSP, ACTIVATE_FILE_VIEWER_GC, ACTIVATE_TASKMODEL_METADATA, MAXLENGTHTITLEDOCPHYSIQUE " &
																					", REGLEDELEGATION1, REGLEDELEGATION2, REGLEDELEGATION3, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS" &
																					", OPNOSEQUENCECLASSIFICATION, OPNOSEQUENCEGLOBAL, CSP_INBOX_AFTER_NEWFORM_SAVE, CSP_FORCEVIEWINGBEFOREAPPROVAL" &
																					", REGLEDELEGATION4, SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, CalCalDatObj365SAI, DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW" &
																					", PROPAGATE_PERMISSIVE_SECURITY, BLOCKEDITFORMINAPPROVAL " &
																					"FROM PGDOC_PARAMETRES"

#End Region

#Region "Constructors"

		''' <summary>
		''' Performs no initialization; the only shared state, the logger, is already set by its
		''' field initializer.
		''' </summary>
		Public Sub New()
		End Sub

#End Region

		''' <summary>
		''' Reads Session.Connection on every access rather than caching it, so it always reflects
		''' the connection the session holds at that moment.
		''' </summary>
		Private ReadOnly Property ConnexionMssql As Data.SqlClient.SqlConnection
			Get
				Return Session.Connection
			End Get
		End Property

	End Class


End Namespace
