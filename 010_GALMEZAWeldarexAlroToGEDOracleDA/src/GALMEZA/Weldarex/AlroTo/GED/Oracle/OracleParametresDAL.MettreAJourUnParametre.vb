Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports Oracle.DataAccess.Types
Imports Oracle.DataAccess.Client

Imports GALMEZA.Weldarex.AlroTo.Commun.GED.Modele
Imports GALMEZA.Weldarex.AlroTo.Commun.Modele
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data
Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle
    Partial Public Class OracleParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

#Region "Méthodes publiques"

        ''' <summary>
        ''' Writes every general setting from newParametres into the PGDOC_PARAMETRES row identified
        ''' by IdParametres. It then updates the related key/value settings, all within one
        ''' transaction. Text values are HTML-encoded, flags are stored as characters, and empty or
        ''' sentinel values become nulls. The method also changes newParametres itself: it refreshes
        ''' the audit stamps and may reset CreditCertifNextNumber to 1.
        ''' </summary>
        Private Sub IParametresDAL_MettreAJourUnParametre(ByVal newParametres As Parametres) Implements IParametresDAL.MettreAJourUnParametre

            ' Declared outside the Try and set to Nothing so that the Finally block can still see
            ' it, even when the Try fails before the command is assigned.
            Dim daoCommand As OracleCommand = Nothing
            ' A Boolean local starts as False in Visual Basic. Unless the branch below sets it,
            ' both the commit and the rollback further down are skipped, and the fate of the
            ' transaction stays with the caller.
            Dim isNewTransaction As Boolean

            ' Only open a transaction when the caller has none. If the caller already has one,
            ' this update joins it, and the caller alone decides on commit or rollback.
            ' isNewTransaction records which case applies so the later commit and rollback only
            ' run when this method opened the transaction.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' This is the only place the flag is set. Once it is True, this same call must end
                ' the transaction, on the success path and on the failure path.
                isNewTransaction = True
                ' BeginTransaction sits outside the Try. If it throws, the exception reaches the
                ' caller as it is, and the Catch block's rollback, logging and DALException
                ' wrapping never run.
                Session.BeginTransaction()
            End If

            ' Everything from building the command to the last key/value write runs inside this
            ' Try. A failure at any step, whether adding a parameter, a CInt conversion or the
            ' database call, reaches the same rollback and wrapping logic.
            Try
                ' A new command is built on each call and disposed in Finally. No parameter list
                ' carries over between updates, so every parameter below is added afresh.
                daoCommand = New OracleCommand

                ' Text mode makes Oracle run CommandText as a plain SQL statement. The
                ' colon-prefixed names in it act as bind placeholders, not as arguments to a
                ' stored procedure.
                daoCommand.CommandType = CommandType.Text
                ' The command runs on the connection exposed as ConnexionOracle. It only carries
                ' the Session's transaction after the enlisting call that follows.
                daoCommand.Connection = ConnexionOracle
                ' Enlist the command in the session transaction. The UPDATE and the key/value
                ' writes below, which get the same Session, then commit or roll back as a single
                ' unit.
                Session.BindToTransaction(daoCommand)

                ' A single UPDATE covers every general setting. Each placeholder here must have
                ' exactly one matching parameter added below, in the same order.
                daoCommand.CommandText = "UPDATE PGDOC_PARAMETRES SET " & _
                                            "IDCONVENTION = :IdConvention, DUREECONSERVATION = :GenDureeConservation, " & _
                                            "AFFICHAGEDUVOLUME = :GenAffichageDuVolume, MASQUECODECLASSIFICATION = :ClasMasqueCodeC, " & _
                                            "VALIDCODEAVECPLAN = :ClasValidCodeAvecPlan, GENERERTITREPLAN = :ClasGenererTitrePlan, " & _
                                            "MODIFPERIODESCONSERVATION = :ClasModifPeriodesConservation, " & _
                                            "VALIDDUREEAVECCALENDRIER = :ClasValidDureeAvecCalendrier, " & _
                                            "SUBDUNIFORME = :SubdUniforme, SUBDNOMINATIVE = :SubdNominative, " & _
                                            "SUBDSPECIFIQUE = :SubdSpecifique, SUBUNIFORMEMASQUE = :SubUniformeMasque, " & _
                                            "SUBDNOMINATIVEMASQUE = :SubdNominativeMasque, " & _
                                            "SUBDSPECIFIQUEMASQUE = :SubdSpecifiqueMasque, " & _
                                            "SUBDUNIFORMENIVEAU = :SubdUniformeNiveau, SUBDNOMINATIVENIVEAU = :SubdNominativeNiveau, " & _
                                            "SUBDSPECIFIQUENIVEAU = :SubdSpecifiqueNiveau, " & _
                                            "MOISDEBUTANNEEFINANCIERE = :CalMoisDebutAnnneeF, CALCDATPHYSASA = :CalCalculDatPhyASA, " & _
                                            "CALCDATPHYSSAI = :CalCalculDatPhySAI, CALCDATELECTASA = :CalCalculDatElcASA, " & _
                                            "CALCDATELECTSAI = :CalCalculDatElcSAI, TYPESAISIEDATEOUVERTURE = :CalTypeSaisieDateO, " & _
                                            "TYPESAISIEDATEFERMETURE = :CalTypeSaisieDateF, TYPESAISIEANNEEFINANCIERE = :CalTypeSaisieAnneeF, " & _
                                            "MASQUELOCALISATION = :DepMasquelocalisation, DELAIEMPRUNT = :DepDelaiEmprunt, " & _
                                            "GENERERNOCONTENANT = :DepGenererNoContenant, VALIDERLOCALISATION = :DepValiderLocalisation, " & _
                                            "NBRESEGMENTS = :DepNbreSegments, MASQUESEQUENCE = :masqueSequence, MASQUENOCONTENANT = :DepMasqueNoContenant, " & _
                                            "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, " & _
                                            "SECUR_ONUNITEADM=:GenSecurOnUniteAdm, " & _
                                            "SECUR_ONOBJECT=:GenSecurOnObject, " & _
                                            "SECUR_WITHCONFIDENTIALITY=:GenSecurWithConfidentiality, SEQUENCE_SEPARATOR=:SequenceSeparator, " & _
                                            "MANAGECONTAINER=:ManageContainer, SECUR_ONCONVENTION=:GenSecurOnConvention, MODELTASK=:ModelTask, " & _
                                            "SECUR_ONSTATE=:GenSecurOnState, ADDTASKONOBJET=:AddTaskOnObjet, AUTOLOCKTASK=:AutoLockTask, " & _
                                            "VALIDMAINDOCTASK=:ValidMainDocTask, MUSTHAVEOPENCLOSEDATE=:MusthaveOpenCloseDate, " & _
                                            "NOCALENDRIERCONSERVATION=:NoCalendrierConservation, NOORGANISMEPUBLIC=:NoOrganismePublic, " & _
                                            "DESCORGANISMEPUBLIC=:DescOrganismePublic, MAXOBJSUPPR=:MaxObjSuppr, NBROBJSUPPR=:NbrObjSuppr, " & _
                                            "GENERERTITREPLANNIV1 = :ClasGenererTitrePlanNiv1, GENERERTITREPLANNIV2 = :ClasGenererTitrePlanNiv2, " & _
                                            "AUTOBUILDSENDEMAIL=:AutoBuildSendEmail, " & _
                                            "ACTIVERNOSEQ_DOSSIERPHYS = :ActiverNoSeqDossierPhys, " & _
                                            "ACTIVERNOSEQ_DOSSIERGID = :ActiverNoSeqDossierGID, " & _
                                            "ACTIVERNOSEQ_FICHIER = :ActiverNoSeqFichier, " & _
                                            "NOMBREETIQUETTESDEFAUT = :NombreEtiquettesDefaut, " & _
                                            "MANUALRULEONOBJECT=:ManualRuleOnObject, " & _
                                            "INFORMATIONSPARDEPOT=:InformationParDepot, " & _
                                            " DECLAS_CONFIDENT_ASA=:Declas_confident_asa, " & _
                                            "DECLAS_CONFIDENT_AINA=:Declas_confident_aina, " & _
                                            "DECLAS_CONFIDENT_SAINA=:Declas_confident_saina, " & _
                                            "CSP_CONV=:Csp_conv, " & _
                                            "CSP_INBOXID=:Csp_inboxid, CSP_FORMSID=:Csp_formsid, " & _
                                            "SECUR_PERMISSIVE=:secur_permissive, HIDEDENIEDOBJECTS=:hidedeniedobjects, " & _
                                            "AUTOGENERATE_RESOLUTION_NUMBER=:autogenerateresolutionnumber, " & _
                                            "RESOLUTION_NUMBER_STATIC_PART=:resolution_number_static_part, " & _
                                            "RESOLUTION_NUMBER_NB_CHARACTER=:resolution_number_nb_character, " & _
                                            "RESOLUTION_NUMBER_IS_PREFIX=:resolution_number_is_prefix, " & _
                                            "RESOLUTION_NUMBER_NEXT_NUMBER=:resolution_number_next_number, " & _
                                            "NEXTNUMPAGE_MINUTES=:nextnumpage_minutes, " & _
                                            "CSP_LANGUAGE_1=:csp_language_1, " & _
                                            "RESOLUTION_NUMBER_PROPOSEDBY=:resolutionnumberproposedby, " & _
                                            "RESOLUTION_WORDING=:resolutionwording, " & _
                                            "START_TIME_AND_DURATION=:starttimeandduration, " & _
                                            "MUNICIPALCOUNCIL=:municipalcouncil, " & _
                                            "EXTRACT_CONTENT_FORM=:extractcontentform, " & _
                                            "LIST_MEMBERS_FORMAT=:listmembersformat, " & _
                                            "TEMPLATE_MINUTESID=:templateminutesid, " & _
                                            "TEMPLATE_RESOLUTIONID=:templateresolutionid, " & _
                                            "LIST_MEMBERS_FORMAT_RESOLUTION=:listmembersformatresolution, " & _
                                            "RESOLUTION_WORDING_MINUTES=:resolutionwordingminutes, " & _
                                            "TEMPLATE_SCHEDULEID=:templatescheduleid, " & _
                                            "STYLESECTIONBOLD=:stylesectionbold, " & _
                                            "STYLESECTIONUNDERLINE=:stylesectionunderline, " & _
                                            "STYLESECTIONITALIC=:stylesectionitalic, " & _
                                            "STYLESECTIONWITHFORMBOLD=:stylesectionwithformbold, " & _
                                            "STYLESECTIONWITHFORMUNDERLINE=:stylesectionwithformunderline, " & _
                                            "STYLESECTIONWITHFORMITALIC=:stylesectionwithformitalic, " & _
                                            "STYLEOTHERITEMBOLD=:styleotheritembold, " & _
                                            "STYLEOTHERITEMUNDERLINE=:styleotheritemunderline, " & _
                                            "STYLEOTHERITEMITALIC=:styleotheritemitalic, " & _
                                            "NEWLINEBEFOREMASTERSECTION=:newlinebeforemastersection, " & _
                                            "DECLAS_CONFIDENT_ASA_ELEC=:Declas_confident_asa_elec, " & _
                                            "DECLAS_CONFIDENT_AINA_ELEC=:Declas_confident_aina_elec, " & _
                                            "DECLAS_CONFIDENT_SAINA_ELEC=:Declas_confident_saina_elec, " & _
                                            "GENERATE_SUBSECTION_BOOKMARK=:generatesubsectionbookmark, " & _
                                            "HIDE_IMDFOLDER_HOMEPAGE=:hideimdfolderhomepage, " & _
                                            "AUTO_LOCK_MODIFY_FILE=:autolockmodifyfile, " & _
                                            "TEMPLATE_DIARYID=:template_diaryid, " & _
                                            "TITLEMODELMETACSP=:titlemodelmetacsp, " & _
                                            "SCHEDULEMETAVALUE=:schedulemetavalue, " & _
                                            "DIARYMETAVALUE=:diarymetavalue, " & _
                                            "RESOMETAVALUE=:resometavalue, " & _
                                            "PVMETAVALUE=:pvmetavalue, " & _
                                            "LINERETURN_COMMENT_RESO=:linereturncommentreso, " & _
                                            "CONVIDGD=:convidgd, " & _
                                            "CREDITCERTIF_CODE=:creditcertif_code, " & _
                                            "CREDITCERTIF_NEXT_NUMBER=:creditcertif_next_number, " & _
                                            "CSP_LANGUAGE_2=:csp_language_2, " & _
                                            "TASK_NUMBER_ACTIVATE=:tasknumberactivate, " & _
                                            "LABEL_FOR_FIRST_LEVEL_TASK=:labelforfirstleveltask, " & _
                                            "CREDITCERTIFICATE_WORDING=:creditcertificate_wording, " & _
                                            "CREATE_FACT_SHEET=:createfactsheet, " & _
                                            "PDFPREVIEW_FOLDERBOOKMARK=:pdfpreviewfolderbookmark, " & _
                                            "SECURITYONTASKDATES=:securityontaskdates, " & _
                                            "ADD_CHILD_TASK_AFTER_DUEDATE=:addchildtaskafterduedate, " & _
                                            "CLOSE_TASK_ANYTIME=:closetaskanytime, " & _
                                            "MANAGE_NUMERIC_COPY=:managenumericcopy, " & _
                                            "HIDE_IMDFOLDER_GM=:hideimdfoldergm, " & _
                                            "SHOW_FORM_PREVIEW=:showformpreview, " & _
                                            "GENERATE_PRINCIPAL_POINTS=:generateprincipalpoints, " & _
                                            "REPONSE_COURRIEL_PREDEFINI=:reponsecourrielpredefini, " & _
                                            "ENVOIE_COURRIEL_PREDEFINI=:envoiecourrielpredefini, " & _
                                            "ACTIVATE_FILE_VIEWER=:activatefileviewer, " & _
                                            "VALIDATECLOSINGDATEOPENPERIOD=:validateclosingdateopenperiod, " & _
                                            "CONVIDCSP=:convidcsp, " & _
                                            "ACTIVATE_FILE_VIEWER_GC=:activatefileviewergc, " & _
                                            "ACTIVATE_TASKMODEL_METADATA=:activatetaskmodelmetadata, " & _
                                            "MAXLENGTHTITLEDOCPHYSIQUE=:maxlengthtitledocphysique," & _
                                            " REGLEDELEGATION1=:regledelegation1," & _
                                            " REGLEDELEGATION2=:regledelegation2," & _
                                            " REGLEDELEGATION3=:regledelegation3," & _
                                            " REGLEDELEGATION4=:regledelegation4, " & _
                                            "DISABLE_FILE_ADD_ON_TASK =:disablefileaddontask, " & _
                                            "HIDE_IMDFOLDER_SYGEDIS=:hideimdfoldersygedis , " & _
                                            "OPNOSEQUENCECLASSIFICATION =:opnosequenceclassification, " & _
                                            "OPNOSEQUENCEGLOBAL =:opnosequenceglobal, " & _
                                            "CSP_INBOX_AFTER_NEWFORM_SAVE=:cspinboxafternewformsave, " & _
                                            "CSP_FORCEVIEWINGBEFOREAPPROVAL=:cspforceviewingbeforeapproval,  " & _
                                            "SIGNATUREAUTOMATIQUE=:signatureautomatique, " & _
                                            "AFFICHERDATE=:afficherdate, " & _
                                            "AFFICHERNOMTEXTE=:affichernomtexte, " & _
                                            "AFFICHAGESIGNATURE1=:affichagesignature1, " & _
                                            "AFFICHAGESIGNATURE2=:affichagesignature2, " & _
                                            "CLOSESUBTASKSONCOMPLETE=:closesubtasksoncomplete, " & _
                                            "CalCalDatObj365ASA=:CalCalDatObj365ASA, " & _
                                            "CalCalDatObj365SAI=:CalCalDatObj365SAI, " & _
                                            "DELEGATIONGRANTPERMISSIONS=:delegationgrantpermissions, " & _
                                            "ADDATTACHMENTSINMERGEPREVIEW=:addattachmentsinmergepreview, " & _
                                            "PROPAGATE_PERMISSIVE_SECURITY=:propagatepermissivesecurity, " & _
                                            "BLOCKEDITFORMINAPPROVAL=:blockeditforminapproval " & _
                                                "WHERE IDPARAMETRES =:dataId"

                ' ODP.NET binds parameters by position unless BindByName is set on the command.
                ' Keep the order of these Add calls matching the order of the placeholders in the
                ' SQL above, so that each value reaches its column whichever binding mode is in
                ' effect.
                With newParametres
                    ' This first parameter fills the :IdConvention slot, the first placeholder in
                    ' the SET list. Every later Add call keeps its slot relative to this one.
                    ' Inserting or removing a call shifts every value after it onto the wrong
                    ' column under positional binding.
                    OracleCommon.AddParamToCommand(daoCommand, "IdConvention", OracleDbType.Int64, .IdConvention)
                    ' Bound as Int64 and written to DUREECONSERVATION with no mapping of zero or
                    ' negative values to null, unlike several ids handled further down.
                    OracleCommon.AddParamToCommand(daoCommand, "GenDureeConservation", OracleDbType.Int64, .GenDureeConservation)
                    ' Each Boolean flag is stored as the character returned by GetCharFromBoolean.
                    ' The integer settings are bound as Int64, and the text settings are
                    ' HTML-encoded.
                    OracleCommon.AddParamToCommand(daoCommand, "GenAffichageDuVolume", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsGenAffichageDuVolume))
                    ' Text values are HTML-encoded before storage, so the table holds the encoded
                    ' form, and whatever reads it gets encoded text. Encoding can lengthen a
                    ' value: a single < becomes &lt;, which is four characters. Column sizes must
                    ' allow for the longer text, and values read back must not be encoded a second
                    ' time.
                    OracleCommon.AddParamToCommand(daoCommand, "ClasMasqueCodeC", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ClasMasqueCodeClassification))
                    ' From here on, most flag values are bound as Varchar2 rather than the Char
                    ' used just above. Both carry the character that GetCharFromBoolean produces
                    ' for the property.
                    OracleCommon.AddParamToCommand(daoCommand, "ClasValidCodeAvecPlan", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasValidCodeAvecPlan))
                    OracleCommon.AddParamToCommand(daoCommand, "ClasGenererTitrePlan", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlan))
                    OracleCommon.AddParamToCommand(daoCommand, "ClasModifPeriodesConservation", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasModifPeriodesConservation))
                    OracleCommon.AddParamToCommand(daoCommand, "ClasValidDureeAvecCalendrier", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasValidDureeAvecCalendrier))
                    ' For each of the three subdivision kinds, the uniform, nominative and
                    ' specific entries come in turn as a flag, then a mask, then a level. This
                    ' follows the order of the SUBD columns in the SQL.
                    OracleCommon.AddParamToCommand(daoCommand, "SubdUniforme", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsSubdUniforme))
                    OracleCommon.AddParamToCommand(daoCommand, "SubdNominative", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsSubdNominative))
                    OracleCommon.AddParamToCommand(daoCommand, "SubdSpecifique", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsSubdSpecifique))
                    ' SubUniformeMasque is passed without EncodeHTML, unlike the two masks after
                    ' it. This column receives the text exactly as the property holds it, while
                    ' the nominative and specific masks are read back in encoded form.
                    OracleCommon.AddParamToCommand(daoCommand, "SubUniformeMasque", OracleDbType.Varchar2, .SubUniformeMasque)
                    OracleCommon.AddParamToCommand(daoCommand, "SubdNominativeMasque", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.SubdNominativeMasque))
                    OracleCommon.AddParamToCommand(daoCommand, "SubdSpecifiqueMasque", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.SubdSpecifiqueMasque))
                    ' The three subdivision levels are bound as Int64 and written as given. A
                    ' level of 0 is stored as 0, not as null.
                    OracleCommon.AddParamToCommand(daoCommand, "SubdUniformeNiveau", OracleDbType.Int64, .SubdUniformeNiveau)
                    OracleCommon.AddParamToCommand(daoCommand, "SubdNominativeNiveau", OracleDbType.Int64, .SubdNominativeNiveau)
                    OracleCommon.AddParamToCommand(daoCommand, "SubdSpecifiqueNiveau", OracleDbType.Int64, .SubdSpecifiqueNiveau)
                    ' Stored as an Int64 with no range check in this method. Whatever month number
                    ' the object holds is written as is.
                    OracleCommon.AddParamToCommand(daoCommand, "CalMoisDebutAnnneeF", OracleDbType.Int64, .CalMoisDebutAnnneeFinanciere)
                    ' The value is converted with CInt and sent as its integer value through a
                    ' Varchar2 parameter, so the column holds the digits as text.
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalculDatPhyASA", OracleDbType.Varchar2, CInt(.CalCalDatPhyASA))
                    ' Same CInt conversion as the line above. If the property's value cannot be
                    ' converted to an Integer, CInt throws before the database is touched, and the
                    ' Catch block handles it like any other failure.
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalculDatPhySAI", OracleDbType.Varchar2, CInt(.CalCalDatPhySAI))
                    ' The Elc pair mirrors the Phy pair above: ASA first, then SAI, each converted
                    ' with CInt and bound as Varchar2.
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalculDatElcASA", OracleDbType.Varchar2, CInt(.CalCalDatElectASA))
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalculDatElcSAI", OracleDbType.Varchar2, CInt(.CalCalDatElectSAI))
                    ' The three CalTypeSaisie values are text. They pass through EncodeHTML with
                    ' no empty-to-null step, so reading them back yields the encoded form.
                    OracleCommon.AddParamToCommand(daoCommand, "CalTypeSaisieDateO", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieDateOuverture))
                    OracleCommon.AddParamToCommand(daoCommand, "CalTypeSaisieDateF", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieDateFermeture))
                    OracleCommon.AddParamToCommand(daoCommand, "CalTypeSaisieAnneeF", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieAnneeFinanciere))
                    ' DepMasquelocalisation is encoded like the other mask settings. Among the
                    ' masks in this method, only SubUniformeMasque is stored without encoding.
                    OracleCommon.AddParamToCommand(daoCommand, "DepMasquelocalisation", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.DepMasquelocalisation))
                    ' DepDelaiEmprunt is an Int64 with no sentinel handling, so 0 is written as 0.
                    OracleCommon.AddParamToCommand(daoCommand, "DepDelaiEmprunt", OracleDbType.Int64, .DepDelaiEmprunt)
                    OracleCommon.AddParamToCommand(daoCommand, "DepGenererNoContenant", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsDepGenererNoContenant))
                    OracleCommon.AddParamToCommand(daoCommand, "DepValiderLocalisation", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsDepValiderLocalisation))
                    ' DepNbreSegments is written as given. This method does not check it against
                    ' any other setting.
                    OracleCommon.AddParamToCommand(daoCommand, "DepNbreSegments", OracleDbType.Int64, .DepNbreSegments)
                    OracleCommon.AddParamToCommand(daoCommand, "masqueSequence", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.MasqueSequence))
                    OracleCommon.AddParamToCommand(daoCommand, "DepMasqueNoContenant", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.DepMasqueNoContenant))

                    ' Refresh the audit stamps before ModifieLe and ModifiePar are read just
                    ' below. Moving this call after those parameters would save the previous
                    ' modification date and user instead of the current ones.
                    .ModifyDateModifUserProperties()

                    ' The modification time is bound as TimeStamp, so the time of day is stored
                    ' along with the date.
                    OracleCommon.AddParamToCommand(daoCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                    ' ModifiePar is encoded like the other text values. The stored user name is
                    ' therefore the encoded form of the value that ModifyDateModifUserProperties
                    ' just set, and a name containing characters the encoder changes will not
                    ' equal its raw form.
                    OracleCommon.AddParamToCommand(daoCommand, "ModifiePar", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ModifiePar))
                    ' GenSecurOnUniteAdm, GenSecurOnObject and GenSecurWithConfidentiality are
                    ' flag characters, bound one after another in the order of their SECUR_
                    ' columns.
                    OracleCommon.AddParamToCommand(daoCommand, "GenSecurOnUniteAdm", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGenSecurOnUniteAdm))
                    OracleCommon.AddParamToCommand(daoCommand, "GenSecurOnObject", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGenSecurOnObject))
                    OracleCommon.AddParamToCommand(daoCommand, "GenSecurWithConfidentiality", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGenSecurWithConfidentiality))
                    ' An empty or null separator is stored as null. Only non-empty text goes
                    ' through the HTML encoder.
                    If String.IsNullOrEmpty(.SequenceSeparator) Then
                        ' Each branch adds exactly one parameter, so the positions of all later
                        ' parameters stay the same whichever branch runs. Every If/Else pair in
                        ' this block keeps this rule, and any new branch must keep it as well.
                        OracleCommon.AddParamToCommand(daoCommand, "SequenceSeparator", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        ' EncodeHTML is called only in this branch, so it never receives Nothing
                        ' or an empty string for this setting.
                        OracleCommon.AddParamToCommand(daoCommand, "SequenceSeparator", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.SequenceSeparator))
                    End If
                    ' ManageContainer is bound as Char, like GenAffichageDuVolume, while the
                    ' nearby flags use Varchar2.
                    OracleCommon.AddParamToCommand(daoCommand, "Managecontainer", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsManageContainer))
                    ' GenSecurOnConvention sits among the security flags but goes through
                    ' EncodeHTML, not GetCharFromBoolean. It therefore holds a string value rather
                    ' than a flag character.
                    OracleCommon.AddParamToCommand(daoCommand, "GenSecurOnConvention", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.GenSecurOnConvention))
                    ' IsModelTask goes to the MODELTASK column as a flag character.
                    OracleCommon.AddParamToCommand(daoCommand, "ModelTask", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsModelTask))
                    ' Like GenSecurOnConvention, GenSecurOnState is text and is stored encoded,
                    ' not converted as a Boolean.
                    OracleCommon.AddParamToCommand(daoCommand, "GenSecurOnState", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.GenSecurOnState))
                    ' The ADDTASKONOBJET column receives CantAddTaskOnObjet exactly as it is, with
                    ' no inversion between the property and the column.
                    OracleCommon.AddParamToCommand(daoCommand, "AddTaskOnObjet", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CantAddTaskOnObjet))
                    ' AutoLockTask, ValidMainDocTask and MusthaveOpenCloseDate are flags, bound in
                    ' the order of their columns in the SQL.
                    OracleCommon.AddParamToCommand(daoCommand, "AutoLockTask", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsAutoLockTask))
                    OracleCommon.AddParamToCommand(daoCommand, "ValidMainDocTask", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsValidMainDocTask))
                    OracleCommon.AddParamToCommand(daoCommand, "MusthaveOpenCloseDate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsMustHaveOpenCloseDate))
                    ' The calendar number is text, not an integer. NumeroCalendrier goes through
                    ' EncodeHTML into NOCALENDRIERCONSERVATION.
                    OracleCommon.AddParamToCommand(daoCommand, "NoCalendrierConservation", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.NumeroCalendrier))
                    ' NumeroOrganismePublic feeds NOORGANISMEPUBLIC, and
                    ' DescriptionOrganismePublic feeds DESCORGANISMEPUBLIC on the next line. Both
                    ' take the same encoded-text path with no empty-to-null step.
                    OracleCommon.AddParamToCommand(daoCommand, "NoOrganismePublic", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.NumeroOrganismePublic))
                    OracleCommon.AddParamToCommand(daoCommand, "DescOrganismePublic", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.DescriptionOrganismePublic))
                    ' MaxObjSuppr and NbrObjSuppr are bound as Int64, and this method never
                    ' compares them. It stores whatever pair the object holds.
                    OracleCommon.AddParamToCommand(daoCommand, "MaxObjSuppr", OracleDbType.Int64, .MaxObjSuppr)
                    OracleCommon.AddParamToCommand(daoCommand, "NbrObjSuppr", OracleDbType.Int64, .NbrObjSuppr)
                    ' These two level flags come near the end of the SET list, not next to
                    ' GENERERTITREPLAN, so their slots are here rather than beside the general
                    ' flag bound earlier.
                    OracleCommon.AddParamToCommand(daoCommand, "ClasGenererTitrePlanNiv1", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlanNiv1))
                    OracleCommon.AddParamToCommand(daoCommand, "ClasGenererTitrePlanNiv2", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsClasGenererTitrePlanNiv2))
                    OracleCommon.AddParamToCommand(daoCommand, "AutoBuildSendEmail", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsAutoBuildSendEmail))
                    ' The three numbering activations fill ACTIVERNOSEQ_DOSSIERPHYS,
                    ' ACTIVERNOSEQ_DOSSIERGID and ACTIVERNOSEQ_FICHIER, in that order.
                    OracleCommon.AddParamToCommand(daoCommand, "ActiverNoSeqDossierPhys", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsActivationNoSeqDossierPhysique))
                    OracleCommon.AddParamToCommand(daoCommand, "ActiverNoSeqDossierGID", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsActivationNoSeqDossierGID))
                    OracleCommon.AddParamToCommand(daoCommand, "ActiverNoSeqFichier", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsActivationNoSeqFichier))
                    ' NombreEtiquettesDefaut is an Int64, and 0 is stored as 0.
                    OracleCommon.AddParamToCommand(daoCommand, "NombreEtiquettesDefaut", OracleDbType.Int64, .NombreEtiquettesDefaut)
                    ' ManualRuleOnObject has no Is prefix, but it is a Boolean all the same and
                    ' becomes a flag character.
                    OracleCommon.AddParamToCommand(daoCommand, "ManualRuleOnObject", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ManualRuleOnObject))
                    OracleCommon.AddParamToCommand(daoCommand, "InformationsParDepot", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsInformationsParDepot))

                    ' -1 means no declassification value, and it is stored as null instead of the
                    ' number -1. Any other value, 0 included, is stored as given. For example, -1
                    ' becomes NULL, 0 stays 0, and 5 stays 5. The three electronic variants
                    ' further down follow the same rule.
                    If .DeclasConfidentASA = -1 Then
                        ' For example, DeclasConfidentASA = -1 reaches the table as NULL, whereas
                        ' -2 gets no special treatment and is stored as -2.
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_asa", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_asa", OracleDbType.Int64, .DeclasConfidentASA)
                    End If
                    ' Each of the three values is tested on its own, so one can be null while the
                    ' others hold numbers.
                    If .DeclasConfidentAINA = -1 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_aina", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_aina", OracleDbType.Int64, .DeclasConfidentAINA)
                    End If
                    If .DeclasConfidentSAINA = -1 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_saina", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_saina", OracleDbType.Int64, .DeclasConfidentSAINA)
                    End If
                    If .IsCspConv Then
                        ' When the flag is set, the column holds the result of EncryptTripleDES
                        ' rather than a plain flag character. When it is not set, the column is
                        ' null. Readers should treat any non-null value as set rather than compare
                        ' it with an unencrypted character.
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_conv", OracleDbType.Varchar2, GALMEZA.Weldarex.AlroTo.Commun.CryptoUtils.EncryptTripleDES("1"))
                    Else
                        ' An unset flag writes NULL rather than an encrypted form of a false
                        ' value, so nothing encrypted is stored for the off state.
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_conv", OracleDbType.Varchar2, DBNull.Value)
                    End If
                    ' An inbox id of Nothing or 0 is stored as null, so that no zero key is
                    ' written. Or evaluates both comparisons; it does not short-circuit.
                    If .CspInboxID = Nothing Or .CspInboxID = 0 Then
                        ' For example, CspInboxID = 0 is written as NULL and 42 as 42. A negative
                        ' id does not match this test and is written as given.
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_inboxid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_inboxid", OracleDbType.Int64, .CspInboxID)
                    End If
                    ' CspFormsID follows the same rule as the inbox id: 0 becomes NULL, and any
                    ' other value, negative ones included, is stored.
                    If .CspFormsID = Nothing Or .CspFormsID = 0 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_formsid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Csp_formsid", OracleDbType.Int64, .CspFormsID)
                    End If

                    ' The property IsManagePermissiveSecurity feeds SECUR_PERMISSIVE. The names
                    ' differ, so trace this setting by its column.
                    OracleCommon.AddParamToCommand(daoCommand, "secur_permissive", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsManagePermissiveSecurity))
                    ' HideDeniedObjects is stored as a flag character in HIDEDENIEDOBJECTS.
                    OracleCommon.AddParamToCommand(daoCommand, "hidedeniedobjects", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.HideDeniedObjects))

                    ' The resolution numbering settings follow in the order of the
                    ' RESOLUTION_NUMBER_ columns: the auto-generate flag, the static part, the
                    ' character count, the prefix flag and the next number.
                    OracleCommon.AddParamToCommand(daoCommand, "autogenerateresolutionnumber", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AutoGenerateResolutionNumber))

                    ' An empty static part is stored as null instead of an empty encoded string.
                    If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                        OracleCommon.AddParamToCommand(daoCommand, "resolution_number_static_part", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "resolution_number_static_part", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ResolutionNumberStaticPart))
                    End If
                    ' A character count of 0 takes the first branch, and any other count, such as
                    ' 6, is bound as an Int64 from the second. Either way, only a single parameter
                    ' is added for this slot.
                    If .ResolutionNumberNbrCharacter = 0 Then
                        OracleCommon.AddParamToCommand(daoCommand, "resolution_number_static_part", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "resolution_number_nb_character", OracleDbType.Int64, .ResolutionNumberNbrCharacter)
                    End If
                    ' ResolutionNumberStaticPartIsPrefix is stored as a flag character. This
                    ' method does not combine it with the static part.
                    OracleCommon.AddParamToCommand(daoCommand, "resolution_number_is_prefix", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ResolutionNumberStaticPartIsPrefix))
                    ' Unlike CreditCertifNextNumber further down, a next number of 0 is not
                    ' replaced here. 0 is written as 0.
                    OracleCommon.AddParamToCommand(daoCommand, "resolution_number_next_number", OracleDbType.Int64, .ResolutionNumberNextNumber)

                    ' NextNumPageMinutes is an Int64 written as given.
                    OracleCommon.AddParamToCommand(daoCommand, "nextnumpage_minutes", OracleDbType.Int64, .NextNumPageMinutes)
                    ' CSP_Language_1 always passes through EncodeHTML with no null check, whereas
                    ' CSP_Language_2 below turns an empty value into NULL. The two language
                    ' columns therefore treat an empty value differently.
                    OracleCommon.AddParamToCommand(daoCommand, "csp_language_1", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CSP_Language_1))
                    ' ResolutionNumberProposedBy, StartTimeAndDuration, MunicipalCouncil and
                    ' ExtractContentForm are Booleans stored as flag characters. They are
                    ' interleaved with text values, so check each Add's conversion before moving
                    ' one.
                    OracleCommon.AddParamToCommand(daoCommand, "resolutionnumberproposedby", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ResolutionNumberProposedBy))
                    OracleCommon.AddParamToCommand(daoCommand, "resolutionwording", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ResolutionWording))
                    OracleCommon.AddParamToCommand(daoCommand, "starttimeandduration", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StartTimeAndDuration))
                    OracleCommon.AddParamToCommand(daoCommand, "municipalcouncil", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.MunicipalCouncil))
                    OracleCommon.AddParamToCommand(daoCommand, "extractcontentform", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ExtractContentForm))
                    ' ListMembersFormat is encoded text. Its counterpart
                    ' ListMembersFormatResolution is bound only after the two template ids that
                    ' follow.
                    OracleCommon.AddParamToCommand(daoCommand, "listmembersformat", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ListMembersFormat))
                    ' A template id of 0 means no template is chosen and is stored as null, so
                    ' that no key value of zero is written. The other template ids and convention
                    ' ids below follow the same rule.
                    If .TemplateMinutesID = 0 Then
                        ' For example, TemplateMinutesID = 0 gives NULL, while 12 is stored as 12.
                        ' Negative ids are not mapped.
                        OracleCommon.AddParamToCommand(daoCommand, "templateminutesid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "templateminutesid", OracleDbType.Int64, .TemplateMinutesID)
                    End If
                    If .TemplateResolutionID = 0 Then
                        OracleCommon.AddParamToCommand(daoCommand, "templateresolutionid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "templateresolutionid", OracleDbType.Int64, .TemplateResolutionID)
                    End If
                    ' The resolution member format and the minutes wording are encoded text with
                    ' no empty-to-null step, unlike the metadata values further down.
                    OracleCommon.AddParamToCommand(daoCommand, "listmembersformatresolution", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ListMembersFormatResolution))
                    OracleCommon.AddParamToCommand(daoCommand, "resolutionwordingminutes", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ResolutionWordingMinutes))
                    ' TemplateScheduleId follows the same zero-to-null rule as the minutes and
                    ' resolution templates.
                    If .TemplateScheduleId = 0 Then
                        OracleCommon.AddParamToCommand(daoCommand, "templatescheduleid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "templatescheduleid", OracleDbType.Int64, .TemplateScheduleId)
                    End If
                    ' Nine style flags follow, three for each of StyleSection,
                    ' StyleSectionWithForm and StyleOtherItem. Each group runs bold, underline,
                    ' italic, matching the STYLE columns.
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionbold", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionBold))
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionunderline", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionUnderline))
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionitalic", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionItalic))
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionwithformbold", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionWithFormBold))
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionwithformunderline", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionWithFormUnderline))
                    OracleCommon.AddParamToCommand(daoCommand, "stylesectionwithformitalic", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleSectionWithFormItalic))
                    OracleCommon.AddParamToCommand(daoCommand, "styleotheritembold", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleOtherItemBold))
                    OracleCommon.AddParamToCommand(daoCommand, "styleotheritemunderline", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleOtherItemUnderline))
                    OracleCommon.AddParamToCommand(daoCommand, "styleotheritemitalic", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.StyleOtherItemItalic))
                    OracleCommon.AddParamToCommand(daoCommand, "newlinebeformastersection", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.NewLineBeforeMasterSection))
                    ' The electronic declassification values repeat the -1 rule. They sit after
                    ' the style flags in the SET list, far from their non-electronic counterparts,
                    ' and their Add calls must stay in these slots.
                    If .DeclasConfidentASA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_asa_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_asa_elec", OracleDbType.Int64, .DeclasConfidentASA_ELEC)
                    End If
                    If .DeclasConfidentAINA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_aina_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_aina_elec", OracleDbType.Int64, .DeclasConfidentAINA_ELEC)
                    End If
                    If .DeclasConfidentSAINA_ELEC = -1 Then
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_saina_elec", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "Declas_confident_saina_elec", OracleDbType.Int64, .DeclasConfidentSAINA_ELEC)
                    End If

                    ' These three flags fill GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE
                    ' and AUTO_LOCK_MODIFY_FILE, in that order.
                    OracleCommon.AddParamToCommand(daoCommand, "generatesubsectionbookmark", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.GenerateSubSectionBookmark))
                    OracleCommon.AddParamToCommand(daoCommand, "hideimdfolderhomepage", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.HideIMDFolderHomePage))
                    OracleCommon.AddParamToCommand(daoCommand, "autolockmodifyfile", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AutoLockModifyFile))

                    ' TemplateDiaryID uses the zero-to-null rule: 0 gives NULL, and 7 gives 7.
                    If .TemplateDiaryID = 0 Then
                        OracleCommon.AddParamToCommand(daoCommand, "template_diaryid", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "template_diaryid", OracleDbType.Int64, .TemplateDiaryID)
                    End If

                    ' Each of these metadata values is stored as null when it is empty or null.
                    ' Otherwise it is stored HTML-encoded.
                    If String.IsNullOrEmpty(.TitleModelMetaCSP) Then
                        OracleCommon.AddParamToCommand(daoCommand, "titlemodelmetacsp", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "titlemodelmetacsp", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.TitleModelMetaCSP))
                    End If
                    If String.IsNullOrEmpty(.ScheduleMetaValue) Then
                        OracleCommon.AddParamToCommand(daoCommand, "schedulemetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "schedulemetavalue", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ScheduleMetaValue))
                    End If
                    If String.IsNullOrEmpty(.DiaryMetaValue) Then
                        OracleCommon.AddParamToCommand(daoCommand, "diarymetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "diarymetavalue", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.DiaryMetaValue))
                    End If
                    If String.IsNullOrEmpty(.ResoMetaValue) Then
                        OracleCommon.AddParamToCommand(daoCommand, "resometavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "resometavalue", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ResoMetaValue))
                    End If
                    If String.IsNullOrEmpty(.PVMetaValue) Then
                        OracleCommon.AddParamToCommand(daoCommand, "pvmetavalue", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "pvmetavalue", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.PVMetaValue))
                    End If
                    ' LineReturnCommentReso is a Boolean and becomes a flag character.
                    OracleCommon.AddParamToCommand(daoCommand, "linereturncommentreso", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.LineReturnCommentReso))

                    ' A convention id of 0 is stored as null.
                    If .ConvIdGD = 0 Then
                        ' For example, ConvIdGD = 3 is stored as 3. Only exactly 0 is turned into
                        ' NULL.
                        OracleCommon.AddParamToCommand(daoCommand, "convidgd", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "convidgd", OracleDbType.Int64, .ConvIdGD)
                    End If

                    ' An empty certificate code is stored as null. Otherwise it is stored
                    ' HTML-encoded.
                    If String.IsNullOrEmpty(.CreditCertifCode) Then
                        OracleCommon.AddParamToCommand(daoCommand, "creditcertif_code", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "creditcertif_code", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CreditCertifCode))
                    End If
                    ' A next number of zero is replaced by 1 before binding. This also changes the
                    ' object passed in, so the caller sees 1 afterwards. For example,
                    ' CreditCertifNextNumber = 0 is stored as 1 and read back as 1, while 57 is
                    ' stored as 57.
                    If .CreditCertifNextNumber = 0 Then
                        .CreditCertifNextNumber = 1
                    End If
                    ' This Add must follow the replacement above. Bound before it, it would send 0
                    ' rather than 1.
                    OracleCommon.AddParamToCommand(daoCommand, "creditcertif_next_number", OracleDbType.Int64, .CreditCertifNextNumber)
                    ' An empty or Nothing second language becomes NULL, and only non-empty text is
                    ' encoded.
                    If String.IsNullOrEmpty(.CSP_Language_2) Then
                        OracleCommon.AddParamToCommand(daoCommand, "csp_language_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "csp_language_2", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CSP_Language_2))
                    End If
                    ' TaskNumberActivate is a flag. LabelForFirstLevelTask right after it is
                    ' encoded text with no empty-to-null step.
                    OracleCommon.AddParamToCommand(daoCommand, "tasknumberactivate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.TaskNumberActivate))
                    OracleCommon.AddParamToCommand(daoCommand, "labelforfirstleveltask", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.LabelForFirstLevelTask))
                    ' Same empty-to-null pattern as CreditCertifCode: Nothing or an empty wording
                    ' gives NULL, and any other text is stored encoded.
                    If String.IsNullOrEmpty(.CreditCertificateWording) Then
                        OracleCommon.AddParamToCommand(daoCommand, "creditcertificate_wording", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "creditcertificate_wording", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.CreditCertificateWording))
                    End If
                    ' Six flags follow, from CREATE_FACT_SHEET through MANAGE_NUMERIC_COPY, each
                    ' turned into a flag character.
                    OracleCommon.AddParamToCommand(daoCommand, "createfactsheet", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CreateFactSheet))
                    OracleCommon.AddParamToCommand(daoCommand, "pdfpreviewfolderbookmark", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.PdfPreviewFolderBookmark))
                    OracleCommon.AddParamToCommand(daoCommand, "securityontaskdates", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.SecurityOnTaskDates))
                    OracleCommon.AddParamToCommand(daoCommand, "addchildtaskafterduedate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AddChildTaskAfterDueDate))
                    OracleCommon.AddParamToCommand(daoCommand, "closetaskanytime", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CloseTaskAnytime))
                    OracleCommon.AddParamToCommand(daoCommand, "managenumericcopy", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ManageNumericCopy))


                    ' An empty value is stored as null. Any other value is stored as given,
                    ' without HTML encoding.
                    If String.IsNullOrEmpty(.HideIMDFolderGM) Then
                        ' HideIMDFolderGM is handled as a string, not passed through
                        ' GetCharFromBoolean, even though HideIMDFolderHomePage above is converted
                        ' as a flag.
                        OracleCommon.AddParamToCommand(daoCommand, "hideimdfoldergm", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "hideimdfoldergm", OracleDbType.Varchar2, .HideIMDFolderGM)
                    End If


                    ' ShowFormPreview and the GeneratePrincipalPoints setting after it are stored
                    ' as flag characters.
                    OracleCommon.AddParamToCommand(daoCommand, "showformpreview", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ShowFormPreview))
                    OracleCommon.AddParamToCommand(daoCommand, "generatepincipalpoints", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.GeneratePrincipalPoints))
                    ' ReponseCourrielPredefini and EnvoieCourrielPredefini are stored encoded with
                    ' no empty-to-null step, so an empty value is still passed to EncodeHTML.
                    OracleCommon.AddParamToCommand(daoCommand, "reponsecourrielpredefini", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.ReponseCourrielPredefini))
                    OracleCommon.AddParamToCommand(daoCommand, "envoiecourrielpredefini", OracleDbType.Varchar2, GALMEZA.AntiXSSProtection.AntiXSSProtectionService.EncodeHTML(.EnvoieCourrielPredefini))
                    ' ActivateFileViewer and ValidateClosingDateOpenPeriod are flags.
                    ' ActivateFileViewerGC is bound separately, after the CSP convention id.
                    OracleCommon.AddParamToCommand(daoCommand, "activatefileviewer", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ActivateFileViewer))
                    OracleCommon.AddParamToCommand(daoCommand, "validateclosingdateopenperiod", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ValidateClosingDateOpenPeriod))

                    ' A CSP convention id of 0 is stored as null.
                    If .ConvIdCSP = 0 Then
                        ' For example, ConvIdCSP = 0 is stored as NULL and 9 as 9.
                        OracleCommon.AddParamToCommand(daoCommand, "convidcsp", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(daoCommand, "convidcsp", OracleDbType.Int64, .ConvIdCSP)
                    End If

                    OracleCommon.AddParamToCommand(daoCommand, "activatefileviewergc", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ActivateFileViewerGC))
                    OracleCommon.AddParamToCommand(daoCommand, "activatetaskmodelmetadata", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.ActivateTaskModelMetadata))

                    ' MaxLengthTitleDocPhysique is written as an Int64 with no zero-to-null
                    ' mapping, so 0 is stored as 0. This method does not apply it to any title.
                    OracleCommon.AddParamToCommand(daoCommand, "maxlengthtitledocphysique", OracleDbType.Int64, .MaxLengthTitleDocPhysique)
                    ' The four RegleDelegation flags map one to one onto REGLEDELEGATION1 through
                    ' REGLEDELEGATION4, in numeric order.
                    OracleCommon.AddParamToCommand(daoCommand, "regleDelegation1", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.RegleDelegation1))
                    OracleCommon.AddParamToCommand(daoCommand, "regleDelegation2", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.RegleDelegation2))
                    OracleCommon.AddParamToCommand(daoCommand, "regleDelegation3", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.RegleDelegation3))
                    OracleCommon.AddParamToCommand(daoCommand, "regleDelegation4", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.RegleDelegation4))
                    ' DisableFileAddOnTask is a flag for DISABLE_FILE_ADD_ON_TASK.
                    OracleCommon.AddParamToCommand(daoCommand, "disablefileaddontask", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.DisableFileAddOnTask))
                    ' The property HideIMDFolderAlrotoIS feeds HIDE_IMDFOLDER_SYGEDIS. The names
                    ' differ, so trace this setting by its column.
                    OracleCommon.AddParamToCommand(daoCommand, "hideimdfoldersygedis", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.HideIMDFolderAlrotoIS))

                    OracleCommon.AddParamToCommand(daoCommand, "opnosequenceclassification ", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.OpNoSequenceClassification))
                    ' OpNoSequenceGlobal follows the classification variant, matching
                    ' OPNOSEQUENCECLASSIFICATION then OPNOSEQUENCEGLOBAL in the SQL.
                    OracleCommon.AddParamToCommand(daoCommand, "opnosequenceglobal", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.OpNoSequenceGlobal))
                    ' The property CspInboxAfterNewFomSave feeds CSP_INBOX_AFTER_NEWFORM_SAVE, and
                    ' CspForceViewingBeforeApproval follows it.
                    OracleCommon.AddParamToCommand(daoCommand, "cspinboxafternewformsave", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CspInboxAfterNewFomSave))
                    OracleCommon.AddParamToCommand(daoCommand, "cspforceviewingbeforeapproval", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CspForceViewingBeforeApproval))
                    ' SignatureAutomatique, AfficherDate, AfficherNomTexte, AffichageSignature1
                    ' and AffichageSignature2 are all Booleans stored as flag characters, in
                    ' column order.
                    OracleCommon.AddParamToCommand(daoCommand, "signatureautomatique", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.SignatureAutomatique))
                    OracleCommon.AddParamToCommand(daoCommand, "afficherdate", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AfficherDate))
                    OracleCommon.AddParamToCommand(daoCommand, "affichernomtexte", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AfficherNomTexte))
                    OracleCommon.AddParamToCommand(daoCommand, "affichagesignature1", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AffichageSignature1))
                    OracleCommon.AddParamToCommand(daoCommand, "affichagesignature2", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AffichageSignature2))
                    ' CloseSubTasksOnComplete is the last flag before the two CalCalDatObj365
                    ' values.
                    OracleCommon.AddParamToCommand(daoCommand, "closesubtasksoncomplete", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CloseSubTasksOnComplete))
                    ' CInt gives the integer value, which is bound as a Char parameter. Only
                    ' single-digit values fit a one-character column.
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalDatObj365ASA", OracleDbType.Char, CInt(.CalCalDatObj365ASA))
                    ' The SAI variant follows the ASA variant in the same way: converted with CInt
                    ' and sent as Char.
                    OracleCommon.AddParamToCommand(daoCommand, "CalCalDatObj365SAI", OracleDbType.Char, CInt(.CalCalDatObj365SAI))
                    ' DelegationGrantPermissions and AddAttachmentsInMergePreview are flag
                    ' characters.
                    OracleCommon.AddParamToCommand(daoCommand, "delegationgrantpermissions", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.DelegationGrantPermissions))
                    OracleCommon.AddParamToCommand(daoCommand, "addattachmentsinmergepreview", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.AddAttachmentsInMergePreview))
                    OracleCommon.AddParamToCommand(daoCommand, "propagatepermisivesecurity", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.PropagatePermissiveSecurity))
                    ' BlockEditFormInApproval fills the last SET column. The WHERE key is the only
                    ' parameter after it.
                    OracleCommon.AddParamToCommand(daoCommand, "blockeditforminapproval", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.BlockEditFormInApproval))
                    ' The WHERE clause is bound last and selects the one row by IdParametres. The
                    ' row count from ExecuteNonQuery is not checked, so an id that matches no row
                    ' changes nothing in the table and raises no error. The key/value settings
                    ' below are still written in that case.
                    OracleCommon.AddParamToCommand(daoCommand, "dataId", OracleDbType.Int64, .IdParametres)
                    ' The UPDATE runs here, inside the transaction bound earlier. Any database
                    ' error, such as a value too long for its column, throws and sends control to
                    ' the Catch block before any key/value setting is written.
                    daoCommand.ExecuteNonQuery()

                    ' These key/value settings sit outside PGDOC_PARAMETRES but go through the
                    ' same Session, so they share the transaction. If any of them throws, the
                    ' Catch block runs, and when this method owns the transaction the row update
                    ' above is rolled back with them.
                    Config.MettreAJourGroupeCle("Active Directory", "Synchro", OracleCommon.GetCharFromBoolean(.IsSynchroWithAD), Session)
                    ' Each MettreAJourGroupeCle call receives a group name, a key name, a value
                    ' and the Session. These calls run only after the UPDATE has succeeded, and in
                    ' the order written.
                    Config.MettreAJourGroupeCle("Dossier GID", "Validate unit adm", OracleCommon.GetCharFromBoolean(.IsValidateGIDUnitAdm), Session)
                    ' The edition lock flag is kept in the key/value settings rather than in the
                    ' parameters row.
                    Config.MettreAJourGroupeCle("Verrou", "Edition", OracleCommon.GetCharFromBoolean(.IsVerrouEdition), Session)
                    ' IsGenSecurOnWorkflow is written under the Workflow group, not in a SECUR_
                    ' column of the parameters row.
                    Config.MettreAJourGroupeCle("Workflow", "Security", OracleCommon.GetCharFromBoolean(.IsGenSecurOnWorkflow), Session)
                    ' AffichageMiniatures, and IsUpdateDateDocument on the next line, are stored
                    ' as flag characters under their own groups.
                    Config.MettreAJourGroupeCle("Gestion", "Miniatures photos", OracleCommon.GetCharFromBoolean(.AffichageMiniatures), Session)
                    Config.MettreAJourGroupeCle("Document", "DateReelle", OracleCommon.GetCharFromBoolean(.IsUpdateDateDocument), Session)
                    ' The multi-factor sign-in flags and their expiration are stored as separate
                    ' keys under one group.
                    Config.MettreAJourGroupeCle("MFA", "Activate", OracleCommon.GetCharFromBoolean(.ActivateMFA), Session)
                    ' Remember sits in the same MFA group as Activate and Expiration, each under
                    ' its own key.
                    Config.MettreAJourGroupeCle("MFA", "Remember", OracleCommon.GetCharFromBoolean(.RememberMFA), Session)
                    ' Unlike the flags around it, Expiration is written as an integer rather than
                    ' a flag character.
                    Config.MettreAJourGroupeCle("MFA", "Expiration", CInt(.ExpirationMFA), Session)
                    ' Cloud sign-in with a local account is saved as a key/value flag in the same
                    ' transaction.
                    Config.MettreAJourGroupeCle("AZUREAD", "Activate loging with AlroTo account", OracleCommon.GetCharFromBoolean(.AzureADAlrotoAccountLogin), Session)

                End With

                ' Commit only a transaction this method opened. Inside a caller's transaction
                ' nothing is committed here, and the changes stay pending until the caller
                ' commits.
                If isNewTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                ' Roll back only our own transaction. A caller's transaction is left as it is, and
                ' the rethrown DALException tells the caller to decide.
                If isNewTransaction Then Session.RollbackTransaction()

                ' Logging comes after the rollback. If the rollback itself throws, this logging
                ' and the wrapping below are skipped, and that newer exception leaves the method
                ' instead.
                m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourParametres'", ex)
                ' The original exception is kept as the inner exception, and its message is
                ' appended to the formatted text. The log entry and the message both use the name
                ' 'MettreAJourParametres'.
                Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourParametres") & ex.Message, ex)

            Finally
                ' Dispose the command whether the update succeeded or failed. The check covers a
                ' failure before the command was created.
                If Not daoCommand Is Nothing Then
                    ' Dispose runs before the DALException thrown in the Catch block reaches the
                    ' caller, so the command is released on both paths.
                    daoCommand.Dispose()
                End If
            End Try

        End Sub


#End Region

    End Class

End Namespace
