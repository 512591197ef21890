Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.AntiXSSProtection

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql
Partial Public Class MssqlParametresDAL
    Inherits BaseDAL
    Implements IParametresDAL

    ''' <summary>
    ''' Mettre à jour les données des paramètres
    ''' </summary>
    ''' <param name="newParametres">le paramettres à mettre à jour</param>
    ''' <remarks></remarks>
    Private Sub MettreAJourUnParametre(ByVal newParametres As Parametres) Implements IParametresDAL.MettreAJourUnParametre

        ' Declared outside the Try so that Finally can dispose it.
        Dim cmd As SqlCommand = Nothing
        ' Records whether this call opened the transaction, which decides later whether to commit
        ' or roll back.
        Dim transactionIsStartedHere = False

        ' Commit and rollback belong to whoever opens the transaction. When a caller already holds
        ' one, this method joins it and leaves the commit or rollback to that caller. If
        ' BeginTransaction itself throws, the Try has not been entered yet, so nothing is logged
        ' or wrapped here.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            ' The flag is set before BeginTransaction is called, and only this method reads it. It
            ' is the single switch that later decides whether this call commits in the Try, rolls
            ' back in the Catch, or leaves both to the caller.
            transactionIsStartedHere = True
            ' This opens the transaction that the commit at the end of the Try or the rollback in
            ' the Catch will close. Every command sent on the session's connection between those
            ' two points has to be bound to it, which is why BindToTransaction runs before the
            ' command executes.
            Session.BeginTransaction()
        End If

        ' Everything from building the command to the commit sits inside this block. An exception
        ' from parameter building, ExecuteNonQuery, any configuration key write or the commit call
        ' itself reaches the same Catch.
        Try
            ' A new command is built on every call and released in Finally, so no parameters carry
            ' over from an earlier call.
            cmd = New SqlCommand
            ' The text is one literal UPDATE statement, not a procedure name. Every value travels
            ' as a separate parameter and none is concatenated into the SQL string, so quotes or
            ' other characters in a setting cannot change the statement.
            cmd.CommandType = CommandType.Text
            ' The connection belongs to this DAL and is not closed or disposed here. Only the
            ' command is released in Finally.
            cmd.Connection = Me.ConnexionMssql
            ' The command must be bound before ExecuteNonQuery. Once the session has begun a
            ' transaction, SqlClient refuses to run a command on that connection unless the
            ' command carries the transaction.
            Session.BindToTransaction(cmd)

            ' Every @name in this text needs a matching parameter added below, or SQL Server
            ' rejects the statement for an undeclared variable. When adding a column, add both the
            ' SET entry and its AddParamToCommand call. The WHERE clause updates only the row
            ' whose IDPARAMETRES equals IdParametres.
            cmd.CommandText = "UPDATE PGDOC_PARAMETRES SET " &
            "IDCONVENTION = @IdConvention, " &
            "DUREECONSERVATION = @GenDureeConservation, " &
            "AFFICHAGEDUVOLUME = @GenAffichageDuVolume, " &
            "MASQUECODECLASSIFICATION = @ClasMasqueCodeC, " &
            "VALIDCODEAVECPLAN = @ClasValidCodeAvecPlan, " &
            "GENERERTITREPLAN = @ClasGenererTitrePlan, " &
            "MODIFPERIODESCONSERVATION = @ClasModifPeriodesConservation, " &
            "VALIDDUREEAVECCALENDRIER = @ClasValidDureeAvecCalendrier, " &
            "SUBDUNIFORME = @SubdUniforme, " &
            "SUBDNOMINATIVE = @SubdNominative, " &
            "SUBDSPECIFIQUE = @SubdSpecifique, " &
            "SUBUNIFORMEMASQUE = @SubUniformeMasque, " &
            "SUBDNOMINATIVEMASQUE = @SubdNominativeMasque, " &
            "SUBDSPECIFIQUEMASQUE = @SubdSpecifiqueMasque, " &
            "SUBDUNIFORMENIVEAU = @SubdUniformeNiveau, " &
            "SUBDNOMINATIVENIVEAU = @SubdNominativeNiveau, " &
            "SUBDSPECIFIQUENIVEAU = @SubdSpecifiqueNiveau, " &
            "MOISDEBUTANNEEFINANCIERE = @CalMoisDebutAnnneeF, " &
            "CALCDATPHYSASA = @CalCalculDatPhyASA, " &
            "CALCDATPHYSSAI = @CalCalculDatPhySAI, " &
            "CALCDATELECTASA = @CalCalculDatElcASA, " &
            "CALCDATELECTSAI = @CalCalculDatElcSAI, " &
            "TYPESAISIEDATEOUVERTURE = @CalTypeSaisieDateO, " &
            "TYPESAISIEDATEFERMETURE = @CalTypeSaisieDateF, " &
            "TYPESAISIEANNEEFINANCIERE = @CalTypeSaisieAnneeF, " &
            "MASQUELOCALISATION = @DepMasquelocalisation, " &
            "DELAIEMPRUNT = @DepDelaiEmprunt, " &
            "GENERERNOCONTENANT = @DepGenererNoContenant, " &
            "VALIDERLOCALISATION = @DepValiderLocalisation, " &
            "NBRESEGMENTS = @DepNbreSegments, " &
            "MASQUESEQUENCE = @masqueSequence, " &
            "MASQUENOCONTENANT = @DepMasqueNoContenant, " &
            "MODIFIELE=@Modifiele, " &
            "MODIFIEPAR=@ModifiePar, " &
            "SECUR_ONUNITEADM=@GenSecurOnUniteAdm, " &
            "SECUR_ONOBJECT=@GenSecurOnObject, " &
            "SECUR_WITHCONFIDENTIALITY=@GenSecurWithConfidentiality, " &
            "SEQUENCE_SEPARATOR=@SequenceSeparator, " &
            "MANAGECONTAINER=@ManageContainer, " &
            "SECUR_ONCONVENTION=@GenSecurOnConvention, " &
            "MODELTASK=@ModelTask, " &
            "SECUR_ONSTATE=@GenSecurOnState, " &
            "ADDTASKONOBJET=@AddTaskOnObjet, " &
            "AUTOLOCKTASK=@AutoLockTask, " &
            "VALIDMAINDOCTASK=@ValidMainDocTask, " &
            "MUSTHAVEOPENCLOSEDATE=@MusthaveOpenCloseDate, " &
            "NOCALENDRIERCONSERVATION=@NoCalendrierConservation, " &
            "NOORGANISMEPUBLIC=@NoOrganismePublic, " &
            "DESCORGANISMEPUBLIC=@DescOrganismePublic, " &
            "MAXOBJSUPPR=@MaxObjSuppr, " &
            "NBROBJSUPPR=@NbrObjSuppr, " &
            "GENERERTITREPLANNIV1 = @ClasGenererTitrePlanNiv1, " &
            "GENERERTITREPLANNIV2 = @ClasGenererTitrePlanNiv2, " &
            "AUTOBUILDSENDEMAIL=@AutoBuildSendEmail, " &
            "ACTIVERNOSEQ_DOSSIERPHYS = @ActiverNoSeqDossierPhys, " &
            "ACTIVERNOSEQ_DOSSIERGID = @ActiverNoSeqDossierGID, " &
            "ACTIVERNOSEQ_FICHIER = @ActiverNoSeqFichier, " &
            "NOMBREETIQUETTESDEFAUT=@NombreEtiquettesDefaut, " &
            "MANUALRULEONOBJECT=@ManualRuleOnObject, " &
            "INFORMATIONSPARDEPOT=@InformationsParDepot, " &
            " DECLAS_CONFIDENT_ASA=@Declas_confident_asa, " &
            "DECLAS_CONFIDENT_AINA=@Declas_confident_aina, " &
            "DECLAS_CONFIDENT_SAINA=@Declas_confident_saina, " &
            "CSP_CONV=@Csp_conv, " &
            "CSP_INBOXID=@Csp_inboxid, " &
            "CSP_FORMSID=@Csp_formsid, " &
            "SECUR_PERMISSIVE=@secur_permissive, " &
            "HIDEDENIEDOBJECTS=@hidedeniedobjects, " &
            "AUTOGENERATE_RESOLUTION_NUMBER=@autogenerateresolutionnumber, " &
            "RESOLUTION_NUMBER_STATIC_PART=@resolution_number_static_part, " &
            "RESOLUTION_NUMBER_NB_CHARACTER=@resolution_number_nb_character, " &
            "RESOLUTION_NUMBER_IS_PREFIX=@resolution_number_is_prefix, " &
            "RESOLUTION_NUMBER_NEXT_NUMBER=@resolution_number_next_number, " &
            "NEXTNUMPAGE_MINUTES=@nextnumpage_minutes, " &
            "CSP_LANGUAGE_1=@csp_language_1, " &
            "RESOLUTION_NUMBER_PROPOSEDBY=@resolutionnumberproposedby, " &
            "RESOLUTION_WORDING=@resolutionwording, " &
            "START_TIME_AND_DURATION=@starttimeandduration, " &
            "MUNICIPALCOUNCIL=@municipalcouncil, " &
            "EXTRACT_CONTENT_FORM=@extractcontentform, " &
            "LIST_MEMBERS_FORMAT=@listmembersformat, " &
            "TEMPLATE_MINUTESID=@templateminutesid, " &
            "TEMPLATE_RESOLUTIONID=@templateresolutionid, " &
            "LIST_MEMBERS_FORMAT_RESOLUTION=@listmembersformatresolution, " &
            "RESOLUTION_WORDING_MINUTES=@resolutionwordingminutes, " &
            "TEMPLATE_SCHEDULEID=@templatescheduleid, " &
            "STYLESECTIONBOLD=@stylesectionbold, " &
            "STYLESECTIONUNDERLINE=@stylesectionunderline, " &
            "STYLESECTIONITALIC=@stylesectionitalic, " &
            "STYLESECTIONWITHFORMBOLD=@stylesectionwithformbold, " &
            "STYLESECTIONWITHFORMUNDERLINE=@stylesectionwithformunderline, " &
            "STYLESECTIONWITHFORMITALIC=@stylesectionwithformitalic, " &
            "STYLEOTHERITEMBOLD=@styleotheritembold, " &
            "STYLEOTHERITEMUNDERLINE=@styleotheritemunderline, " &
            "STYLEOTHERITEMITALIC=@styleotheritemitalic, " &
            "NEWLINEBEFOREMASTERSECTION=@newlinebeforemastersection, " &
            "DECLAS_CONFIDENT_ASA_ELEC=@Declas_confident_asa_elec, " &
            "DECLAS_CONFIDENT_AINA_ELEC=@Declas_confident_aina_elec, " &
            "DECLAS_CONFIDENT_SAINA_ELEC=@Declas_confident_saina_elec, " &
            "GENERATE_SUBSECTION_BOOKMARK=@generatesubsectionbookmark, " &
            "HIDE_IMDFOLDER_HOMEPAGE=@hideimdfolderhomepage, " &
            "AUTO_LOCK_MODIFY_FILE=@autolockmodifyfile, " &
            "TEMPLATE_DIARYID=@template_diaryid, " &
            "TITLEMODELMETACSP=@titlemodelmetacsp, " &
            "SCHEDULEMETAVALUE=@schedulemetavalue, " &
            "DIARYMETAVALUE=@diarymetavalue, " &
            "RESOMETAVALUE=@resometavalue, " &
            "PVMETAVALUE=@pvmetavalue, " &
            "LINERETURN_COMMENT_RESO=@linereturncommentreso, " &
            "CONVIDGD=@convidgd, " &
            "CREDITCERTIF_CODE=@creditcertif_code, " &
            "CREDITCERTIF_NEXT_NUMBER=@creditcertif_next_number, " &
            "CSP_LANGUAGE_2=@csp_language_2, " &
            "TASK_NUMBER_ACTIVATE=@tasknumberactivate, " &
            "LABEL_FOR_FIRST_LEVEL_TASK=@labelforfirstleveltask, " &
            "CREDITCERTIFICATE_WORDING=@creditcertificate_wording, " &
            "CREATE_FACT_SHEET=@createfactsheet, " &
            "PDFPREVIEW_FOLDERBOOKMARK=@pdfpreviewfolderbookmark, " &
            "SECURITYONTASKDATES=@securityontaskdates, " &
            "ADD_CHILD_TASK_AFTER_DUEDATE=@addchildtaskafterduedate, " &
            "CLOSE_TASK_ANYTIME=@closetaskanytime, " &
            "MANAGE_NUMERIC_COPY=@managenumericcopy, " &
            "HIDE_IMDFOLDER_GM=@hideimdfoldergm, " &
            "SHOW_FORM_PREVIEW=@showformpreview, " &
            "GENERATE_PRINCIPAL_POINTS=@generateprincipalpoints, " &
            "REPONSE_COURRIEL_PREDEFINI=@reponsecourrielpredefini, " &
            "ENVOIE_COURRIEL_PREDEFINI=@envoiecourrielpredefini, " &
            "ACTIVATE_FILE_VIEWER=@activatefileviewer, " &
            "VALIDATECLOSINGDATEOPENPERIOD=@validateclosingdateopenperiod, " &
            "CONVIDCSP=@convidcsp, " &
            "ACTIVATE_FILE_VIEWER_GC=@activatefileviewergc, " &
            "ACTIVATE_TASKMODEL_METADATA=@activatetaskmodelmetadata, " &
            "MAXLENGTHTITLEDOCPHYSIQUE=@maxlengthtitledocphysique , " &
            "REGLEDELEGATION1 = @regleDelegation1, " &
            "REGLEDELEGATION2 = @regleDelegation2, " &
            "REGLEDELEGATION3 = @regleDelegation3, " &
            "DISABLE_FILE_ADD_ON_TASK = @disablefileaddontask, " &
            "HIDE_IMDFOLDER_SYGEDIS=@hideimdfoldersygedis , " &
            "OPNOSEQUENCECLASSIFICATION = @opnosequenceclassification, " &
            "OPNOSEQUENCEGLOBAL = @opnosequenceglobal, " &
            "CSP_INBOX_AFTER_NEWFORM_SAVE=@cspinboxafternewformsave, " &
            "CSP_FORCEVIEWINGBEFOREAPPROVAL=@cspforceviewingbeforeapproval, " &
            "REGLEDELEGATION4 = @regleDelegation4, " &
            "SIGNATUREAUTOMATIQUE=@signatureautomatique, " &
            "AFFICHERDATE=@afficherdate, " &
            "AFFICHERNOMTEXTE=@affichernomtexte, " &
            "AFFICHAGESIGNATURE1=@affichagesignature1, " &
            "AFFICHAGESIGNATURE2=@affichagesignature2, " &
            "CLOSESUBTASKSONCOMPLETE=@closesubtasksoncomplete, " &
            "CalCalDatObj365ASA=@CalCalDatObj365ASA, " &
            "CalCalDatObj365SAI=@CalCalDatObj365SAI, " &
            "DELEGATIONGRANTPERMISSIONS=@delegationgrantpermissions, " &
            "ADDATTACHMENTSINMERGEPREVIEW=@addattachmentsinmergepreview, " &
            "PROPAGATE_PERMISSIVE_SECURITY=@propagatepermissivesecurity, " &
            "BLOCKEDITFORMINAPPROVAL=@blockeditforminapproval " &
            "WHERE IDPARAMETRES =@dataId"

            ' If newParametres is Nothing, the first member access throws inside the Try. That
            ' leads to a rollback, when this method owns the transaction, and to a DALException.
            With newParametres
                ' SqlClient matches parameters to @names by name, not by position. The order of
                ' these calls may differ from the order of the SET list: GenSecurOnUniteAdm below,
                ' for example, appears much later in the text. IdConvention is bound as BigInt to
                ' IDCONVENTION.
                MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, .IdConvention)
                ' GenDureeConservation is bound as Int with no range check here, so any integer,
                ' including 0 or a negative number, is written to DUREECONSERVATION as given.
                MssqlCommun.AddParamToCommand(cmd, "GenDureeConservation", SqlDbType.Int, .GenDureeConservation)
                ' Boolean settings are not bound as Bit. Each one goes through
                ' MssqlCommun.GetCharFromBoolean and is bound as Char, so AFFICHAGEDUVOLUME
                ' receives whatever that helper returns for the flag.
                MssqlCommun.AddParamToCommand(cmd, "GenAffichageDuVolume", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenAffichageDuVolume))
                ' The three SECUR_ flags from here to the next line or two are bound early in the
                ' list, but their SET entries come near the middle of the text. Only the names tie
                ' them together.
                MssqlCommun.AddParamToCommand(cmd, "GenSecurOnUniteAdm", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurOnUniteAdm))
                ' Feeds SECUR_ONOBJECT through the same Boolean-to-Char conversion as the previous
                ' line.
                MssqlCommun.AddParamToCommand(cmd, "GenSecurOnObject", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurOnObject))
                ' Feeds SECUR_WITHCONFIDENTIALITY. This is one of several security switches stored
                ' side by side. Nothing here checks how they combine.
                MssqlCommun.AddParamToCommand(cmd, "GenSecurWithConfidentiality", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGenSecurWithConfidentiality))
                ' Text settings are stored HTML-encoded. Readers get the encoded form, for example
                ' "&" stored as "&amp;". Encoding can make a value longer than what the user
                ' typed, which counts against the column width.
                MssqlCommun.AddParamToCommand(cmd, "ClasMasqueCodeC", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ClasMasqueCodeClassification))
                ' This flag and the classification and subdivision flags that follow use the same
                ' GetCharFromBoolean conversion as the general flags above, but they are declared
                ' VarChar instead of Char.
                MssqlCommun.AddParamToCommand(cmd, "ClasValidCodeAvecPlan", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasValidCodeAvecPlan))
                ' IsClasGenererTitrePlan feeds GENERERTITREPLAN. The per-level variants NIV1 and
                ' NIV2 are bound separately further down, and nothing here links their values.
                MssqlCommun.AddParamToCommand(cmd, "ClasGenererTitrePlan", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlan))
                ' Bound to MODIFPERIODESCONSERVATION. The parameter name keeps the Clas prefix of
                ' the property group even though the column name has none.
                MssqlCommun.AddParamToCommand(cmd, "ClasModifPeriodesConservation", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasModifPeriodesConservation))
                ' Bound to VALIDDUREEAVECCALENDRIER through the same VarChar flag conversion.
                MssqlCommun.AddParamToCommand(cmd, "ClasValidDureeAvecCalendrier", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasValidDureeAvecCalendrier))
                ' The three subdivision modes, uniform, nominative and specific, are stored as
                ' independent flags. Nothing in this method requires exactly one of them to be
                ' true, so any combination, including all false, is written.
                MssqlCommun.AddParamToCommand(cmd, "SubdUniforme", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsSubdUniforme))
                ' Nominative subdivision flag, converted and typed like its two siblings.
                MssqlCommun.AddParamToCommand(cmd, "SubdNominative", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsSubdNominative))
                ' Specific subdivision flag. Its mask and level are bound a few lines below.
                MssqlCommun.AddParamToCommand(cmd, "SubdSpecifique", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsSubdSpecifique))
                ' The value goes to column SUBUNIFORMEMASQUE, whose name lacks the D that its two
                ' sibling mask columns have. The placeholder and the column must keep that
                ' spelling exactly as written in the SET text.
                MssqlCommun.AddParamToCommand(cmd, "SubUniformeMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubUniformeMasque))
                ' The nominative mask is HTML-encoded before binding, like the uniform and
                ' specific masks on the neighbouring lines.
                MssqlCommun.AddParamToCommand(cmd, "SubdNominativeMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubdNominativeMasque))
                ' The specific mask uses the same encoding, so any comparison against the stored
                ' mask must use the encoded form.
                MssqlCommun.AddParamToCommand(cmd, "SubdSpecifiqueMasque", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SubdSpecifiqueMasque))
                ' Subdivision levels are plain Int values with no bounds check here. A level of 0
                ' or a negative level is stored as given.
                MssqlCommun.AddParamToCommand(cmd, "SubdUniformeNiveau", SqlDbType.Int, .SubdUniformeNiveau)
                ' Nominative level, bound the same way as the uniform level.
                MssqlCommun.AddParamToCommand(cmd, "SubdNominativeNiveau", SqlDbType.Int, .SubdNominativeNiveau)
                ' Specific level, bound the same way as the other two levels.
                MssqlCommun.AddParamToCommand(cmd, "SubdSpecifiqueNiveau", SqlDbType.Int, .SubdSpecifiqueNiveau)
                ' The placeholder is spelled CalMoisDebutAnnneeF, with three n's, to match
                ' @CalMoisDebutAnnneeF in the SET text. The property holds the starting month of
                ' the financial year. No month range is enforced here, so 0 or 13 would be written
                ' unchanged.
                MssqlCommun.AddParamToCommand(cmd, "CalMoisDebutAnnneeF", SqlDbType.Int, .CalMoisDebutAnnneeFinanciere)
                ' Convert.ToInt16 throws OverflowException for values outside -32768..32767, which
                ' ends in the Catch and a rollback. The Int16 result is passed with a VarChar
                ' type. The same applies to the other three CalCalDat parameters and the two 365
                ' ones further down.
                MssqlCommun.AddParamToCommand(cmd, "CalCalculDatPhyASA", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatPhyASA))
                ' The parameter names use Calcul and Elc while the properties are named CalDat and
                ' Elect. The mapping is fixed only by these pairs, so renaming either side needs
                ' both the text and this call updated.
                MssqlCommun.AddParamToCommand(cmd, "CalCalculDatPhySAI", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatPhySAI))
                ' Electronic-record counterpart of the physical calculation value above, with the
                ' same Int16 conversion.
                MssqlCommun.AddParamToCommand(cmd, "CalCalculDatElcASA", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatElectASA))
                ' Last of the four CalCalDat conversions. Any one of them overflowing aborts the
                ' whole update.
                MssqlCommun.AddParamToCommand(cmd, "CalCalculDatElcSAI", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatElectSAI))
                ' The opening-date entry type is stored as encoded text, with no null-to-NULL
                ' branch. The stored value is whatever EncodeHTML returns for the property.
                MssqlCommun.AddParamToCommand(cmd, "CalTypeSaisieDateO", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieDateOuverture))
                ' Closing-date entry type, encoded the same way as the opening one.
                MssqlCommun.AddParamToCommand(cmd, "CalTypeSaisieDateF", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieDateFermeture))
                ' Financial-year entry type, encoded like the two date entry types.
                MssqlCommun.AddParamToCommand(cmd, "CalTypeSaisieAnneeF", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CalTypeSaisieAnneeFinanciere))
                ' The placeholder name DepMasquelocalisation has a lowercase l. It matches
                ' @DepMasquelocalisation in the text, not a differently cased variant.
                MssqlCommun.AddParamToCommand(cmd, "DepMasquelocalisation", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DepMasquelocalisation))
                ' The loan delay is bound as Int with no minimum enforced.
                MssqlCommun.AddParamToCommand(cmd, "DepDelaiEmprunt", SqlDbType.Int, .DepDelaiEmprunt)
                ' The container-number generation flag feeds GENERERNOCONTENANT. Its mask is bound
                ' a few lines below as encoded text.
                MssqlCommun.AddParamToCommand(cmd, "DepGenererNoContenant", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsDepGenererNoContenant))
                ' Feeds VALIDERLOCALISATION through the VarChar flag conversion.
                MssqlCommun.AddParamToCommand(cmd, "DepValiderLocalisation", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsDepValiderLocalisation))
                ' The segment count is bound as Int as given. The location mask on the nearby line
                ' is not checked against this count here.
                MssqlCommun.AddParamToCommand(cmd, "DepNbreSegments", SqlDbType.Int, .DepNbreSegments)
                ' The placeholder starts with a lowercase m to match @masqueSequence in the text.
                MssqlCommun.AddParamToCommand(cmd, "masqueSequence", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.MasqueSequence))
                ' The container number mask is encoded like the other mask settings.
                MssqlCommun.AddParamToCommand(cmd, "DepMasqueNoContenant", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DepMasqueNoContenant))

                ' A null or empty separator is stored as NULL, not as an empty string. The other
                ' optional text fields below use the same rule.
                If (String.IsNullOrEmpty(.SequenceSeparator)) Then
                    ' A null or empty separator sends DBNull.Value, so SEQUENCE_SEPARATOR becomes
                    ' NULL. The VarChar type is only the declared type of that null.
                    MssqlCommun.AddParamToCommand(cmd, "SequenceSeparator", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty separator is encoded. A single "&" therefore becomes a
                    ' five-character value in the column.
                    MssqlCommun.AddParamToCommand(cmd, "SequenceSeparator", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.SequenceSeparator))
                End If

                ' This must run before ModifieLe and ModifiePar are read on the next two lines.
                ' Those two parameters take whatever values this call leaves on the object.
                .ModifyDateModifUserProperties()
                ' ModifieLe is bound as DateTime and, by the order of the preceding call, reflects
                ' the moment this save ran rather than what the caller had set.
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                ' The user name written to MODIFIEPAR is HTML-encoded like the other text values.
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ModifiePar))
                ' IsManageContainer feeds MANAGECONTAINER as a Char flag. It sits among the audit
                ' fields here, although its SET entry is further down the text.
                MssqlCommun.AddParamToCommand(cmd, "Managecontainer", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsManageContainer))
                ' Unlike the other SECUR_ columns, which take Boolean flags, SECUR_ONCONVENTION
                ' receives encoded text from GenSecurOnConvention.
                MssqlCommun.AddParamToCommand(cmd, "GenSecurOnConvention", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.GenSecurOnConvention))
                ' The task model flag is declared VarChar, although flags bound just above use
                ' Char for the same conversion.
                MssqlCommun.AddParamToCommand(cmd, "ModelTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsModelTask))
                ' GenSecurOnState is passed without HTML encoding, as are LabelForFirstLevelTask
                ' and HideIMDFolderGM further down.
                MssqlCommun.AddParamToCommand(cmd, "GenSecurOnState", SqlDbType.VarChar, .GenSecurOnState)
                ' The column is named after adding tasks, but the value stored is
                ' CantAddTaskOnObjet as-is, with no inversion. Readers of ADDTASKONOBJET get the
                ' "cannot" flag.
                MssqlCommun.AddParamToCommand(cmd, "AddTaskOnObjet", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.CantAddTaskOnObjet))
                ' Automatic task locking flag, VarChar-typed like the other task flags in this
                ' group.
                MssqlCommun.AddParamToCommand(cmd, "AutoLockTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsAutoLockTask))
                ' Main-document validation flag for tasks.
                MssqlCommun.AddParamToCommand(cmd, "ValidMainDocTask", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsValidMainDocTask))
                ' The property is IsMustHaveOpenCloseDate. The placeholder keeps the lowercase h
                ' of @MusthaveOpenCloseDate as written in the text.
                MssqlCommun.AddParamToCommand(cmd, "MusthaveOpenCloseDate", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsMustHaveOpenCloseDate))
                ' The calendar number is text, not a number, and is encoded before binding. An
                ' empty value is not turned into NULL here.
                MssqlCommun.AddParamToCommand(cmd, "NoCalendrierConservation", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.NumeroCalendrier))
                ' The public body number is also stored as encoded text.
                MssqlCommun.AddParamToCommand(cmd, "NoOrganismePublic", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.NumeroOrganismePublic))
                ' The public body description is encoded. Its stored length includes any entity
                ' expansion.
                MssqlCommun.AddParamToCommand(cmd, "DescOrganismePublic", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DescriptionOrganismePublic))
                ' MaxObjSuppr and NbrObjSuppr on the next line are both BigInt values written as
                ' given. This method does not compare one with the other.
                MssqlCommun.AddParamToCommand(cmd, "MaxObjSuppr", SqlDbType.BigInt, .MaxObjSuppr)
                ' The running count is overwritten with whatever the object holds. Saving an
                ' object loaded earlier will put back that earlier count.
                MssqlCommun.AddParamToCommand(cmd, "NbrObjSuppr", SqlDbType.BigInt, .NbrObjSuppr)
                ' Level 1 title generation flag, independent of the general GENERERTITREPLAN flag.
                MssqlCommun.AddParamToCommand(cmd, "ClasGenererTitrePlanNiv1", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlanNiv1))
                ' Level 2 title generation flag.
                MssqlCommun.AddParamToCommand(cmd, "ClasGenererTitrePlanNiv2", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsClasGenererTitrePlanNiv2))
                ' Feeds AUTOBUILDSENDEMAIL as a VarChar flag.
                MssqlCommun.AddParamToCommand(cmd, "AutoBuildSendEmail", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsAutoBuildSendEmail))
                ' The three sequence-number activation flags, physical folder, GID folder and
                ' file, are each written independently.
                MssqlCommun.AddParamToCommand(cmd, "ActiverNoSeqDossierPhys", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqDossierPhysique))
                ' GID folder sequence flag.
                MssqlCommun.AddParamToCommand(cmd, "ActiverNoSeqDossierGID", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqDossierGID))
                ' File sequence flag.
                MssqlCommun.AddParamToCommand(cmd, "ActiverNoSeqFichier", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.IsActivationNoSeqFichier))
                ' The default label count is BigInt. No lower bound is applied, so 0 is stored as
                ' 0.
                MssqlCommun.AddParamToCommand(cmd, "NombreEtiquettesDefaut", SqlDbType.BigInt, .NombreEtiquettesDefaut)
                ' The property name has no Is prefix but it is still a Boolean sent through
                ' GetCharFromBoolean.
                MssqlCommun.AddParamToCommand(cmd, "ManualRuleOnObject", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.ManualRuleOnObject))
                ' Per-deposit information flag, declared Char.
                MssqlCommun.AddParamToCommand(cmd, "InformationsParDepot", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsInformationsParDepot))
                ' -1 is the sentinel for "no declassification value" and is saved as NULL. Every
                ' other number, including 0, is stored as given. The three _ELEC variants below
                ' follow the same rule.
                If .DeclasConfidentASA = -1 Then
                    ' Sends NULL for DECLAS_CONFIDENT_ASA. For example, -1 gives NULL, 0 gives 0
                    ' and -2 gives -2, because only the exact value -1 is treated as empty.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_asa", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' Any value other than -1 is bound as BigInt unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_asa", SqlDbType.BigInt, .DeclasConfidentASA)
                End If

                ' Same -1-to-NULL rule, applied to the AINA declassification value.
                If .DeclasConfidentAINA = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_aina", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-sentinel AINA value is stored as given.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_aina", SqlDbType.BigInt, .DeclasConfidentAINA)
                End If

                ' Same rule for the SAINA declassification value.
                If .DeclasConfidentSAINA = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_saina", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-sentinel SAINA value is stored as given.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_saina", SqlDbType.BigInt, .DeclasConfidentSAINA)
                End If

                ' Only this Boolean decides the branch. The encrypted text is computed fresh on
                ' each save and is not taken from the object.
                If .IsCspConv Then
                    ' The column never holds a plain flag. True stores the TripleDES-encrypted
                    ' text "1" and False stores NULL, so readers must test for NULL or decrypt,
                    ' not compare with a character.
                    MssqlCommun.AddParamToCommand(cmd, "Csp_conv", SqlDbType.VarChar, CryptoUtils.EncryptTripleDES("1"))
                Else
                    ' False leaves CSP_CONV empty, which is the only way this method marks the
                    ' feature as off.
                    MssqlCommun.AddParamToCommand(cmd, "Csp_conv", SqlDbType.VarChar, DBNull.Value)
                End If

                ' 0 means "none" and is saved as NULL rather than as id 0. The same rule is used
                ' for CspFormsID, the template ids, ConvIdGD and ConvIdCSP.
                If .CspInboxID = 0 Then
                    ' An inbox id of 0 clears CSP_INBOXID. Any other value, including a negative
                    ' one, is stored.
                    MssqlCommun.AddParamToCommand(cmd, "Csp_inboxid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero inbox id is bound as BigInt.
                    MssqlCommun.AddParamToCommand(cmd, "Csp_inboxid", SqlDbType.BigInt, .CspInboxID)
                End If

                ' A forms id of 0 is written as NULL, the same as the inbox id.
                If .CspFormsID = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "Csp_formsid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero forms id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "Csp_formsid", SqlDbType.BigInt, .CspFormsID)
                End If
                ' The property name IsManagePermissiveSecurity maps to column SECUR_PERMISSIVE,
                ' and its placeholder is lowercase.
                MssqlCommun.AddParamToCommand(cmd, "secur_permissive", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsManagePermissiveSecurity))
                ' Feeds HIDEDENIEDOBJECTS. Like secur_permissive, this flag uses a lowercase
                ' placeholder that must match the text exactly.
                MssqlCommun.AddParamToCommand(cmd, "hidedeniedobjects", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideDeniedObjects))

                'Génération auto n° de document
                MssqlCommun.AddParamToCommand(cmd, "autogenerateresolutionnumber", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AutoGenerateResolutionNumber))
                ' An empty static part is stored as NULL. A non-empty one is sent as Char and
                ' without HTML encoding, unlike most other text fields here.
                If String.IsNullOrEmpty(.ResolutionNumberStaticPart) Then
                    ' The NULL branch declares VarChar while the non-empty branch declares Char.
                    ' Only the declared type differs, and the column receives either NULL or the
                    ' text.
                    MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' The static part is bound raw. A value such as "A&B" is stored literally, not
                    ' as "A&amp;B".
                    MssqlCommun.AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.Char, .ResolutionNumberStaticPart)
                End If
                ' 0 characters means "not set" and is stored as NULL. Any other count is sent as
                ' BigInt.
                If .ResolutionNumberNbrCharacter = 0 Then
                    ' The declared type of this NULL is VarChar even though a real count is sent
                    ' as BigInt. For example, 0 gives NULL and 6 gives 6.
                    MssqlCommun.AddParamToCommand(cmd, "resolution_number_nb_character", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' Any non-zero count, including a negative one, is stored as given.
                    MssqlCommun.AddParamToCommand(cmd, "resolution_number_nb_character", SqlDbType.BigInt, .ResolutionNumberNbrCharacter)
                End If
                ' Decides whether the static part is placed before or after the generated number,
                ' stored as a Char flag.
                MssqlCommun.AddParamToCommand(cmd, "resolution_number_is_prefix", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ResolutionNumberStaticPartIsPrefix))
                ' Unlike the credit certificate counter further down, this next number is not
                ' raised when it is 0. A 0 is written as 0.
                MssqlCommun.AddParamToCommand(cmd, "resolution_number_next_number", SqlDbType.BigInt, .ResolutionNumberNextNumber)

                'page unique, prochain num OF
                MssqlCommun.AddParamToCommand(cmd, "nextnumpage_minutes", SqlDbType.BigInt, .NextNumPageMinutes)
                'Csp Language N°1
                MssqlCommun.AddParamToCommand(cmd, "csp_language_1", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CSP_Language_1))

                'Module Dossiers
                MssqlCommun.AddParamToCommand(cmd, "resolutionnumberproposedby", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ResolutionNumberProposedBy))
                ' The resolution wording is always encoded, with no empty-to-NULL branch, unlike
                ' the meta values further down.
                MssqlCommun.AddParamToCommand(cmd, "resolutionwording", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResolutionWording))
                ' The Module Dossiers flags here and below share the Char conversion through
                ' GetCharFromBoolean.
                MssqlCommun.AddParamToCommand(cmd, "starttimeandduration", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StartTimeAndDuration))
                ' Municipal council flag.
                MssqlCommun.AddParamToCommand(cmd, "municipalcouncil", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.MunicipalCouncil))
                ' Form content extraction flag.
                MssqlCommun.AddParamToCommand(cmd, "extractcontentform", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ExtractContentForm))
                ' The member list format is encoded text. An empty value is not turned into NULL.
                MssqlCommun.AddParamToCommand(cmd, "listmembersformat", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ListMembersFormat))
                ' A template id of 0 stands for no template and becomes NULL.
                If .TemplateMinutesID = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "templateminutesid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero minutes template id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "templateminutesid", SqlDbType.BigInt, .TemplateMinutesID)
                End If
                ' The resolution template follows the same 0-to-NULL rule.
                If .TemplateResolutionID = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "templateresolutionid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero resolution template id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "templateresolutionid", SqlDbType.BigInt, .TemplateResolutionID)
                End If
                ' The resolution-specific member list format is encoded separately from the
                ' general one.
                MssqlCommun.AddParamToCommand(cmd, "listmembersformatresolution", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ListMembersFormatResolution))
                ' The wording used in minutes is encoded.
                MssqlCommun.AddParamToCommand(cmd, "resolutionwordingminutes", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResolutionWordingMinutes))
                ' A schedule template id of 0 becomes NULL.
                If .TemplateScheduleId = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "templatescheduleid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero schedule template id is stored as BigInt.
                    MssqlCommun.AddParamToCommand(cmd, "templatescheduleid", SqlDbType.BigInt, .TemplateScheduleId)
                End If
                ' Nine style flags follow, bold, underline and italic for each of three element
                ' kinds: section, section with form, and other item. Each pair of property and
                ' placeholder must stay aligned.
                MssqlCommun.AddParamToCommand(cmd, "stylesectionbold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionBold))
                MssqlCommun.AddParamToCommand(cmd, "stylesectionunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionUnderline))
                MssqlCommun.AddParamToCommand(cmd, "stylesectionitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionItalic))
                ' Styles for sections that carry a form start here.
                MssqlCommun.AddParamToCommand(cmd, "stylesectionwithformbold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormBold))
                MssqlCommun.AddParamToCommand(cmd, "stylesectionwithformunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormUnderline))
                MssqlCommun.AddParamToCommand(cmd, "stylesectionwithformitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleSectionWithFormItalic))
                ' Styles for other items start here.
                MssqlCommun.AddParamToCommand(cmd, "styleotheritembold", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemBold))
                MssqlCommun.AddParamToCommand(cmd, "styleotheritemunderline", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemUnderline))
                MssqlCommun.AddParamToCommand(cmd, "styleotheritemitalic", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.StyleOtherItemItalic))
                ' Controls a line break before master sections, stored as a Char flag.
                MssqlCommun.AddParamToCommand(cmd, "newlinebeforemastersection", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.NewLineBeforeMasterSection))
                ' Electronic declassification values use the same -1 sentinel as the physical ones
                ' above.
                If .DeclasConfidentASA_ELEC = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_asa_elec", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-sentinel electronic ASA value is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_asa_elec", SqlDbType.BigInt, .DeclasConfidentASA_ELEC)
                End If

                ' The same -1-to-NULL rule applies to electronic AINA.
                If .DeclasConfidentAINA_ELEC = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_aina_elec", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-sentinel electronic AINA value is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_aina_elec", SqlDbType.BigInt, .DeclasConfidentAINA_ELEC)
                End If

                ' The same -1-to-NULL rule applies to electronic SAINA.
                If .DeclasConfidentSAINA_ELEC = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_saina_elec", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-sentinel electronic SAINA value is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "Declas_confident_saina_elec", SqlDbType.BigInt, .DeclasConfidentSAINA_ELEC)
                End If

                ' Subsection bookmark generation flag.
                MssqlCommun.AddParamToCommand(cmd, "generatesubsectionbookmark", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GenerateSubSectionBookmark))
                ' This home page flag is a Boolean, whereas HideIMDFolderGM further down is text.
                MssqlCommun.AddParamToCommand(cmd, "hideimdfolderhomepage", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideIMDFolderHomePage))
                ' Automatic lock on file modification.
                MssqlCommun.AddParamToCommand(cmd, "autolockmodifyfile", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AutoLockModifyFile))
                ' A diary template id of 0 is written as NULL.
                If .TemplateDiaryID = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "template_diaryid", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero diary template id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "template_diaryid", SqlDbType.BigInt, .TemplateDiaryID)
                End If
                ' The meta value fields from here on store NULL for an empty string, so readers
                ' see NULL rather than "".
                If String.IsNullOrEmpty(.TitleModelMetaCSP) Then
                    MssqlCommun.AddParamToCommand(cmd, "titlemodelmetacsp", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty title model is encoded before binding.
                    MssqlCommun.AddParamToCommand(cmd, "titlemodelmetacsp", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.TitleModelMetaCSP))
                End If
                ' The schedule meta value follows the same empty-to-NULL rule.
                If String.IsNullOrEmpty(.ScheduleMetaValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "schedulemetavalue", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty schedule meta value is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "schedulemetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ScheduleMetaValue))
                End If
                ' The diary meta value follows the same empty-to-NULL rule.
                If String.IsNullOrEmpty(.DiaryMetaValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "diarymetavalue", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty diary meta value is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "diarymetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.DiaryMetaValue))
                End If
                ' The resolution meta value follows the same empty-to-NULL rule.
                If String.IsNullOrEmpty(.ResoMetaValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "resometavalue", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty resolution meta value is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "resometavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ResoMetaValue))
                End If
                ' The minutes (PV) meta value follows the same empty-to-NULL rule.
                If String.IsNullOrEmpty(.PVMetaValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "pvmetavalue", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty minutes meta value is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "pvmetavalue", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.PVMetaValue))
                End If
                ' Line return flag for resolution comments.
                MssqlCommun.AddParamToCommand(cmd, "linereturncommentreso", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.LineReturnCommentReso))
                ' A convention id of 0 becomes NULL in CONVIDGD.
                If .ConvIdGD = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "convidgd", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero GD convention id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "convidgd", SqlDbType.BigInt, .ConvIdGD)
                End If
                ' An empty certificate code is stored as NULL.
                If String.IsNullOrEmpty(.CreditCertifCode) Then
                    MssqlCommun.AddParamToCommand(cmd, "creditcertif_code", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty certificate code is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "creditcertif_code", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CreditCertifCode))
                End If
                ' A next number of 0 is raised to 1 before saving, so the stored sequence always
                ' starts at 1 or higher. The new value is also written back into newParametres.
                If .CreditCertifNextNumber = 0 Then
                    ' The caller's object is changed here. If the update later fails and rolls
                    ' back, the object still holds 1 while the row keeps its old value.
                    .CreditCertifNextNumber = 1
                End If
                ' For example, an incoming 0 is written as 1 and an incoming 7 is written as 7.
                ' Negative numbers are not adjusted.
                MssqlCommun.AddParamToCommand(cmd, "creditcertif_next_number", SqlDbType.BigInt, .CreditCertifNextNumber)
                ' Csp Language N°2
                If String.IsNullOrEmpty(.CSP_Language_2) Then
                    ' An empty second CSP language is stored as NULL, whereas the first language
                    ' is always encoded without that check.
                    MssqlCommun.AddParamToCommand(cmd, "csp_language_2", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty second language is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "csp_language_2", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CSP_Language_2))
                End If
                ' This flag goes straight in as Bit, not through GetCharFromBoolean like the other
                ' flags.
                MssqlCommun.AddParamToCommand(cmd, "tasknumberactivate", SqlDbType.Bit, .TaskNumberActivate)
                ' The label is bound raw and unencoded, and it has no empty-to-NULL branch, so an
                ' empty string is stored as an empty string.
                MssqlCommun.AddParamToCommand(cmd, "labelforfirstleveltask", SqlDbType.VarChar, .LabelForFirstLevelTask)
                ' Empty certificate wording is stored as NULL.
                If String.IsNullOrEmpty(.CreditCertificateWording) Then
                    MssqlCommun.AddParamToCommand(cmd, "creditcertificate_wording", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' Non-empty certificate wording is encoded.
                    MssqlCommun.AddParamToCommand(cmd, "creditcertificate_wording", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.CreditCertificateWording))
                End If
                ' Fact sheet creation flag.
                MssqlCommun.AddParamToCommand(cmd, "createfactsheet", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CreateFactSheet))
                ' Folder bookmark flag for the PDF preview.
                MssqlCommun.AddParamToCommand(cmd, "pdfpreviewfolderbookmark", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PdfPreviewFolderBookmark))
                ' The task flags run from here through managenumericcopy, each a separate Char
                ' flag.
                MssqlCommun.AddParamToCommand(cmd, "securityontaskdates", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.SecurityOnTaskDates))
                ' Allows adding child tasks after the due date.
                MssqlCommun.AddParamToCommand(cmd, "addchildtaskafterduedate", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AddChildTaskAfterDueDate))
                ' Allows closing a task at any time.
                MssqlCommun.AddParamToCommand(cmd, "closetaskanytime", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CloseTaskAnytime))
                ' Numeric copy management flag.
                MssqlCommun.AddParamToCommand(cmd, "managenumericcopy", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ManageNumericCopy))
                ' HideIMDFolderGM is a string here, not a Boolean. An empty string gives NULL.
                If String.IsNullOrEmpty(.HideIMDFolderGM) Then
                    MssqlCommun.AddParamToCommand(cmd, "hideimdfoldergm", SqlDbType.VarChar, DBNull.Value)
                Else
                    ' A non-empty value is stored as written, without encoding.
                    MssqlCommun.AddParamToCommand(cmd, "hideimdfoldergm", SqlDbType.VarChar, .HideIMDFolderGM)
                End If
                ' Form preview flag.
                MssqlCommun.AddParamToCommand(cmd, "showformpreview", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ShowFormPreview))
                ' Principal points generation flag.
                MssqlCommun.AddParamToCommand(cmd, "generateprincipalpoints", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.GeneratePrincipalPoints))
                ' Predefined reply email text is encoded, and an empty value is kept as an empty
                ' string.
                MssqlCommun.AddParamToCommand(cmd, "reponsecourrielpredefini", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.ReponseCourrielPredefini))
                ' Predefined sent email text is encoded the same way.
                MssqlCommun.AddParamToCommand(cmd, "envoiecourrielpredefini", SqlDbType.VarChar, AntiXSSProtectionService.EncodeHTML(.EnvoieCourrielPredefini))
                ' File viewer activation flag. Its GC variant is bound separately a few lines
                ' below.
                MssqlCommun.AddParamToCommand(cmd, "activatefileviewer", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateFileViewer))
                ' Flag for validating the closing date against the open period.
                MssqlCommun.AddParamToCommand(cmd, "validateclosingdateopenperiod", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ValidateClosingDateOpenPeriod))
                ' A CSP convention id of 0 becomes NULL in CONVIDCSP.
                If .ConvIdCSP = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "convidcsp", SqlDbType.BigInt, DBNull.Value)
                Else
                    ' A non-zero CSP convention id is stored unchanged.
                    MssqlCommun.AddParamToCommand(cmd, "convidcsp", SqlDbType.BigInt, .ConvIdCSP)
                End If
                ' File viewer flag for the GC variant.
                MssqlCommun.AddParamToCommand(cmd, "activatefileviewergc", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateFileViewerGC))
                ' Enables metadata on task models.
                MssqlCommun.AddParamToCommand(cmd, "activatetaskmodelmetadata", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ActivateTaskModelMetadata))
                ' The maximum title length is BigInt, and 0 is stored as 0 rather than NULL.
                MssqlCommun.AddParamToCommand(cmd, "maxlengthtitledocphysique", SqlDbType.BigInt, .MaxLengthTitleDocPhysique)
                ' The four delegation rules are independent flags. The SET entry for rule 4 sits
                ' apart from rules 1 to 3 in the text, which works only because parameters are
                ' matched by name.
                MssqlCommun.AddParamToCommand(cmd, "regleDelegation1", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation1))
                MssqlCommun.AddParamToCommand(cmd, "regleDelegation2", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation2))
                MssqlCommun.AddParamToCommand(cmd, "regleDelegation3", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation3))
                ' Delegation rule 4, matched by name to its separated SET entry.
                MssqlCommun.AddParamToCommand(cmd, "regleDelegation4", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.RegleDelegation4))
                ' Disables adding files on tasks.
                MssqlCommun.AddParamToCommand(cmd, "disablefileaddontask", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.DisableFileAddOnTask))
                ' The property HideIMDFolderAlrotoIS feeds the parameter hideimdfoldersygedis and
                ' the column HIDE_IMDFOLDER_SYGEDIS. These are different names for one value.
                MssqlCommun.AddParamToCommand(cmd, "hideimdfoldersygedis", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.HideIMDFolderAlrotoIS))
                ' Sequence numbering by classification flag.
                MssqlCommun.AddParamToCommand(cmd, "opnosequenceclassification", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.OpNoSequenceClassification))
                ' Global sequence numbering flag. It is stored without any check against the
                ' classification flag.
                MssqlCommun.AddParamToCommand(cmd, "opnosequenceglobal", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.OpNoSequenceGlobal))
                ' The property is spelled CspInboxAfterNewFomSave, and the placeholder is
                ' cspinboxafternewformsave.
                MssqlCommun.AddParamToCommand(cmd, "cspinboxafternewformsave", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CspInboxAfterNewFomSave))
                ' Forces viewing before approval in CSP.
                MssqlCommun.AddParamToCommand(cmd, "cspforceviewingbeforeapproval", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CspForceViewingBeforeApproval))
                ' The signature settings flags run from here through affichagesignature2.
                MssqlCommun.AddParamToCommand(cmd, "signatureautomatique", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.SignatureAutomatique))
                ' Display date flag.
                MssqlCommun.AddParamToCommand(cmd, "afficherdate", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AfficherDate))
                ' Display name text flag.
                MssqlCommun.AddParamToCommand(cmd, "affichernomtexte", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AfficherNomTexte))
                ' Signature display flag 1.
                MssqlCommun.AddParamToCommand(cmd, "affichagesignature1", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AffichageSignature1))
                ' Signature display flag 2.
                MssqlCommun.AddParamToCommand(cmd, "affichagesignature2", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AffichageSignature2))
                ' Closes subtasks when the parent completes.
                MssqlCommun.AddParamToCommand(cmd, "closesubtasksoncomplete", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CloseSubTasksOnComplete))
                ' The SET text names this column in mixed case, CalCalDatObj365ASA, unlike the
                ' upper-case columns around it.
                MssqlCommun.AddParamToCommand(cmd, "CalCalDatObj365ASA", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatObj365ASA))
                ' The SAI variant uses the same conversion and binding as the ASA one.
                MssqlCommun.AddParamToCommand(cmd, "CalCalDatObj365SAI", SqlDbType.VarChar, Convert.ToInt16(.CalCalDatObj365SAI))
                ' Grant permissions flag for delegation.
                MssqlCommun.AddParamToCommand(cmd, "delegationgrantpermissions", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.DelegationGrantPermissions))
                ' Adds attachments in the merge preview.
                MssqlCommun.AddParamToCommand(cmd, "addattachmentsinmergepreview", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AddAttachmentsInMergePreview))
                ' Propagates permissive security.
                MssqlCommun.AddParamToCommand(cmd, "propagatepermissivesecurity", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.PropagatePermissiveSecurity))
                ' This is the last SET value. Its SET entry has no trailing comma because WHERE
                ' follows it.
                MssqlCommun.AddParamToCommand(cmd, "blockeditforminapproval", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.BlockEditFormInApproval))
                ' This value only selects the row through WHERE and is not itself updated.
                MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, .IdParametres)
                ' The single UPDATE carries every column at once, so a failure on any value leaves
                ' none of them changed once the rollback runs.
                cmd.ExecuteNonQuery()
                ' These keys are written only after the UPDATE has run and still inside the Try. A
                ' failure in any of them reaches the Catch, which also undoes the UPDATE when this
                ' method owns the transaction. The row count from ExecuteNonQuery is ignored, so
                ' the keys are written even when no row has IDPARAMETRES equal to IdParametres.
                Config.MettreAJourGroupeCle("Active Directory", "Synchro", MssqlCommun.GetCharFromBoolean(.IsSynchroWithAD), Session)
                ' Each key write gets the same Session the UPDATE used, so all of them pass
                ' through the session that this method commits or rolls back.
                Config.MettreAJourGroupeCle("Dossier GID", "Validate unit adm", MssqlCommun.GetCharFromBoolean(.IsValidateGIDUnitAdm), Session)
                ' Edit lock key, in group Verrou.
                Config.MettreAJourGroupeCle("Verrou", "Edition", MssqlCommun.GetCharFromBoolean(.IsVerrouEdition), Session)
                ' The workflow security flag is kept in configuration, not in PGDOC_PARAMETRES.
                Config.MettreAJourGroupeCle("Workflow", "Security", MssqlCommun.GetCharFromBoolean(.IsGenSecurOnWorkflow), Session)
                ' The photo thumbnail display key.
                Config.MettreAJourGroupeCle("Gestion", "Miniatures photos", MssqlCommun.GetCharFromBoolean(.AffichageMiniatures), Session)
                ' Real document date key.
                Config.MettreAJourGroupeCle("Document", "DateReelle", MssqlCommun.GetCharFromBoolean(.IsUpdateDateDocument), Session)
                ' MFA activation. The Remember and Expiration keys in the same group follow.
                Config.MettreAJourGroupeCle("MFA", "Activate", MssqlCommun.GetCharFromBoolean(.ActivateMFA), Session)
                ' MFA remember flag.
                Config.MettreAJourGroupeCle("MFA", "Remember", MssqlCommun.GetCharFromBoolean(.RememberMFA), Session)
                ' Unlike its neighbours, the expiration value is passed as-is rather than
                ' converted with GetCharFromBoolean.
                Config.MettreAJourGroupeCle("MFA", "Expiration", .ExpirationMFA, Session)
                ' The group and key strings are lookup keys and must match readers character for
                ' character, including the spelling "loging".
                Config.MettreAJourGroupeCle("AZUREAD", "Activate loging with AlroTo account", MssqlCommun.GetCharFromBoolean(.AzureADAlrotoAccountLogin), Session)
            End With

            ' Commit only when this method opened the transaction. Otherwise the update and the
            ' configuration keys stay pending in the caller's transaction until the caller ends
            ' it.
            If (transactionIsStartedHere = True) Then
                ' The commit comes after both the UPDATE and every configuration key write. Either
                ' all of them persist together or none do.
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Roll back only a transaction opened here. A caller's transaction is left open so the
            ' caller can decide, after receiving the DALException below.
            If (transactionIsStartedHere = True) Then
                ' The rollback runs before logging and before the DALException is thrown, so the
                ' rethrown error never leaves a transaction of this method's own open.
                Session.RollbackTransaction()
            End If
            ' The log entry and the message use the label 'MettreAJourParametres', not this
            ' method's name, so search the logs for that label.
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourParametres'", ex)
            ' The original message is appended to the formatted text and the exception is kept as
            ' InnerException, so callers can still reach the SQL error.
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourParametres") & ex.Message, ex)
        Finally
            ' cmd is Nothing only when the constructor has not run yet. Disposing here releases
            ' the command whether the update succeeded or failed.
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub
End Class
End Namespace
