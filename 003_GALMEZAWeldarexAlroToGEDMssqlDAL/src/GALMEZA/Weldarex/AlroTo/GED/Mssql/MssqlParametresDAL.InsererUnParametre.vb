Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.AntiXSSProtection
Imports GALMEZA.Weldarex.AlroTo.Commun.Helpers

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql
    Partial Public Class MssqlParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

#Region "Implémentations des propriétés issues des interfaces implémentées"

#Region "Implémentation de l'interface IParametresDAL"

#Region "Méthodes de manipulation des tables pour la persistance"


        ''' <summary>
        ''' Inserts one settings row into PGDOC_PARAMETRES, stores its new identity in
        ''' newParametres.IdParametres, then writes the related configuration keys. Every failure is
        ''' logged and rethrown as DALException, after a rollback when this method owns the
        ''' transaction.
        ''' </summary>
        Private Sub IParametresDAL_InsererUnParametre(newParametres As Parametres) Implements IParametresDAL.InsererUnParametre

            ' Starts as Nothing so the Finally block can tell whether a command was ever created.
            Dim vcmd As SqlCommand = Nothing
            ' Stays False when the session already has a transaction, so this method then neither
            ' commits nor rolls back.
            Dim bIsTransaction As Boolean

            ' Démarrage de la transaction si besoin
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' Records that this call opened the transaction. When a caller already holds one,
                ' the inserted row and the configuration keys become part of that caller's larger
                ' unit of work, and the caller's own commit or rollback decides whether they are
                ' kept.
                bIsTransaction = True
                ' Runs before the Try, so an exception thrown while opening the transaction does
                ' not reach this method's catch. It is not logged here, not wrapped in
                ' DALException, and no rollback runs.
                Session.BeginTransaction()
            End If

            ' Building the command, executing the batch and writing the configuration keys all sit
            ' in one Try. An exception at any of these steps therefore takes the same path,
            ' whether it comes from a parameter conversion, the INSERT or a configuration update.
            ' That path is a rollback when this method owns the transaction, then logging, then
            ' wrapping in DALException.
            Try
                ' Created inside the Try so that any failure from here on still reaches the
                ' Finally that disposes it. The variable is declared before the Try so that the
                ' Finally can see it.
                vcmd = New SqlCommand
                ' Text command type is needed because CommandText holds a full batch, the INSERT
                ' followed by SET @Id, rather than the name of a stored procedure.
                vcmd.CommandType = CommandType.Text
                ' The command must run on the connection that owns the Session's transaction.
                ' SqlClient rejects a command whose transaction belongs to a different connection,
                ' so the bind on the next step depends on this assignment.
                vcmd.Connection = ConnexionMssql
                ' The command is bound before execution. With SqlClient, a command on a connection
                ' that has a pending local transaction fails on execute unless it is enlisted in
                ' that transaction.
                Session.BindToTransaction(vcmd)
                ' The column list and the values list match by position, so a column added or
                ' removed must be added or removed at the same place in both. Every @name in the
                ' values list needs a parameter added below, or execution fails. SCOPE_IDENTITY()
                ' returns the identity made by this INSERT in this batch, not one made by a
                ' trigger on another table.
                vcmd.CommandText = "INSERT INTO PGDOC_PARAMETRES (IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, " &
                "MASQUECODECLASSIFICATION, VALIDCODEAVECPLAN, GENERERTITREPLAN, MODIFPERIODESCONSERVATION, VALIDDUREEAVECCALENDRIER, SUBDUNIFORME, SUBDNOMINATIVE, SUBDSPECIFIQUE, SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, SUBDSPECIFIQUEMASQUE, SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, " &
                "MOISDEBUTANNEEFINANCIERE, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, TYPESAISIEDATEOUVERTURE, " &
                "TYPESAISIEDATEFERMETURE, TYPESAISIEANNEEFINANCIERE, MASQUELOCALISATION, DELAIEMPRUNT, GENERERNOCONTENANT, VALIDERLOCALISATION, " &
                "NBRESEGMENTS, MASQUESEQUENCE, MASQUENOCONTENANT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, SECUR_ONUNITEADM, SECUR_ONOBJECT, SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, MANAGECONTAINER, " &
                "SECUR_ONCONVENTION, MODELTASK, SECUR_ONSTATE, ADDTASKONOBJET, AUTOLOCKTASK, VALIDMAINDOCTASK, MUSTHAVEOPENCLOSEDATE, NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, DESCORGANISMEPUBLIC, MAXOBJSUPPR, NBROBJSUPPR, GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, AUTOBUILDSENDEMAIL, ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, ACTIVERNOSEQ_FICHIER, NOMBREETIQUETTESDEFAUT, " &
                "MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, DECLAS_CONFIDENT_ASA, DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, CSP_CONV, CSP_INBOXID, CSP_FORMSID, SECUR_PERMISSIVE, HIDEDENIEDOBJECTS,AUTOGENERATE_RESOLUTION_NUMBER, RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX, RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, RESOLUTION_WORDING, START_TIME_AND_DURATION, MUNICIPALCOUNCIL,EXTRACT_CONTENT_FORM, LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION, RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, STYLESECTIONBOLD, STYLESECTIONUNDERLINE, STYLESECTIONITALIC, STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC, STYLEOTHERITEMBOLD, STYLEOTHERITEMUNDERLINE, " &
                 "STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION, DECLAS_CONFIDENT_ASA_ELEC, DECLAS_CONFIDENT_AINA_ELEC, DECLAS_CONFIDENT_SAINA_ELEC, GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, AUTO_LOCK_MODIFY_FILE, TEMPLATE_DIARYID, TITLEMODELMETACSP, SCHEDULEMETAVALUE, DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, CONVIDGD, CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2, TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, CREDITCERTIFICATE_WORDING, CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE, " &
                "CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS, REPONSE_COURRIEL_PREDEFINI, ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD, CONVIDCSP, ACTIVATE_FILE_VIEWER_GC, ACTIVATE_TASKMODEL_METADATA, MAXLENGTHTITLEDOCPHYSIQUE, REGLEDELEGATION1, REGLEDELEGATION2, REGLEDELEGATION3, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS," &
                " OPNOSEQUENCECLASSIFICATION, REGLEDELEGATION4, OPNOSEQUENCEGLOBAL, CSP_INBOX_AFTER_NEWFORM_SAVE, CSP_FORCEVIEWINGBEFOREAPPROVAL, SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, " &
                " CalCalDatObj365SAI, DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW, PROPAGATE_PERMISSIVE_SECURITY, BLOCKEDITFORMINAPPROVAL)  values (@idConvention, @GenDureeConservation, @GenAffichageDuVolume, " &
                "@ClasMasqueCodeC, @ClasValidCodeAvecPlan, @ClasGenererTitrePlan, @ClasModifPeriodesC, @ClasValidDureeAvecC, @SubdUniforme, " &
                "@SubdNominative, @SubdSpecifique, @SubUniformeMasque, @SubdNominativeMasque, @SubdSpecifiqueMasque, @SubdUniformeNiveau, @SubdNominativeNiveau, @SubdSpecifiqueNiveau, " &
                "@CalMoisDebutAnnneeF, @CalCalculDatPhyASA, @CalCalculDatPysSAI, @CalCalculDatElASA, @CalCalculDatElcSAI, @CalTypeSaisieDateO, " &
                "@CalTypeSaisieDateF, @CalTypeSaisieAnneeF, @DepMasquelocalisation, @DepDelaiEmprunt, @DepGenererNoContenant, @DepValiderLocalisation, " &
                "@DepNbreSegments, @masqueSequence, @DepMasqueNoContenant,@Creele, @CreePar, @Modifiele, @ModifiePar, @GenSecurOnUniteAdm, @GenSecurOnObject, @GenSecurWithConfidentiality, @SequenceSeparator, @Managecontainer, " &
                "@GenSecurOnConvention, @ModelTask, @GenSecurOnState, @AddTaskOnObjet, @AutoLockTask, @ValidMainDocTask, @MusthaveOpenCloseDate, @NoCalendrierConservation, @NoOrganismePublic, @DescOrganismePublic, @MaxObjSuppr, @NbrObjSuppr, @ClasGenererTitrePlanNiv1, @ClasGenererTitrePlanNiv2, @AutoBuildSendEmail, @ActiverNoSeqDossierPhys, @ActiverNoSeqDossierGID, @ActiverNoSeqFichier, @NombreEtiquettesDefaut, @ManualRuleOnObjet, @InformationsParDepot, @Declas_confident_asa, @Declas_confident_aina, @Declas_confident_saina, @Csp_conv, @Csp_inboxid, @Csp_formsid, @secur_permissive, @hidedeniedobjects, @autogenerateresolutionnumber, @resolution_number_static_part, @resolution_number_nb_character, @resolution_number_is_prefix, @resolution_number_next_number, @nextnumpage_minutes, @csp_language_1, @resolutionnumberproposedby, @resolutionwording, @starttimeandduration, @municipalcouncil, @extractcontentform, @listmembersformat, @templateminutesid, @templateresolutionid, @listmembersformatresolution, @resolutionwordingminutes, @templatescheduleid, @stylesectionbold, @stylesectionunderline, @stylesectionitalic, @stylesectionwithformbold, @stylesectionwithformunderline, @stylesectionwithformitalic, @styleotheritembold, @styleotheritemunderline, @styleotheritemitalic, @newlinebeforemastersection, @Declas_confident_asa_elec, @Declas_confident_aina_elec, @Declas_confident_saina_elec, @generatesubsectionbookmark, @hideimdfolderhomepage, @autolockmodifyfile, @template_diaryid, @titlemodelmetacsp, @schedulemetavalue, @diarymetavalue, @resometavalue, @pvmetavalue, @linereturncommentreso, @convidgd, @creditcertif_code, @creditcertif_next_number, @csp_language_2, @tasknumberactivate, @labelforfirstleveltask, @creditcertificate_wording, @createfactsheet, @pdfpreviewfolderbookmark,@securityontaskdates, @addchildtaskafterduedate, @closetaskanytime, @managenumericcopy, @hideimdfoldergm, @showformpreview, @generateprincipalpoints, @reponsecourrielpredefini, @envoiecourrielpredefini, @activatefileviewer, @validateclosingdateopenperiod, @convidcsp, @activatefileviewergc, @activatetaskmodelmetadata, @maxlengthtitledocphysique, " &
                "@regleDelegation1, @regleDelegation2, @regleDelegation3, @disablefileaddontask, @hideimdfoldersygedis , @opnosequenceclassification, @regleDelegation4, @opnosequenceglobal, @cspinboxafternewformsave, @cspforceviewingbeforeapproval, @signatureautomatique, @afficherdate, @affichernomtexte, @affichagesignature1, @affichagesignature2, @closesubtasksoncomplete, @CalCalDatObj365ASA , @CalCalDatObj365SAI, @delegationgrantpermissions, @addattachmentsinmergepreview, @propagatepermissivesecurity , @blockeditforminapproval) SET @Id = SCOPE_IDENTITY()"

                ' Every dotted member inside this block reads or writes the caller's newParametres
                ' object directly. The assignments made inside it, such as the forced convention
                ' security value and the adjusted credit certificate number, therefore change the
                ' caller's object and not a copy.
                With newParametres
                    ' Identifiers and numeric settings are passed as BigInt with the property
                    ' value unchanged. No range or null check is made here, so whatever the object
                    ' holds reaches the database.
                    MssqlCommun.AddParamToCommand(vcmd, "IdConvention", SqlDbType.BigInt, .IdConvention)
                    MssqlCommun.AddParamToCommand(vcmd, "GenDureeConservation", SqlDbType.BigInt, .GenDureeConservation)
                    ' Boolean settings are converted by GetCharFromBoolean and stored as the
                    ' character it returns, typed Char. Code that loads these columns has to map
                    ' that same character back to a boolean.
                    MssqlCommun.AddParamToCommand(vcmd, "GenAffichageDuVolume", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenAffichageDuVolume))
                    MssqlCommun.AddParamToCommand(vcmd, "GenSecurOnUniteAdm", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurOnUniteAdm))
                    MssqlCommun.AddParamToCommand(vcmd, "GenSecurOnObject", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurOnObject))
                    MssqlCommun.AddParamToCommand(vcmd, "GenSecurWithConfidentiality", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurWithConfidentiality))
                    ' The classification code mask is passed as the object holds it, without the
                    ' EncodeHTML step that the subdivision, location and sequence masks below go
                    ' through.
                    MssqlCommun.AddParamToCommand(vcmd, "ClasMasqueCodeC", SqlDbType.VarChar, .ClasMasqueCodeClassification)
                    MssqlCommun.AddParamToCommand(vcmd, "ClasValidCodeAvecPlan", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasValidCodeAvecPlan))
                    MssqlCommun.AddParamToCommand(vcmd, "ClasGenererTitrePlan", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlan))
                    MssqlCommun.AddParamToCommand(vcmd, "ClasModifPeriodesC", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasModifPeriodesConservation))
                    MssqlCommun.AddParamToCommand(vcmd, "ClasValidDureeAvecC", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasValidDureeAvecCalendrier))
                    MssqlCommun.AddParamToCommand(vcmd, "SubdUniforme", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSubdUniforme))
                    MssqlCommun.AddParamToCommand(vcmd, "SubdNominative", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSubdNominative))
                    ' Each subdivision type (uniform, nominative, specific) has its own flag
                    ' column and is stored independently of the other two.
                    MssqlCommun.AddParamToCommand(vcmd, "SubdSpecifique", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSubdSpecifique))
                    ' Text settings are stored in the form EncodeHTML returns, not as typed. Code
                    ' that reads them back gets that encoded form.
                    MssqlCommun.AddParamToCommand(vcmd, "SubUniformeMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubUniformeMasque))
                    ' The nominative and specific masks are handled like the uniform mask. They
                    ' always go through EncodeHTML and are never replaced by NULL, unlike the
                    ' sequence separator further down.
                    MssqlCommun.AddParamToCommand(vcmd, "SubdNominativeMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubdNominativeMasque))
                    MssqlCommun.AddParamToCommand(vcmd, "SubdSpecifiqueMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubdSpecifiqueMasque))
                    ' The three subdivision levels are numbers stored unchanged, one column each.
                    MssqlCommun.AddParamToCommand(vcmd, "SubdUniformeNiveau", SqlDbType.BigInt, .SubdUniformeNiveau)
                    MssqlCommun.AddParamToCommand(vcmd, "SubdNominativeNiveau", SqlDbType.BigInt, .SubdNominativeNiveau)
                    MssqlCommun.AddParamToCommand(vcmd, "SubdSpecifiqueNiveau", SqlDbType.BigInt, .SubdSpecifiqueNiveau)
                    ' The month that begins the financial year is stored as a BigInt exactly as
                    ' given. This method applies no range check to it.
                    MssqlCommun.AddParamToCommand(vcmd, "CalMoisDebutAnnneeF", SqlDbType.BigInt, .CalMoisDebutAnnneeFinanciere)
                    ' Convert.ToInt16 throws OverflowException for a value outside -32768 to
                    ' 32767. That exception reaches the catch, which rolls back and wraps it.
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalculDatPhyASA", SqlDbType.Char, Convert.ToInt16(.CalCalDatPhyASA))
                    ' The physical SAI value goes through the same Int16 conversion as the
                    ' physical ASA value above, so its overflow behaviour is the same.
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalculDatPysSAI", SqlDbType.Char, Convert.ToInt16(.CalCalDatPhySAI))
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalculDatElASA", SqlDbType.Char, Convert.ToInt16(.CalCalDatElectASA))
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalculDatElcSAI", SqlDbType.Char, Convert.ToInt16(.CalCalDatElectSAI))
                    ' These three entry types are passed as is, with no encoding and no boolean
                    ' conversion.
                    MssqlCommun.AddParamToCommand(vcmd, "CalTypeSaisieDateO", SqlDbType.Char, .CalTypeSaisieDateOuverture)
                    MssqlCommun.AddParamToCommand(vcmd, "CalTypeSaisieDateF", SqlDbType.Char, .CalTypeSaisieDateFermeture)
                    ' The financial year entry type is handled like the opening and closing date
                    ' entry types. It is passed as the property value, typed Char.
                    MssqlCommun.AddParamToCommand(vcmd, "CalTypeSaisieAnneeF", SqlDbType.Char, .CalTypeSaisieAnneeFinanciere)
                    ' The location mask is HTML-encoded. Any change to how masks are shown or
                    ' compared must account for this encoding when the value is read back.
                    MssqlCommun.AddParamToCommand(vcmd, "DepMasquelocalisation", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DepMasquelocalisation))
                    MssqlCommun.AddParamToCommand(vcmd, "DepDelaiEmprunt", SqlDbType.BigInt, .DepDelaiEmprunt)
                    MssqlCommun.AddParamToCommand(vcmd, "DepGenererNoContenant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsDepGenererNoContenant))
                    ' Container number generation and location validation are separate boolean
                    ' flags, each converted by GetCharFromBoolean.
                    MssqlCommun.AddParamToCommand(vcmd, "DepValiderLocalisation", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsDepValiderLocalisation))
                    MssqlCommun.AddParamToCommand(vcmd, "DepNbreSegments", SqlDbType.BigInt, .DepNbreSegments)
                    MssqlCommun.AddParamToCommand(vcmd, "masqueSequence", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.MasqueSequence))
                    ' The container number mask is HTML-encoded like the location and sequence
                    ' masks.
                    MssqlCommun.AddParamToCommand(vcmd, "DepMasqueNoContenant", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DepMasqueNoContenant))
                    ' A null or empty separator is stored as NULL, not as an encoded empty string.
                    If String.IsNullOrEmpty(.SequenceSeparator) Then
                        ' SqlClient sends DBNull.Value as SQL NULL. A parameter whose value is
                        ' Nothing is not sent at all, and SQL Server then reports that a parameter
                        ' was not supplied. For that reason every NULL branch in this method uses
                        ' DBNull.Value.
                        MssqlCommun.AddParamToCommand(vcmd, "SequenceSeparator", SqlDbType.VarChar, DBNull.Value)
                    Else
                        ' A non-empty separator is encoded. A separator such as & is therefore
                        ' stored in its encoded entity form rather than as the single character.
                        MssqlCommun.AddParamToCommand(vcmd, "SequenceSeparator", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SequenceSeparator))
                    End If

                    ' Called before the creation and modification parameters below read CreerLe,
                    ' CreerPar, ModifieLe and ModifiePar, so they take whatever this call sets.
                    ' Moving the call below those lines changes what is stored.
                    .ModifyDateCreeUserProperties()

                    ' Both timestamps are sent as SqlDbType.DateTime, which only accepts dates
                    ' from 1753 onward. A value before that, such as an unset DateTime, makes
                    ' execution fail, and the catch then wraps the failure.
                    MssqlCommun.AddParamToCommand(vcmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    ' The creating and modifying user names are encoded. A name containing
                    ' characters such as & or < is stored in its encoded form.
                    MssqlCommun.AddParamToCommand(vcmd, "CreePar", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CreerPar))
                    MssqlCommun.AddParamToCommand(vcmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(vcmd, "ModifiePar", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ModifiePar))
                    ' This parameter is added here although its column appears earlier in the
                    ' column list. The order of the AddParamToCommand calls does not have to
                    ' follow the SQL text, because SqlClient binds parameters by name.
                    MssqlCommun.AddParamToCommand(vcmd, "Managecontainer", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsManageContainer))

                    ' When CountIsSecurityOnConvention reports at least one row, "O" replaces the
                    ' caller's GenSecurOnConvention. The change is made on the passed object, so
                    ' the caller sees the forced value after the call.
                    If CountIsSecurityOnConvention() > 0 Then
                        ' Only the value "O" is ever forced. When the count is zero or less, the
                        ' value the caller set is kept, whatever it is.
                        .GenSecurOnConvention = "O"
                    End If
                    ' This security setting is handled as text rather than through
                    ' GetCharFromBoolean, so it is HTML-encoded before storage. That includes the
                    ' forced "O".
                    MssqlCommun.AddParamToCommand(vcmd, "GenSecurOnConvention", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.GenSecurOnConvention))
                    ' This boolean is converted to a character but declared VarChar rather than
                    ' Char. Several task flags below use VarChar in the same way.
                    MssqlCommun.AddParamToCommand(vcmd, "ModelTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsModelTask))
                    ' State security is text and goes through EncodeHTML, like the convention
                    ' security setting above.
                    MssqlCommun.AddParamToCommand(vcmd, "GenSecurOnState", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.GenSecurOnState))
                    ' The ADDTASKONOBJET column is filled from CantAddTaskOnObjet, converted by
                    ' GetCharFromBoolean. Code that loads the column has to give it the same
                    ' meaning as that property.
                    MssqlCommun.AddParamToCommand(vcmd, "AddTaskOnObjet", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.CantAddTaskOnObjet))
                    MssqlCommun.AddParamToCommand(vcmd, "AutoLockTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsAutoLockTask))
                    MssqlCommun.AddParamToCommand(vcmd, "ValidMainDocTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsValidMainDocTask))
                    ' The main document validation flag and the open/close date requirement flag
                    ' are booleans sent as VarChar.
                    MssqlCommun.AddParamToCommand(vcmd, "MusthaveOpenCloseDate", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsMustHaveOpenCloseDate))
                    ' The retention calendar number, the public body number and the public body
                    ' description are text values. Each is HTML-encoded before storage and never
                    ' replaced by NULL.
                    MssqlCommun.AddParamToCommand(vcmd, "NoCalendrierConservation", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.NumeroCalendrier))
                    MssqlCommun.AddParamToCommand(vcmd, "NoOrganismePublic", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.NumeroOrganismePublic))
                    MssqlCommun.AddParamToCommand(vcmd, "DescOrganismePublic", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DescriptionOrganismePublic))
                    ' The maximum and current counts of deleted objects are stored as given.
                    ' Nothing in this method compares the two.
                    MssqlCommun.AddParamToCommand(vcmd, "MaxObjSuppr", SqlDbType.BigInt, .MaxObjSuppr)
                    MssqlCommun.AddParamToCommand(vcmd, "NbrObjSuppr", SqlDbType.BigInt, .NbrObjSuppr)
                    ' Title generation for plan levels 1 and 2 has its own flags, separate from
                    ' the general title generation flag sent earlier.
                    MssqlCommun.AddParamToCommand(vcmd, "ClasGenererTitrePlanNiv1", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlanNiv1))
                    MssqlCommun.AddParamToCommand(vcmd, "ClasGenererTitrePlanNiv2", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlanNiv2))
                    MssqlCommun.AddParamToCommand(vcmd, "AutoBuildSendEmail", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsAutoBuildSendEmail))
                    ' Sequence number activation has one flag each for physical folders, GID
                    ' folders and files. The three are stored independently.
                    MssqlCommun.AddParamToCommand(vcmd, "ActiverNoSeqDossierPhys", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqDossierPhysique))
                    MssqlCommun.AddParamToCommand(vcmd, "ActiverNoSeqDossierGID", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqDossierGID))
                    MssqlCommun.AddParamToCommand(vcmd, "ActiverNoSeqFichier", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqFichier))
                    ' The default label count is stored unchanged.
                    MssqlCommun.AddParamToCommand(vcmd, "NombreEtiquettesDefaut", SqlDbType.BigInt, .NombreEtiquettesDefaut)
                    ' The parameter name ends in Objet while its column is MANUALRULEONOBJECT.
                    ' Search by the parameter name when tracing this value through the SQL text.
                    MssqlCommun.AddParamToCommand(vcmd, "ManualRuleOnObjet", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ManualRuleOnObject))
                    ' This boolean character is declared VarChar, like the task flags above.
                    MssqlCommun.AddParamToCommand(vcmd, "InformationsParDepot", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsInformationsParDepot))
                    ' -1 means "not set" and is stored as NULL. Any other value, including 0, is
                    ' stored as is. For example, -1 gives NULL and 0 gives 0.
                    If .DeclasConfidentASA = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_asa", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_asa", SqlDbType.BigInt, .DeclasConfidentASA)
                    End If
                    If .DeclasConfidentAINA = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_aina", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_aina", SqlDbType.BigInt, .DeclasConfidentAINA)
                    End If
                    If .DeclasConfidentSAINA = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_saina", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_saina", SqlDbType.BigInt, .DeclasConfidentSAINA)
                    End If
                    ' Only the flag matters here. True stores the TripleDES-encrypted form of "1",
                    ' and False stores NULL, never an encrypted "0".
                    If .IsCspConv = True Then
                        ' EncryptTripleDES runs on every insert that has this flag set. The stored
                        ' text is whatever that helper returns for "1", so code reading the column
                        ' must decrypt it rather than compare it directly with "1".
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_conv", SqlDbType.VarChar, CryptoUtils.EncryptTripleDES("1"))
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_conv", SqlDbType.VarChar, DBNull.Value)
                    End If
                    ' An id of 0 means no inbox and is stored as NULL instead of 0.
                    If .CspInboxID = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_inboxid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_inboxid", SqlDbType.BigInt, .CspInboxID)
                    End If
                    ' An id of 0 means no form and is stored as NULL.
                    If .CspFormsID = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_formsid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Csp_formsid", SqlDbType.BigInt, .CspFormsID)
                    End If
                    ' Permissive security, hidden denied objects and automatic resolution
                    ' numbering are boolean settings, each stored through GetCharFromBoolean.
                    MssqlCommun.AddParamToCommand(vcmd, "secur_permissive", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsManagePermissiveSecurity))
                    MssqlCommun.AddParamToCommand(vcmd, "hidedeniedobjects", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideDeniedObjects))
                    MssqlCommun.AddParamToCommand(vcmd, "autogenerateresolutionnumber", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AutoGenerateResolutionNumber))
                    ' A null or empty static part is stored as NULL. Otherwise the encoded text is
                    ' stored.
                    If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                        MssqlCommun.AddParamToCommand(vcmd, "resolution_number_static_part", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "resolution_number_static_part", SqlDbType.Char, AntiXSSProtectionService.EncodeHTML(.ResolutionNumberStaticPart))
                    End If
                    ' A length of 0 is stored as NULL, and any other count as given.
                    If .ResolutionNumberNbrCharacter = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "resolution_number_nb_character", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "resolution_number_nb_character", SqlDbType.BigInt, .ResolutionNumberNbrCharacter)
                    End If
                    ' Whether the static part goes before the number is stored independently. It
                    ' is written even when the static part itself was stored as NULL.
                    MssqlCommun.AddParamToCommand(vcmd, "resolution_number_is_prefix", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ResolutionNumberStaticPartIsPrefix))
                    ' Stored exactly as given, with no 0-to-1 adjustment like the credit
                    ' certificate counter below.
                    MssqlCommun.AddParamToCommand(vcmd, "resolution_number_next_number", SqlDbType.BigInt, .ResolutionNumberNextNumber)
                    ' The next page number for minutes is stored unchanged. It gets no NULL
                    ' substitution and no 0 adjustment.
                    MssqlCommun.AddParamToCommand(vcmd, "nextnumpage_minutes", SqlDbType.BigInt, .NextNumPageMinutes)
                    MssqlCommun.AddParamToCommand(vcmd, "csp_language_1", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CSP_Language_1))
                    ' The proposed-by, start time and duration, municipal council and form content
                    ' extraction settings are booleans converted to characters.
                    MssqlCommun.AddParamToCommand(vcmd, "resolutionnumberproposedby", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ResolutionNumberProposedBy))
                    ' The resolution wording and the members list format are free text. Both are
                    ' HTML-encoded, with no empty check.
                    MssqlCommun.AddParamToCommand(vcmd, "resolutionwording", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResolutionWording))
                    MssqlCommun.AddParamToCommand(vcmd, "starttimeandduration", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StartTimeAndDuration))
                    MssqlCommun.AddParamToCommand(vcmd, "municipalcouncil", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.MunicipalCouncil))
                    MssqlCommun.AddParamToCommand(vcmd, "extractcontentform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ExtractContentForm))
                    MssqlCommun.AddParamToCommand(vcmd, "listmembersformat", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ListMembersFormat))
                    ' A template id of 0 means no template and is stored as NULL. The resolution,
                    ' schedule and diary templates below follow the same rule.
                    If .TemplateMinutesID = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "templateminutesid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "templateminutesid", SqlDbType.BigInt, .TemplateMinutesID)
                    End If
                    If .TemplateResolutionID = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "templateresolutionid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "templateresolutionid", SqlDbType.BigInt, .TemplateResolutionID)
                    End If
                    ' The members list format for resolutions and the wording for minutes are
                    ' encoded text with no NULL substitution.
                    MssqlCommun.AddParamToCommand(vcmd, "listmembersformatresolution", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ListMembersFormatResolution))
                    MssqlCommun.AddParamToCommand(vcmd, "resolutionwordingminutes", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResolutionWordingMinutes))
                    If .TemplateScheduleId = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "templatescheduleid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "templatescheduleid", SqlDbType.BigInt, .TemplateScheduleId)
                    End If
                    ' These nine style flags cover bold, underline and italic for three kinds of
                    ' items (sections, sections with a form, and other items). Each flag is stored
                    ' in its own boolean character column.
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionbold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionBold))
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionUnderline))
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionItalic))
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionwithformbold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormBold))
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionwithformunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormUnderline))
                    MssqlCommun.AddParamToCommand(vcmd, "stylesectionwithformitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormItalic))
                    MssqlCommun.AddParamToCommand(vcmd, "styleotheritembold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemBold))
                    MssqlCommun.AddParamToCommand(vcmd, "styleotheritemunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemUnderline))
                    MssqlCommun.AddParamToCommand(vcmd, "styleotheritemitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemItalic))
                    ' The flag for a new line before a master section is converted by
                    ' GetCharFromBoolean.
                    MssqlCommun.AddParamToCommand(vcmd, "newlinebeforemastersection", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.NewLineBeforeMasterSection))
                    ' Same rule for the electronic variant: -1 gives NULL, and every other value
                    ' is stored unchanged.
                    If .DeclasConfidentASA_ELEC = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_asa_elec", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_asa_elec", SqlDbType.BigInt, .DeclasConfidentASA_ELEC)
                    End If
                    If .DeclasConfidentAINA_ELEC = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_aina_elec", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_aina_elec", SqlDbType.BigInt, .DeclasConfidentAINA_ELEC)
                    End If
                    If .DeclasConfidentSAINA_ELEC = -1 Then
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_saina_elec", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "Declas_confident_saina_elec", SqlDbType.BigInt, .DeclasConfidentSAINA_ELEC)
                    End If
                    ' Bookmark generation for subsections, hiding the folder on the home page and
                    ' auto-locking on file modification are booleans converted to characters.
                    MssqlCommun.AddParamToCommand(vcmd, "generatesubsectionbookmark", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GenerateSubSectionBookmark))
                    MssqlCommun.AddParamToCommand(vcmd, "hideimdfolderhomepage", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideIMDFolderHomePage))
                    MssqlCommun.AddParamToCommand(vcmd, "autolockmodifyfile", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AutoLockModifyFile))
                    If .TemplateDiaryID = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "template_diaryid", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "template_diaryid", SqlDbType.BigInt, .TemplateDiaryID)
                    End If
                    ' The title model and the four meta values below are stored as NULL when null
                    ' or empty. Otherwise the encoded text is stored.
                    If String.IsNullOrEmpty(.TitleModelMetaCSP) Then
                        MssqlCommun.AddParamToCommand(vcmd, "titlemodelmetacsp", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "titlemodelmetacsp", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.TitleModelMetaCSP))
                    End If
                    If String.IsNullOrEmpty(.ScheduleMetaValue) Then
                        MssqlCommun.AddParamToCommand(vcmd, "schedulemetavalue", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "schedulemetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ScheduleMetaValue))
                    End If
                    If String.IsNullOrEmpty(.DiaryMetaValue) Then
                        MssqlCommun.AddParamToCommand(vcmd, "diarymetavalue", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "diarymetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DiaryMetaValue))
                    End If
                    If String.IsNullOrEmpty(.ResoMetaValue) Then
                        MssqlCommun.AddParamToCommand(vcmd, "resometavalue", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "resometavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResoMetaValue))
                    End If
                    If String.IsNullOrEmpty(.PVMetaValue) Then
                        MssqlCommun.AddParamToCommand(vcmd, "pvmetavalue", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "pvmetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.PVMetaValue))
                    End If
                    ' The line return flag for resolution comments is stored as a boolean
                    ' character.
                    MssqlCommun.AddParamToCommand(vcmd, "linereturncommentreso", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.LineReturnCommentReso))
                    ' 0 is stored as NULL, and any other value as given.
                    If .ConvIdGD = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "convidgd", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "convidgd", SqlDbType.BigInt, .ConvIdGD)
                    End If
                    ' A null or empty code is stored as NULL.
                    If String.IsNullOrEmpty(.CreditCertifCode) Then
                        MssqlCommun.AddParamToCommand(vcmd, "creditcertif_code", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "creditcertif_code", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CreditCertifCode))
                    End If
                    ' A next number of 0 is stored as 1, so numbering starts at 1. For example, 0
                    ' in gives 1 in the column. The change is also written back into the caller's
                    ' object.
                    If .CreditCertifNextNumber = 0 Then
                        .CreditCertifNextNumber = 1
                    End If
                    ' The 0 check must stay above this line. If it were moved below, the parameter
                    ' would be built from the unadjusted value, and 0 would be stored instead of
                    ' 1.
                    MssqlCommun.AddParamToCommand(vcmd, "creditcertif_next_number", SqlDbType.BigInt, .CreditCertifNextNumber)
                    ' A null or empty second language is stored as NULL. The first language above
                    ' is always encoded and sent.
                    If String.IsNullOrEmpty(.CSP_Language_2) Then
                        MssqlCommun.AddParamToCommand(vcmd, "csp_language_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "csp_language_2", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CSP_Language_2))
                    End If
                    ' Sent as Bit from the property directly. It does not go through
                    ' GetCharFromBoolean like the other flags.
                    MssqlCommun.AddParamToCommand(vcmd, "tasknumberactivate", SqlDbType.Bit, .TaskNumberActivate)
                    ' The first-level task label is encoded text with no NULL substitution.
                    MssqlCommun.AddParamToCommand(vcmd, "labelforfirstleveltask", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.LabelForFirstLevelTask))
                    ' A null or empty wording is stored as NULL.
                    If String.IsNullOrEmpty(.CreditCertificateWording) Then
                        MssqlCommun.AddParamToCommand(vcmd, "creditcertificate_wording", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "creditcertificate_wording", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CreditCertificateWording))
                    End If
                    ' Fact sheet creation, PDF preview bookmarks, task date security, adding child
                    ' tasks after the due date, closing tasks at any time and numeric copy
                    ' management are all booleans converted by GetCharFromBoolean.
                    MssqlCommun.AddParamToCommand(vcmd, "createfactsheet", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CreateFactSheet))
                    MssqlCommun.AddParamToCommand(vcmd, "pdfpreviewfolderbookmark", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PdfPreviewFolderBookmark))
                    MssqlCommun.AddParamToCommand(vcmd, "securityontaskdates", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.SecurityOnTaskDates))
                    MssqlCommun.AddParamToCommand(vcmd, "addchildtaskafterduedate", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AddChildTaskAfterDueDate))
                    MssqlCommun.AddParamToCommand(vcmd, "closetaskanytime", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CloseTaskAnytime))
                    MssqlCommun.AddParamToCommand(vcmd, "managenumericcopy", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ManageNumericCopy))
                    ' A null or empty value is stored as NULL. Otherwise the string is passed
                    ' through as is, without EncodeHTML.
                    If String.IsNullOrEmpty(.HideIMDFolderGM) Then
                        MssqlCommun.AddParamToCommand(vcmd, "hideimdfoldergm", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "hideimdfoldergm", SqlDbType.VarChar, .HideIMDFolderGM)
                    End If
                    ' Form preview and principal points generation are boolean flags.
                    MssqlCommun.AddParamToCommand(vcmd, "showformpreview", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ShowFormPreview))
                    MssqlCommun.AddParamToCommand(vcmd, "generateprincipalpoints", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GeneratePrincipalPoints))
                    ' The predefined reply and send email texts always go through EncodeHTML, with
                    ' no empty check and no NULL substitution.
                    MssqlCommun.AddParamToCommand(vcmd, "reponsecourrielpredefini", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ReponseCourrielPredefini))
                    MssqlCommun.AddParamToCommand(vcmd, "envoiecourrielpredefini", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.EnvoieCourrielPredefini))
                    ' File viewer activation and closing date validation against the open period
                    ' are boolean flags.
                    MssqlCommun.AddParamToCommand(vcmd, "activatefileviewer", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateFileViewer))
                    MssqlCommun.AddParamToCommand(vcmd, "validateclosingdateopenperiod", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ValidateClosingDateOpenPeriod))
                    ' 0 is stored as NULL, and any other value as given.
                    If .ConvIdCSP = 0 Then
                        MssqlCommun.AddParamToCommand(vcmd, "convidcsp", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(vcmd, "convidcsp", SqlDbType.BigInt, .ConvIdCSP)
                    End If
                    ' The GC file viewer and task model metadata flags are booleans. The maximum
                    ' physical document title length that follows is a plain number.
                    MssqlCommun.AddParamToCommand(vcmd, "activatefileviewergc", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateFileViewerGC))
                    MssqlCommun.AddParamToCommand(vcmd, "activatetaskmodelmetadata", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateTaskModelMetadata))
                    ' The maximum title length is stored unchanged. This method does not apply it
                    ' to any title.
                    MssqlCommun.AddParamToCommand(vcmd, "maxlengthtitledocphysique", SqlDbType.BigInt, .MaxLengthTitleDocPhysique)
                    ' The four delegation rules are independent boolean columns. The fourth is
                    ' added here with the others, although its column comes after
                    ' OPNOSEQUENCECLASSIFICATION in the SQL. This works because binding is by
                    ' name.
                    MssqlCommun.AddParamToCommand(vcmd, "regleDelegation1", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation1))
                    MssqlCommun.AddParamToCommand(vcmd, "regleDelegation2", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation2))
                    MssqlCommun.AddParamToCommand(vcmd, "regleDelegation3", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation3))
                    MssqlCommun.AddParamToCommand(vcmd, "regleDelegation4", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation4))
                    MssqlCommun.AddParamToCommand(vcmd, "disablefileaddontask", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.DisableFileAddOnTask))
                    ' The HIDE_IMDFOLDER_SYGEDIS column is filled from HideIMDFolderAlrotoIS. The
                    ' names differ, so use the parameter name when tracing this value.
                    MssqlCommun.AddParamToCommand(vcmd, "hideimdfoldersygedis", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideIMDFolderAlrotoIS))
                    MssqlCommun.AddParamToCommand(vcmd, "opnosequenceclassification ", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.OpNoSequenceClassification))
                    ' The global sequence numbering flag is stored independently of the
                    ' classification sequence flag on the line above.
                    MssqlCommun.AddParamToCommand(vcmd, "opnosequenceglobal", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.OpNoSequenceGlobal))
                    ' The CSP inbox after saving a new form and forced viewing before approval are
                    ' boolean flags.
                    MssqlCommun.AddParamToCommand(vcmd, "cspinboxafternewformsave", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CspInboxAfterNewFomSave))
                    MssqlCommun.AddParamToCommand(vcmd, "cspforceviewingbeforeapproval", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CspForceViewingBeforeApproval))
                    ' Automatic signature and the display of date, name text and the two signature
                    ' slots are each stored as a boolean character.
                    MssqlCommun.AddParamToCommand(vcmd, "signatureautomatique", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.SignatureAutomatique))
                    MssqlCommun.AddParamToCommand(vcmd, "afficherdate", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AfficherDate))
                    MssqlCommun.AddParamToCommand(vcmd, "affichernomtexte", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AfficherNomTexte))
                    MssqlCommun.AddParamToCommand(vcmd, "affichagesignature1", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AffichageSignature1))
                    MssqlCommun.AddParamToCommand(vcmd, "affichagesignature2", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AffichageSignature2))
                    MssqlCommun.AddParamToCommand(vcmd, "closesubtasksoncomplete", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CloseSubTasksOnComplete))
                    ' The two 365-day object date values go through the same Int16 conversion as
                    ' the earlier date calculation values, but here they are declared VarChar.
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalDatObj365ASA", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatObj365ASA))
                    MssqlCommun.AddParamToCommand(vcmd, "CalCalDatObj365SAI", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatObj365SAI))
                    ' These last four boolean settings fill the last four columns of the column
                    ' list, matching the last four names in the values list.
                    MssqlCommun.AddParamToCommand(vcmd, "delegationgrantpermissions", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.DelegationGrantPermissions))
                    MssqlCommun.AddParamToCommand(vcmd, "addattachmentsinmergepreview", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AddAttachmentsInMergePreview))
                    MssqlCommun.AddParamToCommand(vcmd, "propagatepermissivesecurity", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PropagatePermissiveSecurity))
                    ' This is the last input parameter. Execution follows as soon as @Id is added,
                    ' so every name used in the values list must already have its parameter by
                    ' this point.
                    MssqlCommun.AddParamToCommand(vcmd, "blockeditforminapproval", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.BlockEditFormInApproval))


                    ' Added after all input parameters. Its value is read only after
                    ' ExecuteNonQuery, because output values are filled in once the command has
                    ' run.
                    Dim oparam As New SqlParameter("@Id", SqlDbType.BigInt)
                    oparam.Direction = ParameterDirection.Output

                    ' Named "@Id" to match the SET @Id statement at the end of the batch.
                    vcmd.Parameters.Add(oparam)
                    ' Runs the INSERT and the SET together in one round trip. A constraint
                    ' violation, a missing parameter or a type conversion error raises an
                    ' exception here, which the catch wraps.
                    vcmd.ExecuteNonQuery()

                    ' The new identity is written back into the object passed in, so the caller
                    ' gets the key of the inserted row.
                    newParametres.IdParametres = oparam.Value
                    ' These keys are written after the settings row and use the same Session, so
                    ' they share its transaction. If any update throws, the catch rolls back the
                    ' inserted row as well, but only when this method started the transaction.
                    Config.MettreAJourGroupeCle("Active Directory", "Synchro", MssqlCommun.GetCharFromBoolean(.IsSynchroWithAD), Session)
                    ' Each call passes a group name, a key name, the value as a string and the
                    ' shared Session. Boolean values use the same GetCharFromBoolean form as the
                    ' table columns.
                    Config.MettreAJourGroupeCle("Dossier GID", "Validate unit adm", MssqlCommun.GetCharFromBoolean(.IsValidateGIDUnitAdm), Session)
                    ' These configuration settings have no column in the INSERT above. They are
                    ' kept only through these key updates.
                    Config.MettreAJourGroupeCle("Verrou", "Edition", MssqlCommun.GetCharFromBoolean(.IsVerrouEdition), Session)
                    Config.MettreAJourGroupeCle("Workflow", "Security", MssqlCommun.GetCharFromBoolean(.IsGenSecurOnWorkflow), Session)
                    Config.MettreAJourGroupeCle("Gestion", "Miniatures photos", MssqlCommun.GetCharFromBoolean(.AffichageMiniatures), Session)
                    Config.MettreAJourGroupeCle("Document", "DateReelle", MssqlCommun.GetCharFromBoolean(.IsUpdateDateDocument), Session)
                    ' The three MFA keys share the "MFA" group. Activate and Remember are boolean
                    ' characters.
                    Config.MettreAJourGroupeCle("MFA", "Activate", MssqlCommun.GetCharFromBoolean(.ActivateMFA), Session)
                    Config.MettreAJourGroupeCle("MFA", "Remember", MssqlCommun.GetCharFromBoolean(.RememberMFA), Session)
                    ' The expiration is stored as text through CStr, not as a boolean character
                    ' like the other MFA keys.
                    Config.MettreAJourGroupeCle("MFA", "Expiration", CStr(.ExpirationMFA), Session)
                    ' This is the last key. If it returns without an exception, control leaves the
                    ' With block and reaches the commit when this method owns the transaction.
                    Config.MettreAJourGroupeCle("AZUREAD", "Activate loging with AlroTo account", MssqlCommun.GetCharFromBoolean(.AzureADAlrotoAccountLogin), Session)

                End With

                'Validation de la transaction
                If bIsTransaction Then Session.CommitTransaction()

            Catch ex As Exception

                ' rollback de la transaction
                If bIsTransaction Then Session.RollbackTransaction()
                ' Logged before the rethrow, so the original exception is recorded even if the
                ' caller swallows the DALException.
                m_logger.Error("Erreur à l'exécution de la fonction 'InsererUnParametres'", ex)
                ' The original exception is kept as InnerException, and its message is appended to
                ' the formatted text.
                Throw New DALException(String.Format(ERRORMESSAGE, "InsererUnParametres") & ex.Message, ex)
            Finally
                ' Runs on both success and failure, so the command is released even after a
                ' rollback.
                If Not vcmd Is Nothing Then vcmd.Dispose()
            End Try

        End Sub

#End Region ' Méthodes de manipulation des tables pour la persistance

#Region "Méthodes de recherche sur une table "


#End Region 'Méthodes de recherche sur une table


#End Region ' Implémentation de l'interface IParametresDAL

#End Region ' Implémentations des propriétés issues des interfaces implémentées

    End Class

End Namespace
