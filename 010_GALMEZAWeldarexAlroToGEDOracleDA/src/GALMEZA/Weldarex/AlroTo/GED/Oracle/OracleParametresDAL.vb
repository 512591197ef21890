' Supplies the Oracle-side building blocks for reading the document-management settings stored in
' PGDOC_PARAMETRES: a fixed SELECT over that table, an error message template, a logger, and a
' typed view of the session's connection. The class derives from BaseDAL and implements
' IParametresDAL, and it gets its connection from the inherited Session rather than opening one
' itself. The query has no WHERE clause, so it returns every row the table holds.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DTO
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle
    Partial Public Class OracleParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

        ''' <summary>
        ''' Composite format string in which the executed command's name replaces {0}; a name X
        ''' gives "...execute the 'X' command on the Oracle data source: ". The trailing colon and
        ''' space leave room for the exception's own text to be appended.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        ''' <summary>
        ''' The fragments are joined into one constant at compile time, so each one must end with a
        ''' comma or a space to keep the names apart. For example, the space after
        ''' BLOCKEDITFORMINAPPROVAL is what stops it from fusing with the following keyword into
        ''' BLOCKEDITFORMINAPPROVALFROM. Any code that reads columns by position depends on this
        ''' exact column order.
        ''' </summary>
        Private Const SQLFETCHPARAMETRES As String = "SELECT IDPARAMETRES, IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, MASQUECODECLASSIFICATION, " & _
                                            "VALIDCODEAVECPLAN, GENERERTITREPLAN, MODIFPERIODESCONSERVATION, VALIDDUREEAVECCALENDRIER, " & _
                                            "SUBDUNIFORME, SUBDNOMINATIVE, SUBDSPECIFIQUE, SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, " & _
                                            "SUBDSPECIFIQUEMASQUE, SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, " & _
                                            "MOISDEBUTANNEEFINANCIERE, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, " & _
                                            "TYPESAISIEDATEOUVERTURE, TYPESAISIEDATEFERMETURE, TYPESAISIEANNEEFINANCIERE, " & _
                                            "MASQUELOCALISATION, DELAIEMPRUNT, GENERERNOCONTENANT, VALIDERLOCALISATION, NBRESEGMENTS, " & _
                                            "MASQUESEQUENCE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, MASQUENOCONTENANT, SECUR_ONUNITEADM, SECUR_ONOBJECT, " & _
                                            "SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, MANAGECONTAINER, SECUR_ONCONVENTION, MODELTASK, SECUR_ONSTATE, " & _
                                            "ADDTASKONOBJET, AUTOLOCKTASK, VALIDMAINDOCTASK, MUSTHAVEOPENCLOSEDATE, NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, DESCORGANISMEPUBLIC, MAXOBJSUPPR, NBROBJSUPPR, " & _
                                            "GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, AUTOBUILDSENDEMAIL, ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, ACTIVERNOSEQ_FICHIER, " & _
                                            "NOMBREETIQUETTESDEFAUT, MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, DECLAS_CONFIDENT_ASA, DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, CSP_CONV, CSP_INBOXID, CSP_FORMSID, " & _
                                            "SECUR_PERMISSIVE, HIDEDENIEDOBJECTS, " & _
                                            "AUTOGENERATE_RESOLUTION_NUMBER, RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX, RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, " & _
                                            "CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, RESOLUTION_WORDING, START_TIME_AND_DURATION, MUNICIPALCOUNCIL, EXTRACT_CONTENT_FORM, " & _
                                            "LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION, RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, STYLESECTIONBOLD, STYLESECTIONUNDERLINE, STYLESECTIONITALIC, " & _
                                            "STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC, STYLEOTHERITEMBOLD, STYLEOTHERITEMUNDERLINE, STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION, DECLAS_CONFIDENT_ASA_ELEC, " & _
                                            "DECLAS_CONFIDENT_AINA_ELEC, DECLAS_CONFIDENT_SAINA_ELEC, GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, AUTO_LOCK_MODIFY_FILE, TEMPLATE_DIARYID, TITLEMODELMETACSP, SCHEDULEMETAVALUE, DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, " & _
                                            "CONVIDGD, CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2, TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, CREDITCERTIFICATE_WORDING, CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE, " & _
                                            "CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS, REPONSE_COURRIEL_PREDEFINI, ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD, CONVIDCSP, ACTIVATE_FILE_VIEWER_GC, " & _
                                            "ACTIVATE_TASKMODEL_METADATA, MAXLENGTHTITLEDOCPHYSIQUE , REGLEDELEGATION1, REGLEDELEGATION2, REGLEDELEGATION3, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS, OPNOSEQUENCECLASSIFICATION, OPNOSEQUENCEGLOBAL, CSP_INBOX_AFTER_NEWFORM_SAVE, " & _
                                            "CSP_FORCEVIEWINGBEFOREAPPROVAL, REGLEDELEGATION4 , " & _
                                            "SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, CalCalDatObj365SAI, DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW, " & _
                                            "PROPAGATE_PERMISSIVE_SECURITY, BLOCKEDITFORMINAPPROVAL " & _
                                            "FROM PGDOC_PARAMETRES"

        ''' <summary>
        ''' Because this field is Shared, every instance writes through the same logger, which is
        ''' fetched once when the class is first initialized.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' The session's connection is read again on every access and is not cached, so this
        ''' property always reflects whatever connection Session currently holds; it does not open
        ''' that connection.
        ''' </summary>
        Private ReadOnly Property ConnexionOracle() As OracleConnection
            Get
                ' CType throws InvalidCastException if the session holds a connection of another
                ' provider type. If Session.Connection is Nothing, it returns Nothing, and the
                ' failure surfaces later, where the connection is first used.
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

    End Class
End Namespace
