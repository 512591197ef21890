' Inserts one row of system-wide settings into PGDOC_PARAMETRES from a Parametres object, then
' writes a few more settings as configuration group/key pairs. The single method works inside the
' Session's transaction. It opens a transaction only when none is active, and only then commits or
' rolls back, so a caller that already began one keeps control of it. While binding, it turns
' flags into characters through GetCharFromBoolean, maps sentinel numbers and empty strings to
' NULL, and HTML-encodes most free text. It also writes back to the object it was given: the
' generated key, a defaulted counter and possibly a forced security value. Any failure is logged
' and rethrown as a DALException that wraps the original exception.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Config
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.AntiXSSProtection

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle

    Partial Public Class OracleParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

#Region "Methods"

#Region "public et protected"

        '''////////////////////////////////////////////////////////////////////////////////////
        ''' <summary>
        ''' Insér les paramètres système
        ''' </summary>
        '''////////////////////////////////////////////////////////////////////////////////////
        Private Sub InsererUnParametre(ByVal newParametres As Parametres) Implements IParametresDAL.InsererUnParametre
            ' Declared before the Try and set to Nothing so the Finally block can tell whether the
            ' command was ever created before it disposes of it.
            Dim insertCommand As OracleCommand = Nothing
            ' True only when this call opened the transaction. It decides whether this method or
            ' its caller commits or rolls back, and stays False when the session was already in a
            ' transaction.
            Dim autoBeginCommit As Boolean
            'Se permettre d'avoir un point de Départ
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' Records ownership, so the commit at the end and the rollback in the Catch apply
                ' only to a transaction begun here. A transaction inherited from the caller is
                ' left open whether the insert succeeds or fails.
                autoBeginCommit = True
                ' This runs before the Try. If beginning the transaction fails, the exception
                ' reaches the caller directly, with no logging, no DALException wrapping and no
                ' rollback attempt.
                Session.BeginTransaction()
            End If
            ' Every step that can fail after the transaction may have been opened sits inside this
            ' Try. The Catch can then undo the transaction it owns, and the Finally always
            ' releases the command.
            Try
                insertCommand = New OracleCommand
                insertCommand.CommandType = CommandType.Text
                ' The command uses the class's Oracle connection and is attached to the session's
                ' transaction on the next step. The insert therefore commits or rolls back
                ' together with the rest of the session's work, including the configuration writes
                ' at the end.
                insertCommand.Connection = ConnexionOracle

                'L'insérer dans la transaction courante
                Session.BindToTransaction(insertCommand)

                ' The text is a PL/SQL anonymous block around a single INSERT. Its RETURNING
                ' clause copies the generated IDPARAMETRES into the :IDRETURN output bind, so the
                ' new key comes back in the same execution without a separate query. Each column
                ' in the list matches the placeholder at the same position in VALUES, and the
                ' AddParamToCommand calls below follow that same order. When adding a setting, put
                ' its column, its placeholder and its parameter call at matching positions in all
                ' three places.
                insertCommand.CommandText =
                    " DECLARE IDRETURN NUMBER(16);" +
                    " BEGIN " +
                    "INSERT INTO PGDOC_PARAMETRES " +
                    "(IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, MASQUECODECLASSIFICATION, VALIDCODEAVECPLAN, " +
                    "GENERERTITREPLAN, MODIFPERIODESCONSERVATION, VALIDDUREEAVECCALENDRIER, SUBDUNIFORME, " +
                    "SUBDNOMINATIVE, SUBDSPECIFIQUE, SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, SUBDSPECIFIQUEMASQUE, " +
                    "SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, " +
                    "MOISDEBUTANNEEFINANCIERE, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, " +
                    "TYPESAISIEDATEOUVERTURE, TYPESAISIEDATEFERMETURE, TYPESAISIEANNEEFINANCIERE, MASQUELOCALISATION, " +
                    "DELAIEMPRUNT, GENERERNOCONTENANT, VALIDERLOCALISATION, NBRESEGMENTS, MASQUESEQUENCE, MASQUENOCONTENANT, " +
                    "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, SECUR_ONUNITEADM, SECUR_ONOBJECT, SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, MANAGECONTAINER, " +
                    "SECUR_ONCONVENTION, MODELTASK, SECUR_ONSTATE, ADDTASKONOBJET, AUTOLOCKTASK, VALIDMAINDOCTASK, MUSTHAVEOPENCLOSEDATE, " +
                    "NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, DESCORGANISMEPUBLIC, MAXOBJSUPPR, NBROBJSUPPR, " +
                    "GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, AUTOBUILDSENDEMAIL, ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, " +
                    "ACTIVERNOSEQ_FICHIER, NOMBREETIQUETTESDEFAUT, MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, DECLAS_CONFIDENT_ASA, " +
                    "DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, CSP_CONV, CSP_INBOXID, CSP_FORMSID, " +
                    "SECUR_PERMISSIVE, HIDEDENIEDOBJECTS, AUTOGENERATE_RESOLUTION_NUMBER, " +
                    "RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX, " +
                    "RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, " +
                    "RESOLUTION_WORDING, START_TIME_AND_DURATION, MUNICIPALCOUNCIL, EXTRACT_CONTENT_FORM, " +
                    "LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION, RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, " +
                    "STYLESECTIONBOLD, STYLESECTIONUNDERLINE, STYLESECTIONITALIC, " +
                    "STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC, " +
                    "STYLEOTHERITEMBOLD, STYLEOTHERITEMUNDERLINE, STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION, DECLAS_CONFIDENT_ASA_ELEC, " +
                    "DECLAS_CONFIDENT_AINA_ELEC, DECLAS_CONFIDENT_SAINA_ELEC, GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, " +
                     "AUTO_LOCK_MODIFY_FILE, TEMPLATE_DIARYID, TITLEMODELMETACSP, SCHEDULEMETAVALUE, DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, " +
"CONVIDGD, CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2, TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, " +
"CREDITCERTIFICATE_WORDING, CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE, " +
"CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS, " +
"REPONSE_COURRIEL_PREDEFINI, ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD, CONVIDCSP, " +
"ACTIVATE_FILE_VIEWER_GC, ACTIVATE_TASKMODEL_METADATA, MAXLENGTHTITLEDOCPHYSIQUE" +
", REGLEDELEGATION1" +
", REGLEDELEGATION2" +
", REGLEDELEGATION3, REGLEDELEGATION4, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS" +
", OPNOSEQUENCECLASSIFICATION " +
", OPNOSEQUENCEGLOBAL, CSP_INBOX_AFTER_NEWFORM_SAVE, CSP_FORCEVIEWINGBEFOREAPPROVAL, " +
"SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, " +
"CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, CalCalDatObj365SAI," +
"DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW, " +
"PROPAGATE_PERMISSIVE_SECURITY " +
", BLOCKEDITFORMINAPPROVAL) " +
" values (" +
":idConvention,:GenDureeConservation,:GenAffichageDuVolume,:ClasMasqueCodeC,:ClasValidCodeAvecPlan," +
" :ClasGenererTitrePlan, :ClasModifPeriodesC, :ClasValidDureeAvecC," +
" :SubdUniforme, :SubdNominative, :SubdSpecifique, :SubUniformeMasque, :SubdNominativeMasque, :SubdSpecifiqueMasque, :SubdUniformeNiveau, :SubdNominativeNiveau, :SubdSpecifiqueNiveau," +
" :CalMoisDebutAnnneeF, :CalCalculDatPhyASA, :CalCalculDatPysSAI, :CalCalculDatElASA, :CalCalculDatElcSAI," +
" :CalTypeSaisieDateO, :CalTypeSaisieDateF, :CalTypeSaisieAnneeF, :DepMasquelocalisation," +
" :DepDelaiEmprunt, :DepGenererNoContenant, :DepValiderLocalisation, :DepNbreSegments, :masqueSequence, :DepMasqueNoContenant," +
":Creele, :CreePar, :Modifiele, :ModifiePar, :GenSecurOnUniteAdm, :GenSecurOnObject, :GenSecurWithConfidentiality, :SequenceSeparator, :Managecontainer," +
" :GenSecurOnConvention, :ModelTask, :GenSecurOnState, :AddTaskOnObjet, :AutoLockTask, :ValidMainDocTask, :MusthaveOpenCloseDate," +
" :NoCalendrierConservation, :NoOrganismePublic, :DescOrganismePublic, :MaxObjSuppr, :NbrObjSuppr," +
" :ClasGenererTitrePlanNiv1, :ClasGenererTitrePlanNiv2, :AutoBuildSendEmail, :ActiverNoSeqDossierPhys, :ActiverNoSeqDossierGID," +
" :ActiverNoSeqFichier, :NombreEtiquettesDefaut, :ManualRuleOnObject, :InformationsParDepot, :Declas_confident_asa," +
" :Declas_confident_aina, :Declas_confident_saina, :Csp_conv, :Csp_inboxid, :Csp_formsid," +
" :secur_permissive, :hidedeniedobjects, :autogenerateresolutionnumber," +
" :resolution_number_static_part, :resolution_number_nb_character, :resolution_number_is_prefix," +
" :resolution_number_next_number, :nextnumpage_minutes, :csp_language_1, :resolutionnumberproposedby, :resolutionwording," +
" :starttimeandduration, :municipalcouncil, :extractcontentform," +
" :listmembersformat, :templateminutesid, :templateresolutionid, :listmembersformatresolution, :resolutionwordingminutes, :templatescheduleid," +
" :stylesectionbold, :stylesectionunderline, :stylesectionitalic," +
" :stylesectionwithformbold, :stylesectionwithformunderline, :stylesectionwithformitalic," +
" :styleotheritembold, :styleotheritemunderline, :styleotheritemitalic, :newlinebeforemastersection, :Declas_confident_asa_elec," +
" :Declas_confident_aina_elec, :Declas_confident_saina_elec, :generatesubsectionbookmark, :hideimdfolderhomepage," +
" :autolockmodifyfile, :template_diaryid, :titlemodelmetacsp, :schedulemetavalue, :diarymetavalue, :resometavalue, :pvmetavalue, :linereturncommentreso," +
" :convidgd, :creditcertif_code, :creditcertif_next_number, :csp_language_2, :tasknumberactivate, :labelforfirstleveltask," +
" :creditcertificate_wording, :createfactsheet, :pdfpreviewfolderbookmark, :securityontaskdates, :addchildtaskafterduedate," +
" :closetaskanytime, :managenumericcopy, :hideimdfoldergm, :showformpreview, :generateprincipalpoints," +
" :reponsecourrielpredefini, :envoiecourrielpredefini, :activatefileviewer, :validateclosingdateopenperiod, :convidcsp," +
" :activatefileviewergc, :activatetaskmodelmetadata, :maxlengthtitledocphysique " +
", :regleDelegation1 " +
", :regleDelegation2 " +
", :regleDelegation3" +
", :regleDelegation4" +
", :disablefileaddontask" +
", :hideimdfoldersygedis " +
", :opnosequenceclassification " +
", :opnosequenceglobal" +
", :cspinboxafternewformsave" +
", :cspforceviewingbeforeapproval, " +
" :signatureautomatique, :afficherdate, :affichernomtexte, :affichagesignature1, :affichagesignature2," +
" :closesubtasksoncomplete, :CalCalDatObj365ASA, :CalCalDatObj365SAI," +
" :delegationgrantpermissions, :addattachmentsinmergepreview, " +
":propagatepermissivesecurity " +
", :blockeditforminapproval) " +
" returning IDPARAMETRES into :IDRETURN;" +
" END; "

                ' Inside this With block every leading "." refers to newParametres, and several
                ' members are written as well as read. Changes made before ExecuteNonQuery stay on
                ' the caller's object even when the insert then fails and is rolled back: the
                ' forced GenSecurOnConvention, the defaulted CreditCertifNextNumber, and whatever
                ' ModifyDateCreeUserProperties sets.
                With newParametres
                    ' IdConvention and GenDureeConservation are bound as 64-bit integers with no
                    ' zero-to-NULL mapping, unlike the optional identifiers further down. A 0 here
                    ' is stored as 0.
                    OracleCommon.AddParamToCommand(insertCommand, "IdConvention", OracleDbType.Int64, .IdConvention)
                    OracleCommon.AddParamToCommand(insertCommand, "GenDureeConservation", OracleDbType.Int64, .GenDureeConservation)
                    ' Each boolean goes through GetCharFromBoolean, which turns the flag into the
                    ' single character these flag columns hold. The same helper is used for every
                    ' flag property below, whether the parameter is declared Char or Varchar2.
                    OracleCommon.AddParamToCommand(insertCommand, "GenAffichageDuVolume", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsGenAffichageDuVolume))
                    ' Masks and other free text are HTML-encoded before storage. The column
                    ' therefore holds the encoded text rather than the raw input, and code reading
                    ' it back must expect that.
                    OracleCommon.AddParamToCommand(insertCommand, "ClasMasqueCodeC", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ClasMasqueCodeClassification))
                    OracleCommon.AddParamToCommand(insertCommand, "ClasValidCodeAvecPlan", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasValidCodeAvecPlan))
                    OracleCommon.AddParamToCommand(insertCommand, "ClasGenererTitrePlan", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlan))
                    OracleCommon.AddParamToCommand(insertCommand, "ClasModifPeriodesC", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasModifPeriodesConservation))
                    OracleCommon.AddParamToCommand(insertCommand, "ClasValidDureeAvecC", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasValidDureeAvecCalendrier))
                    OracleCommon.AddParamToCommand(insertCommand, "SubdUniforme", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsSubdUniforme))
                    OracleCommon.AddParamToCommand(insertCommand, "SubdNominative", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsSubdNominative))
                    OracleCommon.AddParamToCommand(insertCommand, "SubdSpecifique", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsSubdSpecifique))
                    OracleCommon.AddParamToCommand(insertCommand, "SubUniformeMasque", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.SubUniformeMasque))
                    OracleCommon.AddParamToCommand(insertCommand, "SubdNominativeMasque", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.SubdNominativeMasque))
                    OracleCommon.AddParamToCommand(insertCommand, "SubdSpecifiqueMasque", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.SubdSpecifiqueMasque))
                    ' The three subdivision levels are bound as plain integers. Unlike the
                    ' identifier fields later, 0 is not mapped to NULL, so a level of 0 is stored
                    ' as 0.
                    OracleCommon.AddParamToCommand(insertCommand, "SubdUniformeNiveau", OracleDbType.Int64, .SubdUniformeNiveau)
                    OracleCommon.AddParamToCommand(insertCommand, "SubdNominativeNiveau", OracleDbType.Int64, .SubdNominativeNiveau)
                    OracleCommon.AddParamToCommand(insertCommand, "SubdSpecifiqueNiveau", OracleDbType.Int64, .SubdSpecifiqueNiveau)
                    ' The starting month of the financial year is inserted as whatever number the
                    ' object holds. No range check is made at this point.
                    OracleCommon.AddParamToCommand(insertCommand, "CalMoisDebutAnnneeF", OracleDbType.Int64, .CalMoisDebutAnnneeFinanciere)
                    ' The four date-calculation settings are converted with CInt and sent as Char
                    ' parameters, so the column stores each setting's numeric value rather than
                    ' its name.
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalculDatPhyASA", OracleDbType.Char, CInt(.CalCalDatPhyASA))
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalculDatPysSAI", OracleDbType.Char, CInt(.CalCalDatPhySAI))
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalculDatElASA", OracleDbType.Char, CInt(.CalCalDatElectASA))
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalculDatElcSAI", OracleDbType.Char, CInt(.CalCalDatElectSAI))
                    ' The three entry-type settings are passed through unchanged as Char
                    ' parameters, with no boolean conversion and no HTML encoding.
                    OracleCommon.AddParamToCommand(insertCommand, "CalTypeSaisieDateO", OracleDbType.Char, .CalTypeSaisieDateOuverture)
                    OracleCommon.AddParamToCommand(insertCommand, "CalTypeSaisieDateF", OracleDbType.Char, .CalTypeSaisieDateFermeture)
                    OracleCommon.AddParamToCommand(insertCommand, "CalTypeSaisieAnneeF", OracleDbType.Char, .CalTypeSaisieAnneeFinanciere)
                    ' The location mask is HTML-encoded like the other masks. The borrowing delay
                    ' and segment count that follow are raw integers, with 0 kept as 0.
                    OracleCommon.AddParamToCommand(insertCommand, "DepMasquelocalisation", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.DepMasquelocalisation))
                    OracleCommon.AddParamToCommand(insertCommand, "DepDelaiEmprunt", OracleDbType.Int64, .DepDelaiEmprunt)
                    OracleCommon.AddParamToCommand(insertCommand, "DepGenererNoContenant", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsDepGenererNoContenant))
                    OracleCommon.AddParamToCommand(insertCommand, "DepValiderLocalisation", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsDepValiderLocalisation))
                    OracleCommon.AddParamToCommand(insertCommand, "DepNbreSegments", OracleDbType.Int64, .DepNbreSegments)
                    ' The sequence mask and the container-number mask are both HTML-encoded text,
                    ' bound in the order of their placeholders.
                    OracleCommon.AddParamToCommand(insertCommand, "masqueSequence", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.MasqueSequence))
                    OracleCommon.AddParamToCommand(insertCommand, "DepMasqueNoContenant", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.DepMasqueNoContenant))
                    'entités
                    .ModifyDateCreeUserProperties()
                    ' The call to ModifyDateCreeUserProperties just above must stay before these
                    ' four parameters, because they read CreerLe, CreerPar, ModifieLe and
                    ' ModifiePar from the object. Moving the call after them would bind whatever
                    ' audit values the object held on entry.
                    OracleCommon.AddParamToCommand(insertCommand, "Creele", OracleDbType.TimeStamp, .CreerLe)
                    ' User names are HTML-encoded like other text, while the two dates just around
                    ' them are bound as TimeStamp values.
                    OracleCommon.AddParamToCommand(insertCommand, "CreePar", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.CreerPar))
                    OracleCommon.AddParamToCommand(insertCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                    OracleCommon.AddParamToCommand(insertCommand, "ModifiePar", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ModifiePar))
                    ' These three security flags are declared Varchar2, while the earlier flags
                    ' are Char. Both kinds receive the GetCharFromBoolean result.
                    OracleCommon.AddParamToCommand(insertCommand, "GenSecurOnUniteAdm", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsGenSecurOnUniteAdm))
                    OracleCommon.AddParamToCommand(insertCommand, "GenSecurOnObject", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsGenSecurOnObject))
                    OracleCommon.AddParamToCommand(insertCommand, "GenSecurWithConfidentiality", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsGenSecurWithConfidentiality))
                    ' A separator that is Nothing or empty is bound as NULL. Only a non-empty
                    ' separator is HTML-encoded and stored.
                    If (String.IsNullOrEmpty(.SequenceSeparator)) Then
                        OracleCommon.AddParamToCommand(insertCommand, "SequenceSeparator", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "SequenceSeparator", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.SequenceSeparator))
                    End If
                    ' The container-management flag is the last value before the
                    ' convention-security check below.
                    OracleCommon.AddParamToCommand(insertCommand, "Managecontainer", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsManageContainer))

                    ' CountIsSecurityOnConvention, another member of this class, is queried in the
                    ' middle of binding. When it returns more than zero, GenSecurOnConvention is
                    ' forced to "O" on the caller's object, overriding whatever the caller set,
                    ' and that value is what gets inserted. With a count of 0, the caller's own
                    ' value is kept and encoded as is.
                    If CountIsSecurityOnConvention() > 0 Then
                        .GenSecurOnConvention = "O"
                    End If

                    OracleCommon.AddParamToCommand(insertCommand, "GenSecurOnConvention", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.GenSecurOnConvention))
                    ' The task-model flag sits between the two security values, matching the
                    ' placeholder order.
                    OracleCommon.AddParamToCommand(insertCommand, "ModelTask", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsModelTask))
                    ' GenSecurOnState is a string, not a flag, so it is HTML-encoded rather than
                    ' passed through GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "GenSecurOnState", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.GenSecurOnState))
                    ' The AddTaskOnObjet column receives the CantAddTaskOnObjet property. The
                    ' stored character follows that property's value directly, and nothing is
                    ' inverted here.
                    OracleCommon.AddParamToCommand(insertCommand, "AddTaskOnObjet", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CantAddTaskOnObjet))
                    OracleCommon.AddParamToCommand(insertCommand, "AutoLockTask", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsAutoLockTask))
                    OracleCommon.AddParamToCommand(insertCommand, "ValidMainDocTask", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsValidMainDocTask))
                    OracleCommon.AddParamToCommand(insertCommand, "MusthaveOpenCloseDate", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsMustHaveOpenCloseDate))
                    ' The calendar number, public body number and description are HTML-encoded
                    ' text. They have no IsNullOrEmpty branch, unlike the separator above, so the
                    ' encoder receives whatever the property holds.
                    OracleCommon.AddParamToCommand(insertCommand, "NoCalendrierConservation", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.NumeroCalendrier))
                    OracleCommon.AddParamToCommand(insertCommand, "NoOrganismePublic", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.NumeroOrganismePublic))
                    OracleCommon.AddParamToCommand(insertCommand, "DescOrganismePublic", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.DescriptionOrganismePublic))
                    ' The maximum and current counts of deletable objects are bound as plain
                    ' integers, with 0 kept as 0.
                    OracleCommon.AddParamToCommand(insertCommand, "MaxObjSuppr", OracleDbType.Int64, .MaxObjSuppr)
                    OracleCommon.AddParamToCommand(insertCommand, "NbrObjSuppr", OracleDbType.Int64, .NbrObjSuppr)
                    OracleCommon.AddParamToCommand(insertCommand, "ClasGenererTitrePlanNiv1", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlanNiv1))
                    OracleCommon.AddParamToCommand(insertCommand, "ClasGenererTitrePlanNiv2", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlanNiv2))
                    OracleCommon.AddParamToCommand(insertCommand, "AutoBuildSendEmail", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsAutoBuildSendEmail))
                    ' The three sequence-number activation flags, for physical folders, GID
                    ' folders and files, are each stored through GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "ActiverNoSeqDossierPhys", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsActivationNoSeqDossierPhysique))
                    OracleCommon.AddParamToCommand(insertCommand, "ActiverNoSeqDossierGID", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsActivationNoSeqDossierGID))
                    OracleCommon.AddParamToCommand(insertCommand, "ActiverNoSeqFichier", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsActivationNoSeqFichier))
                    ' The default label count is a raw integer. The two flags that follow are
                    ' converted like the others.
                    OracleCommon.AddParamToCommand(insertCommand, "NombreEtiquettesDefaut", OracleDbType.Int64, .NombreEtiquettesDefaut)
                    OracleCommon.AddParamToCommand(insertCommand, "ManualRuleOnObject", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ManualRuleOnObject))
                    OracleCommon.AddParamToCommand(insertCommand, "InformationsParDepot", OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsInformationsParDepot))

                    ' For the three declassification settings, -1 is the sentinel for "no value".
                    ' A value of -1 is stored as NULL and any other number as itself: -1 gives
                    ' NULL, 0 gives 0, 5 gives 5. Here 0 is a real value, unlike the identifier
                    ' fields below, where 0 means none.
                    If .DeclasConfidentASA = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_asa", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_asa", OracleDbType.Int64, .DeclasConfidentASA)
                    End If
                    ' Same -1-to-NULL rule as the setting above, applied to the AINA value.
                    If .DeclasConfidentAINA = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_aina", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_aina", OracleDbType.Int64, .DeclasConfidentAINA)
                    End If

                    ' Same -1-to-NULL rule, applied to the SAINA value.
                    If .DeclasConfidentSAINA = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_saina", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_saina", OracleDbType.Int64, .DeclasConfidentSAINA)
                    End If


                    ' The enabled state is stored as the value CryptoUtils.EncryptTripleDES
                    ' returns for "1", not as a flag character. When IsCspConv is False the column
                    ' gets NULL.
                    If .IsCspConv Then
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_conv", OracleDbType.Varchar2, CryptoUtils.EncryptTripleDES("1"))
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_conv", OracleDbType.Varchar2, DBNull.Value)
                    End If

                    ' For identifiers, 0 means none. A CspInboxID of 0 binds NULL and 57 binds 57.
                    ' The same rule covers CspFormsID just below and the template and convention
                    ' identifiers further on.
                    If .CspInboxID = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_inboxid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_inboxid", OracleDbType.Int64, .CspInboxID)
                    End If
                    If .CspFormsID = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_formsid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Csp_formsid", OracleDbType.Int64, .CspFormsID)
                    End If

                    ' The permissive-security, hide-denied-objects and automatic resolution-number
                    ' flags are each stored through GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "secur_permissive", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsManagePermissiveSecurity))
                    OracleCommon.AddParamToCommand(insertCommand, "hidedeniedobjects", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.HideDeniedObjects))
                    OracleCommon.AddParamToCommand(insertCommand, "autogenerateresolutionnumber", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AutoGenerateResolutionNumber))

                    ' A resolution-number static part that is Nothing or empty is stored as NULL.
                    ' Any other value is HTML-encoded first.
                    If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                        OracleCommon.AddParamToCommand(insertCommand, "resolution_number_static_part", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "resolution_number_static_part", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ResolutionNumberStaticPart))
                    End If
                    ' A character count of 0 is treated as not set, and a NULL Int64 parameter is
                    ' added. Any other count, for example 6, is bound as is.
                    If .ResolutionNumberNbrCharacter = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "resolution_number_static_part", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "resolution_number_nb_character", OracleDbType.Int64, .ResolutionNumberNbrCharacter)
                    End If
                    ' The prefix flag records whether the static part goes before the number.
                    OracleCommon.AddParamToCommand(insertCommand, "resolution_number_is_prefix", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ResolutionNumberStaticPartIsPrefix))
                    ' The next resolution number is bound as is. Unlike CreditCertifNextNumber
                    ' further down, a 0 here is not changed to 1.
                    OracleCommon.AddParamToCommand(insertCommand, "resolution_number_next_number", OracleDbType.Int64, .ResolutionNumberNextNumber)
                    OracleCommon.AddParamToCommand(insertCommand, "nextnumpage_minutes", OracleDbType.Int64, .NextNumPageMinutes)
                    ' CSP_Language_1 and ResolutionWording are bound as given. They get neither
                    ' the HTML encoding nor the NULL mapping that CSP_Language_2 receives further
                    ' down.
                    OracleCommon.AddParamToCommand(insertCommand, "csp_language_1", OracleDbType.Varchar2, .CSP_Language_1)
                    OracleCommon.AddParamToCommand(insertCommand, "resolutionnumberproposedby", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ResolutionNumberProposedBy))
                    OracleCommon.AddParamToCommand(insertCommand, "resolutionwording", OracleDbType.Varchar2, .ResolutionWording)

                    ' The meeting-related flags for start time and duration, municipal council and
                    ' form content extraction are each converted through GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "starttimeandduration", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StartTimeAndDuration))
                    OracleCommon.AddParamToCommand(insertCommand, "municipalcouncil", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.MunicipalCouncil))
                    OracleCommon.AddParamToCommand(insertCommand, "extractcontentform", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ExtractContentForm))

                    ' The member-list formats and the minutes resolution wording are HTML-encoded
                    ' text with no NULL mapping.
                    OracleCommon.AddParamToCommand(insertCommand, "listmembersformat", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ListMembersFormat))

                    ' The template identifiers use the 0-means-none rule: a TemplateMinutesID of 0
                    ' stores NULL, and any other identifier is stored unchanged.
                    If .TemplateMinutesID = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "templateminutesid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "templateminutesid", OracleDbType.Int64, .TemplateMinutesID)
                    End If

                    ' Same 0-to-NULL rule for the resolution template identifier.
                    If .TemplateResolutionID = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "templateresolutionid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "templateresolutionid", OracleDbType.Int64, .TemplateResolutionID)
                    End If

                    OracleCommon.AddParamToCommand(insertCommand, "listmembersformatresolution", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ListMembersFormatResolution))
                    OracleCommon.AddParamToCommand(insertCommand, "resolutionwordingminutes", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ResolutionWordingMinutes))

                    ' Same 0-to-NULL rule for the schedule template identifier.
                    If .TemplateScheduleId = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "templatescheduleid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "templatescheduleid", OracleDbType.Int64, .TemplateScheduleId)
                    End If

                    ' The nine style flags (bold, underline and italic, for sections, sections
                    ' with forms and other items) are all stored through GetCharFromBoolean in the
                    ' order of their placeholders.
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionbold", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionBold))
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionunderline", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionUnderline))
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionitalic", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionItalic))
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionwithformbold", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionWithFormBold))
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionwithformunderline", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionWithFormUnderline))
                    OracleCommon.AddParamToCommand(insertCommand, "stylesectionwithformitalic", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleSectionWithFormItalic))
                    OracleCommon.AddParamToCommand(insertCommand, "styleotheritembold", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleOtherItemBold))
                    OracleCommon.AddParamToCommand(insertCommand, "styleotheritemunderline", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleOtherItemUnderline))
                    OracleCommon.AddParamToCommand(insertCommand, "styleotheritemitalic", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.StyleOtherItemItalic))
                    OracleCommon.AddParamToCommand(insertCommand, "newlinebeformastersection", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.NewLineBeforeMasterSection))

                    ' The electronic counterparts of the three declassification settings use the
                    ' same rule as the physical ones above: -1 becomes NULL and any other number
                    ' is kept.
                    If .DeclasConfidentASA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_asa_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_asa_elec", OracleDbType.Int64, .DeclasConfidentASA_ELEC)
                    End If
                    ' Same -1-to-NULL rule for the electronic AINA value.
                    If .DeclasConfidentAINA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_aina_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_aina_elec", OracleDbType.Int64, .DeclasConfidentAINA_ELEC)
                    End If

                    ' Same -1-to-NULL rule for the electronic SAINA value.
                    If .DeclasConfidentSAINA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_saina_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "Declas_confident_saina_elec", OracleDbType.Int64, .DeclasConfidentSAINA_ELEC)
                    End If

                    ' The bookmark, home-page folder and automatic file-lock flags are converted
                    ' like the other booleans.
                    OracleCommon.AddParamToCommand(insertCommand, "generatesubsectionbookmark", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.GenerateSubSectionBookmark))
                    OracleCommon.AddParamToCommand(insertCommand, "hideimdfolderhomepage", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.HideIMDFolderHomePage))
                    OracleCommon.AddParamToCommand(insertCommand, "autolockmodifyfile", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AutoLockModifyFile))

                    ' A diary template identifier of 0 is stored as NULL, and any other identifier
                    ' as itself.
                    If .TemplateDiaryID = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "template_diaryid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "template_diaryid", OracleDbType.Int64, .TemplateDiaryID)
                    End If

                    ' The five title and metadata strings share one pattern: Nothing or empty
                    ' becomes NULL, and any other value is HTML-encoded. A caller that clears one
                    ' of these to "" therefore gets NULL in the table.
                    If String.IsNullOrEmpty(.TitleModelMetaCSP) Then
                        OracleCommon.AddParamToCommand(insertCommand, "titlemodelmetacsp", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "titlemodelmetacsp", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.TitleModelMetaCSP))
                    End If
                    If String.IsNullOrEmpty(.ScheduleMetaValue) Then
                        OracleCommon.AddParamToCommand(insertCommand, "schedulemetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "schedulemetavalue", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ScheduleMetaValue))
                    End If
                    If String.IsNullOrEmpty(.DiaryMetaValue) Then
                        OracleCommon.AddParamToCommand(insertCommand, "diarymetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "diarymetavalue", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.DiaryMetaValue))
                    End If
                    If String.IsNullOrEmpty(.ResoMetaValue) Then
                        OracleCommon.AddParamToCommand(insertCommand, "resometavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "resometavalue", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ResoMetaValue))
                    End If
                    If String.IsNullOrEmpty(.PVMetaValue) Then
                        OracleCommon.AddParamToCommand(insertCommand, "pvmetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "pvmetavalue", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.PVMetaValue))
                    End If
                    ' The line-return flag for resolution comments is converted through
                    ' GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "linereturncommentreso", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.LineReturnCommentReso))

                    ' A ConvIdGD of 0 is stored as NULL. Any other convention identifier is bound
                    ' as is.
                    If .ConvIdGD = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "convidgd", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "convidgd", OracleDbType.Int64, .ConvIdGD)
                    End If

                    ' A credit certificate code that is Nothing or empty is stored as NULL.
                    ' Otherwise the code is HTML-encoded.
                    If String.IsNullOrEmpty(.CreditCertifCode) Then
                        OracleCommon.AddParamToCommand(insertCommand, "creditcertif_code", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "creditcertif_code", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.CreditCertifCode))
                    End If
                    ' A next number of 0 is taken as unset and replaced with 1 on the caller's
                    ' object before binding, so numbering starts at 1. A 0 becomes 1 both in the
                    ' table and on the object, a 7 stays 7, and negative values are left as they
                    ' are.
                    If .CreditCertifNextNumber = 0 Then
                        .CreditCertifNextNumber = 1
                    End If
                    OracleCommon.AddParamToCommand(insertCommand, "creditcertif_next_number", OracleDbType.Int64, .CreditCertifNextNumber)

                    ' The second language follows the empty-to-NULL, otherwise-encoded pattern.
                    If String.IsNullOrEmpty(.CSP_Language_2) Then
                        OracleCommon.AddParamToCommand(insertCommand, "csp_language_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "csp_language_2", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.CSP_Language_2))
                    End If

                    ' The task-numbering flag is converted through GetCharFromBoolean. The
                    ' first-level task label after it is encoded with no NULL mapping.
                    OracleCommon.AddParamToCommand(insertCommand, "tasknumberactivate", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.TaskNumberActivate))
                    OracleCommon.AddParamToCommand(insertCommand, "labelforfirstleveltask", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.LabelForFirstLevelTask))

                    ' The credit certificate wording follows the empty-to-NULL, otherwise-encoded
                    ' pattern.
                    If String.IsNullOrEmpty(.CreditCertificateWording) Then
                        OracleCommon.AddParamToCommand(insertCommand, "creditcertificate_wording", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "creditcertificate_wording", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.CreditCertificateWording))
                    End If

                    ' The fact-sheet, PDF bookmark, task-date security, child-task and
                    ' close-anytime flags, plus the numeric-copy flag, are each converted through
                    ' GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "createfactsheet", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CreateFactSheet))
                    OracleCommon.AddParamToCommand(insertCommand, "pdfpreviewfolderbookmark", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.PdfPreviewFolderBookmark))
                    OracleCommon.AddParamToCommand(insertCommand, "securityontaskdates", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.SecurityOnTaskDates))
                    OracleCommon.AddParamToCommand(insertCommand, "addchildtaskafterduedate", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AddChildTaskAfterDueDate))
                    OracleCommon.AddParamToCommand(insertCommand, "closetaskanytime", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CloseTaskAnytime))
                    OracleCommon.AddParamToCommand(insertCommand, "managenumericcopy", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ManageNumericCopy))
                    ' HideIMDFolderGM is a string, not a boolean. Nothing or empty is stored as
                    ' NULL, and any other value is stored verbatim without HTML encoding.
                    If String.IsNullOrEmpty(.HideIMDFolderGM) Then
                        OracleCommon.AddParamToCommand(insertCommand, "hideimdfoldergm", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "hideimdfoldergm", OracleDbType.Varchar2, .HideIMDFolderGM)
                    End If
                    OracleCommon.AddParamToCommand(insertCommand, "showformpreview", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ShowFormPreview))

                    OracleCommon.AddParamToCommand(insertCommand, "generatepincipalpoints", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.GeneratePrincipalPoints))

                    ' The two predefined email texts are HTML-encoded, with no NULL mapping.
                    OracleCommon.AddParamToCommand(insertCommand, "reponsecourrielpredefini", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.ReponseCourrielPredefini))
                    OracleCommon.AddParamToCommand(insertCommand, "envoiecourrielpredefini", OracleDbType.Varchar2, AntiXSSProtectionService.EncodeHTML(.EnvoieCourrielPredefini))
                    ' The file-viewer and closing-date validation flags are converted through
                    ' GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "activatefileviewer", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ActivateFileViewer))
                    OracleCommon.AddParamToCommand(insertCommand, "validateclosingdateopenperiod", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ValidateClosingDateOpenPeriod))
                    ' A ConvIdCSP of 0 is stored as NULL. Any other identifier is bound as is.
                    If .ConvIdCSP = 0 Then
                        OracleCommon.AddParamToCommand(insertCommand, "convidcsp", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(insertCommand, "convidcsp", OracleDbType.Int64, .ConvIdCSP)
                    End If

                    ' The file-viewer flag and the task-model metadata flag are converted as
                    ' booleans. The maximum physical title length that follows is a raw integer,
                    ' so 0 is kept as 0.
                    OracleCommon.AddParamToCommand(insertCommand, "activatefileviewergc", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ActivateFileViewerGC))
                    OracleCommon.AddParamToCommand(insertCommand, "activatetaskmodelmetadata", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ActivateTaskModelMetadata))
                    OracleCommon.AddParamToCommand(insertCommand, "maxlengthtitledocphysique", OracleDbType.Int64, .MaxLengthTitleDocPhysique)

                    ' The four delegation rules are independent flags, each stored through
                    ' GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "regleDelegation1", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.RegleDelegation1))
                    OracleCommon.AddParamToCommand(insertCommand, "regleDelegation2", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.RegleDelegation2))
                    OracleCommon.AddParamToCommand(insertCommand, "regleDelegation3", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.RegleDelegation3))
                    OracleCommon.AddParamToCommand(insertCommand, "regleDelegation4", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.RegleDelegation4))

                    ' The hideimdfoldersygedis placeholder receives the HideIMDFolderAlrotoIS
                    ' property. Its value is converted like the other flags.
                    OracleCommon.AddParamToCommand(insertCommand, "disablefileaddontask", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.DisableFileAddOnTask))
                    OracleCommon.AddParamToCommand(insertCommand, "hideimdfoldersygedis", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.HideIMDFolderAlrotoIS))
                    OracleCommon.AddParamToCommand(insertCommand, "opnosequenceclassification ", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.OpNoSequenceClassification))
                    ' The global sequence flag, and the two CSP inbox and approval-viewing flags
                    ' after it, are converted as booleans. The inbox flag reads the
                    ' CspInboxAfterNewFomSave property.
                    OracleCommon.AddParamToCommand(insertCommand, "opnosequenceglobal", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.OpNoSequenceGlobal))
                    OracleCommon.AddParamToCommand(insertCommand, "cspinboxafternewformsave", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CspInboxAfterNewFomSave))
                    OracleCommon.AddParamToCommand(insertCommand, "cspforceviewingbeforeapproval", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CspForceViewingBeforeApproval))

                    ' The automatic signature and signature display options are five separate
                    ' flags, each stored through GetCharFromBoolean.
                    OracleCommon.AddParamToCommand(insertCommand, "signatureautomatique", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.SignatureAutomatique))
                    OracleCommon.AddParamToCommand(insertCommand, "afficherdate", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AfficherDate))
                    OracleCommon.AddParamToCommand(insertCommand, "affichernomtexte", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AfficherNomTexte))
                    OracleCommon.AddParamToCommand(insertCommand, "affichagesignature1", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AffichageSignature1))
                    OracleCommon.AddParamToCommand(insertCommand, "affichagesignature2", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.AffichageSignature2))

                    OracleCommon.AddParamToCommand(insertCommand, "closesubtasksoncomplete", OracleDbType.Varchar2, Commun.Oracle.OracleCommon.GetCharFromBoolean(.CloseSubTasksOnComplete))
                    ' The two 365-day calculation settings follow the same CInt-to-Char pattern as
                    ' the four date-calculation settings above.
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalDatObj365ASA", OracleDbType.Char, CInt(.CalCalDatObj365ASA))
                    OracleCommon.AddParamToCommand(insertCommand, "CalCalDatObj365SAI", OracleDbType.Char, CInt(.CalCalDatObj365SAI))
                    ' The delegation, merge-preview, permissive-propagation and approval-edit
                    ' flags are the last input values, matching the final placeholders in VALUES.
                    OracleCommon.AddParamToCommand(insertCommand, "delegationgrantpermissions", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.DelegationGrantPermissions))
                    OracleCommon.AddParamToCommand(insertCommand, "addattachmentsinmergepreview", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AddAttachmentsInMergePreview))
                    OracleCommon.AddParamToCommand(insertCommand, "propagatepermissivesecurity", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.PropagatePermissiveSecurity))
                    OracleCommon.AddParamToCommand(insertCommand, "blockeditforminapproval", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.BlockEditFormInApproval))


                    ' The output parameter carries no value and has Direction set to Output. It is
                    ' added after every input, which matches :IDRETURN being the last placeholder
                    ' in the statement.
                    Dim idParameterParam As OracleParameter = New OracleParameter
                    idParameterParam.OracleDbType = OracleDbType.Int64
                    idParameterParam.ParameterName = "IDRETURN"
                    idParameterParam.Direction = ParameterDirection.Output
                    insertCommand.Parameters.Add(idParameterParam)

                    ' Executing the block sends the INSERT within the session's transaction, and
                    ' nothing is committed yet. Afterwards the output value is converted to Long
                    ' through its string form and stored in IdParametres on the caller's object.
                    ' If no number came back, the parse throws, and the Catch rolls back any
                    ' transaction opened here.
                    insertCommand.ExecuteNonQuery()
                    'Recall the last stored procedure result value from Parameter
                    .IdParametres = Long.Parse(idParameterParam.Value.ToString())
                    'mettre à jour si c'est le cas les différentes clés dans le fichier de config.
                    Config.MettreAJourGroupeCle("Active Directory", "Synchro", CStr(OracleCommon.GetCharFromBoolean(.IsSynchroWithAD)), Session)
                    ' These settings are not columns of PGDOC_PARAMETRES. Each is written as a
                    ' group/key string, as CStr of the GetCharFromBoolean result, after the insert
                    ' but before the commit, with the same Session. If any write throws, control
                    ' jumps to the Catch: the remaining keys are not written, and a transaction
                    ' opened here is rolled back together with the insert.
                    Config.MettreAJourGroupeCle("Dossier GID", "Validate unit adm", CStr(OracleCommon.GetCharFromBoolean(.IsValidateGIDUnitAdm)), Session)
                    Config.MettreAJourGroupeCle("Verrou", "Edition", CStr(OracleCommon.GetCharFromBoolean(.IsVerrouEdition)), Session)
                    Config.MettreAJourGroupeCle("Workflow", "Security", CStr(OracleCommon.GetCharFromBoolean(.IsGenSecurOnWorkflow)), Session)
                    Config.MettreAJourGroupeCle("Gestion", "Miniatures photos", CStr(OracleCommon.GetCharFromBoolean(.AffichageMiniatures)), Session)
                    Config.MettreAJourGroupeCle("Document", "DateReelle", CStr(OracleCommon.GetCharFromBoolean(.IsUpdateDateDocument)), Session)
                    Config.MettreAJourGroupeCle("MFA", "Activate", CStr(OracleCommon.GetCharFromBoolean(.ActivateMFA)), Session)
                    Config.MettreAJourGroupeCle("MFA", "Remember", CStr(OracleCommon.GetCharFromBoolean(.RememberMFA)), Session)
                    ' ExpirationMFA is the only numeric value among these keys. It goes through
                    ' CInt and then CStr, so 30 is written as the text "30".
                    Config.MettreAJourGroupeCle("MFA", "Expiration", CStr(CInt(.ExpirationMFA)), Session)
                    ' The last key covers sign-in with the product account and is converted like
                    ' the other flags.
                    Config.MettreAJourGroupeCle("AZUREAD", "Activate loging with AlroTo account", CStr(OracleCommon.GetCharFromBoolean(.AzureADAlrotoAccountLogin)), Session)
                End With


                ' The commit happens only when this method opened the transaction. When the caller
                ' supplied the transaction, the caller's own commit makes the insert and the
                ' configuration writes permanent together.
                If autoBeginCommit Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' The rollback likewise applies only to a transaction begun here. A caller's
                ' transaction is left for the caller to end after it receives the DALException
                ' thrown below.
                If autoBeginCommit Then
                    Session.RollbackTransaction()
                End If
                ' The original exception is logged, then wrapped. The new message is ERRORMESSAGE
                ' filled with the method name, followed by the original message, and the original
                ' exception is kept as the inner exception.
                m_Logger.Error("Erreur à l'exécution de la fonction 'InsererUnParametres'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "InsererUnParametres") + ex.Message, ex)
            Finally
                ' The Nothing check covers a failure before the command was created. Disposing
                ' releases the command whether the insert succeeded or failed, and the connection
                ' itself is not closed here.
                If insertCommand IsNot Nothing Then
                    insertCommand.Dispose()
                End If
            End Try
        End Sub

#End Region

#End Region

    End Class
    '''//////////////////////////////////////////////////////////////////////////////////////////
    ''' <summary>
    ''' Partie de la classe OracleParametresDAL permettant de gérer les paramètres de AlroTo
    ''' </summary>
    '''//////////////////////////////////////////////////////////////////////////////////////////

End Namespace
