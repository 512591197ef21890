' Builds one Parametres settings object by copying a single row of an OracleDataReader, column by
' column, and then adding settings fetched from a grouped key/value store through the session held
' by the base class. Columns are taken strictly by ordinal, 0 to 157, so the SELECT that feeds the
' reader decides the mapping and must keep exactly this column order; property names play no part
' in it. Each column gets a fixed conversion: Int64, Decimal or DateTime getters for numbers and
' dates, SetBooleanFromChar for flags, Convert.ToChar for one-letter codes, and text kept either
' encoded only or also HTML-decoded. The caller owns the reader and must have moved it onto a row
' before calling; nothing here advances or closes it.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Config
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Utilitaire
Imports Oracle.DataAccess.Client

Imports GALMEZA.AntiXSSProtection

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle

    Partial Public Class OracleParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

#Region "-------------Region Private-------------"
#Region "CreateParametresObjectFromDataReader"
        ''' <summary>
        ''' Creer objet Parametres
        ''' </summary>
        ''' <param name="objReader">Parametre de lecture donnees</param>
        ''' <returns>Objet Parametres</returns>
        Private Function CreateParametresObjectFromDataReader(ByRef objReader As OracleDataReader) As Parametres
            'Creation nouvel objet
            Dim objParametres As New Parametres
            ' The reader is passed ByRef but is only read, never reassigned, so the caller's
            ' reader stays positioned on the same row after this method returns.
            With objReader

                ' Parametres
                objParametres.IdParametres = .GetInt64(0) ''' (1: ID_PARAMETRES)
                ' Ordinals 0 and 1 are the only row columns read without an IsDBNull check, so the
                ' query must always return non-null values in those two positions for the object
                ' to be built.
                objParametres.IdConvention = .GetInt64(1) ''' (2: ID_CONVENTION)

                ' Param génération
                If Not .IsDBNull(2) Then objParametres.GenDureeConservation = .GetDecimal(2) ''' (3: GEN_DUREE_CONSERVATION)
                ' For every guarded column, a database null skips the assignment and leaves the
                ' property as the new Parametres object set it. To callers, a null column and an
                ' unset default therefore look the same. Flag text is passed through EncodeString
                ' before SetBooleanFromChar, so the boolean is decided from the encoded form of
                ' the stored character.
                If Not .IsDBNull(3) Then objParametres.IsGenAffichageDuVolume = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(3))) ''' (4: GEN_AFFICHAGE_VOLUME)

                ' Param classification
                If Not .IsDBNull(4) Then objParametres.ClasMasqueCodeClassification = BaseDAL.EncodeString(.GetString(4)) ''' (5: CLAS_MASQUE_CODE_CLASSIFICATION)
                ' Ordinals 5 to 8 are four independent classification flags. Each uses the same
                ' null-guarded flag recipe, and none of them depends on another.
                If Not .IsDBNull(5) Then objParametres.IsClasValidCodeAvecPlan = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(5))) ''' (6: CLAD_VALID_CODE_AVEC_PLAN)
                If Not .IsDBNull(6) Then objParametres.IsClasGenererTitrePlan = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(6))) ''' (7: CLAS_GEN_TITRE_PLAN)
                If Not .IsDBNull(7) Then objParametres.IsClasModifPeriodesConservation = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(7))) ''' (8: CLAS_MODIF_PERIODE_CONSERVAT)
                If Not .IsDBNull(8) Then objParametres.IsClasValidDureeAvecCalendrier = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(8))) ''' (9: CLAS_VALID_DUREE_AVEC_CALEND)

                ' Param sous-dossier
                If Not .IsDBNull(9) Then objParametres.IsSubdUniforme = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(9))) ''' (10: SSD_TYPE_SUBD_UNIFORME)
                ' The three subdivision kinds at ordinals 9 to 11 are read as separate flags.
                ' Nothing in this method stops more than one of them from being true at once.
                If Not .IsDBNull(10) Then objParametres.IsSubdNominative = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(10))) ''' (11: SSD_TYPE_SUBD_NOMINATIVE)
                If Not .IsDBNull(11) Then objParametres.IsSubdSpecifique = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(11))) ''' (12: SSD_TYPE_SUBD_SPECIFIQUE)
                ' Masks and free text pass through DecodeHTML after EncodeString, but not every
                ' text column does: ordinals 4, 19 to 22 and 125 are kept as read. A column added
                ' or moved here must keep the treatment its current line gives it.
                If Not .IsDBNull(12) Then objParametres.SubUniformeMasque = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(12))) ''' (13: SSD_SUBD_UNIFORME_MASQUE)
                ' The three masks at ordinals 12 to 14 line up with the three levels at ordinals
                ' 15 to 17 in the same order: uniforme, nominative, specifique.
                If Not .IsDBNull(13) Then objParametres.SubdNominativeMasque = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(13))) ''' (14: SSD_SUBD_NOMINATIVE_MASQUE)
                If Not .IsDBNull(14) Then objParametres.SubdSpecifiqueMasque = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(14))) ''' (15: SSD_SUBD_SPECIFIQUE_MASQUE)
                ' The levels are read as Decimal, so the Oracle column must hold a numeric type
                ' that GetDecimal accepts.
                If Not .IsDBNull(15) Then objParametres.SubdUniformeNiveau = .GetDecimal(15) ''' (16: SSD_SUBD_UNIFORME_NIVEAU)
                If Not .IsDBNull(16) Then objParametres.SubdNominativeNiveau = .GetDecimal(16) ''' (17: SSD_SUBD_NOMINATIVE_NIVEAU)
                If Not .IsDBNull(17) Then objParametres.SubdSpecifiqueNiveau = .GetDecimal(17) ''' (18: SSD_SUBD_SPECIFIQUE_NIVEAU)

                ' Param calcul dossier
                If Not .IsDBNull(18) Then objParametres.CalMoisDebutAnnneeFinanciere = .GetDecimal(18) ''' (19: CAL_MOIS_DEBUT_ANNEE_FINANCIERE)
                ' The four date-calculation codes at ordinals 19 to 22 stay as encoded text. Their
                ' Obj365 counterparts at ordinals 152 and 153 are handled differently from these
                ' and from each other.
                If Not .IsDBNull(19) Then objParametres.CalCalDatPhyASA = BaseDAL.EncodeString(.GetString(19)) ''' (20: CAL_CAL_DAT_PHY_ASA)
                If Not .IsDBNull(20) Then objParametres.CalCalDatPhySAI = BaseDAL.EncodeString(.GetString(20)) ''' (21: CAL_CAL_DAT_PHY_SAI)
                If Not .IsDBNull(21) Then objParametres.CalCalDatElectASA = BaseDAL.EncodeString(.GetString(21)) ''' (22: CAL_CAL_DAT_ELECT_ASA)
                If Not .IsDBNull(22) Then objParametres.CalCalDatElectSAI = BaseDAL.EncodeString(.GetString(22)) ''' (23: CAL_CAL_DAT_ELECT_SAI)
                ' Convert.ToChar succeeds only when the encoded text is exactly one character
                ' long. A stored value of length one gives that character; any other length throws
                ' FormatException. No Try surrounds it here, so the exception leaves this method
                ' and no object is returned. The same holds for ordinals 24, 25 and 40.
                If Not .IsDBNull(23) Then objParametres.CalTypeSaisieDateOuverture = Convert.ToChar((BaseDAL.EncodeString(.GetString(23)))) ''' (24: CAL_TYPE_SAISIE_DATE_OUVERTURE)
                If Not .IsDBNull(24) Then objParametres.CalTypeSaisieDateFermeture = Convert.ToChar(BaseDAL.EncodeString(.GetString(24))) ''' (25: CAL_TYPE_SAISIE_DATE_FERMETURE)
                If Not .IsDBNull(25) Then objParametres.CalTypeSaisieAnneeFinanciere = Convert.ToChar(BaseDAL.EncodeString(.GetString(25))) ''' (26: CAL_TYPE_SAISIE_ANNEE_FINANCIERE)

                ' Param emprunt
                If Not .IsDBNull(26) Then objParametres.DepMasquelocalisation = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(26))) ''' (27: DEP_MASQUE_LOCALISATION)
                ' Ordinals 26 to 31 form the loan (emprunt) group. Its container-number mask comes
                ' later, at ordinal 36, so grouping in the code does not match column order.
                If Not .IsDBNull(27) Then objParametres.DepDelaiEmprunt = .GetDecimal(27) ''' (28: DEP_DELAI_EMPRUNT)
                If Not .IsDBNull(28) Then objParametres.IsDepGenererNoContenant = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(28))) ''' (29: DEP_GEN_NO_CONTENANT)
                If Not .IsDBNull(29) Then objParametres.IsDepValiderLocalisation = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(29))) ''' (30: DEP_VALID_LOCALISATION)
                ' The segment count is kept as Decimal, not as an integer, because it comes from
                ' GetDecimal on ordinal 30.
                If Not .IsDBNull(30) Then objParametres.DepNbreSegments = .GetDecimal(30) ''' (31: DEP_NBRE_SEGMENTS)
                If Not .IsDBNull(31) Then objParametres.MasqueSequence = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(31))) ''' (32: MASQUE_SEQUENCE)

                ' GEDEntite (DB columns: 4)
                If Not .IsDBNull(32) Then objParametres.CreerLe = .GetDateTime(32) ''' (33: PMT_CDT_LE)
                ' Ordinals 32 to 35 are audit values. Creation and modification times use
                ' GetDateTime, and the user text is HTML-decoded after encoding.
                If Not .IsDBNull(33) Then objParametres.CreerPar = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(33))) ''' (34: PMT_CDT_PAR)
                If Not .IsDBNull(34) Then objParametres.ModifieLe = .GetDateTime(34) ''' (35: PMT_MDF_LE)
                If Not .IsDBNull(35) Then objParametres.ModifiePar = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(35))) ''' (36: PMT_MDF_PAR)

                ' Param emprunt
                If Not .IsDBNull(36) Then objParametres.DepMasqueNoContenant = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(36))) ''' (37: DEP_MASQUE_NO_CONTENANT)

                ' Param globaux (DB columns: 3)
                If Not .IsDBNull(37) Then objParametres.IsGenSecurOnUniteAdm = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(37))) ''' (38: GEN_SECURITE_SUR_UNITE_ADM)
                ' Ordinals 37 to 39 are global security switches. Each is read on its own, and
                ' none of them is combined with the others in this method.
                If Not .IsDBNull(38) Then objParametres.IsGenSecurOnObject = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(38))) ''' (39: GEN_SECURITE_SUR_OBJET)
                If Not .IsDBNull(39) Then objParametres.IsGenSecurWithConfidentiality = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(39))) ''' (40: GEN_SECURITE_CONFIDENTIALITE)

                'Separateur séquence
                If Not .IsDBNull(40) Then objParametres.SequenceSeparator = Convert.ToChar(BaseDAL.EncodeString(.GetString(40))) ''' (41: DEP_SEPARATEUR_SEQUENCE)

                'Gestion des contenants
                If Not .IsDBNull(41) Then objParametres.IsManageContainer = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(41))) ''' (42: IS_MANAGE_CONTAINER)

                ' Param tache '30088
                If Not .IsDBNull(42) Then objParametres.GenSecurOnConvention = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(42)))
                ' Ordinals 42 and 44 are kept as decoded text, not as flags, even though they sit
                ' among task flags at 43 and 45 to 48.
                If Not .IsDBNull(43) Then objParametres.IsModelTask = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(43))) ''' (44: GEN_SECURITE_SUR_MODELE_TACHE)
                If Not .IsDBNull(44) Then objParametres.GenSecurOnState = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(44))) ''' (45: GEN_SECURITE_SUR_ETAT)
                ' Ordinals 45 to 48 are task-behaviour flags that use the usual guarded
                ' conversion. A null leaves each one at its initial value.
                If Not .IsDBNull(45) Then objParametres.CantAddTaskOnObjet = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(45))) ''' (46: GEN_NO_AJOUT_TACHE_SUR_OBJET)
                If Not .IsDBNull(46) Then objParametres.IsAutoLockTask = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(46))) ''' (47: GEN_AUTO_VERROUILLER_TACHE)
                If Not .IsDBNull(47) Then objParametres.IsValidMainDocTask = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(47))) ''' (48: GEN_VALID_DOC_PRIN_TACHE)
                If Not .IsDBNull(48) Then objParametres.IsMustHaveOpenCloseDate = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(48))) ''' (49: GEN_AVOIR_DATE_OUV_FERM_TACHE)
                'Calendrier pour les parametres
                If Not .IsDBNull(49) Then objParametres.NumeroCalendrier = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(49))) ''' (50: CAL_NUMERO_CALENDRIER)
                'OrganismePublic
                If Not .IsDBNull(50) Then objParametres.NumeroOrganismePublic = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(50))) ''' (51: ORG_NUMERO_PUBLIC)
                ' Ordinals 50 and 51 carry the public body's number and description as decoded
                ' text.
                If Not .IsDBNull(51) Then objParametres.DescriptionOrganismePublic = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(51))) ''' (52: ORG_DESCRIPTION_PUBLIC)
                ' The maximum and current deletion counts at ordinals 52 and 53 are read
                ' separately as Decimal. No limit check between them happens here.
                If Not .IsDBNull(52) Then objParametres.MaxObjSuppr = .GetDecimal(52) ''' (53: PRO_MAX_OBJ_SUPPR)
                If Not .IsDBNull(53) Then objParametres.NbrObjSuppr = .GetDecimal(53) ''' (54: PRO_NBR_OBJ_SUPPR)

                ' The level 1 and level 2 title flags at ordinals 54 and 55 are separate from the
                ' general title flag read at ordinal 6.
                If Not .IsDBNull(54) Then objParametres.IsClasGenererTitrePlanNiv1 = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(54))) ''' (54: IS_GENERATE_TITLE_LEVEL_1)
                If Not .IsDBNull(55) Then objParametres.IsClasGenererTitrePlanNiv2 = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(55))) ''' (55: IS_GENERATE_TITLE_LEVEL_2)

                'besoin 26884
                If Not .IsDBNull(56) Then objParametres.IsAutoBuildSendEmail = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(56))) ''' (56: OP_BUILD_DERNIERE_VERS_AVANT_ENV_COURRIEL)

                'Besoin 27379 No de sequence
                If Not .IsDBNull(57) Then objParametres.IsActivationNoSeqDossierPhysique = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(57))) ''' (57: ACTIVATION_NO_SEQ_DOS_PHYSIQUE)
                ' Ordinals 57 to 59 switch sequence numbering on for three kinds of objects
                ' independently. One flag does not imply another.
                If Not .IsDBNull(58) Then objParametres.IsActivationNoSeqDossierGID = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(58))) ''' (58: ACTIVATION_NO_SEQ_DOS_GID)
                If Not .IsDBNull(59) Then objParametres.IsActivationNoSeqFichier = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(59))) ''' (59: ACTIVATION_NO_SEQ_FICHIER)

                'besoin 27587
                If Not .IsDBNull(60) Then objParametres.NombreEtiquettesDefaut = .GetDecimal(60) ''' (60: NBRE_ETIQUETTES_DEFAUT)

                'Besoin 31516
                If Not .IsDBNull(61) Then objParametres.ManualRuleOnObject = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(61))) ''' (61: GEN_ACTIVATION_REGLES_MANUEL_SUR_OBJET)
                'Besoin 31574
                If Not .IsDBNull(62) Then objParametres.IsInformationsParDepot = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(62))) ''' (62: EST_INFORMATIONS_PAR_DEPOT)
                ' Ordinals 63 to 65 are read as Int64, not Decimal. Their electronic counterparts
                ' are at ordinals 99 to 101.
                If Not .IsDBNull(63) Then objParametres.DeclasConfidentASA = .GetInt64(63) ''' (63: DECLAS_CONFIDENT_ASA)
                If Not .IsDBNull(64) Then objParametres.DeclasConfidentAINA = .GetInt64(64) ''' (64: DECLAS_CONFIDENT_AINA)
                If Not .IsDBNull(65) Then objParametres.DeclasConfidentSAINA = .GetInt64(65) ''' (65: DECLAS_CONFIDENT_SAINA)


                'Besoin 33358 Conv CSP
                If Not .IsDBNull(66) Then
                    ' The Try covers only the decryption and the comparison. A failure there is
                    ' swallowed, so the remaining columns from ordinal 67 onward are still read
                    ' and the object is still returned.
                    Try
                        ' The column holds encrypted text. CryptoUtils.DecryptTripleDES is applied
                        ' to its encoded form, and only the decrypted result is checked.
                        Dim strCspConv As String = CryptoUtils.DecryptTripleDES(BaseDAL.EncodeString(.GetString(66)))

                        ' Only a decrypted value of exactly "1" turns the flag on. Any other
                        ' value, a null column, or an exception during decryption leaves IsCspConv
                        ' as the new object set it.
                        If strCspConv = "1" Then
                            objParametres.IsCspConv = True
                        End If
                    Catch ex As Exception
                        'Si le mot de passe n'est pas généré, c'est que le paramètre est invalide.
                    End Try
                End If
                ' Ordinals 67 and 68 hold two CSP identifiers read as Int64.
                If Not .IsDBNull(67) Then objParametres.CspInboxID = .GetInt64(67)
                If Not .IsDBNull(68) Then objParametres.CspFormsID = .GetInt64(68)
                If Not .IsDBNull(69) Then objParametres.IsManagePermissiveSecurity = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(69))) ''' (69: GEN_ACTIVATION_SECURITE_PERMISSIVE)
                ' Ordinals 69 and 70 are permissive-security and hide-denied flags. They are read
                ' independently, even though both concern access display.
                If Not .IsDBNull(70) Then objParametres.HideDeniedObjects = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(70))) ''' (70: CACHER_OBJ_ACCES_REFUSE)
                'BESOIN 33970
                If Not .IsDBNull(71) Then objParametres.AutoGenerateResolutionNumber = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(71))) ''' (71: AUTO_GENERATE_RESOLUTION_NUMBER)
                ' The static part of the resolution number (72), its character count (73), the
                ' prefix flag (74) and the next number (75) are read as separate values. How they
                ' combine is not decided here.
                If Not .IsDBNull(72) Then objParametres.ResolutionNumberStaticPart = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(72))) ''' (72: RESO_NUMBER_STATIC_PART)
                If Not .IsDBNull(73) Then objParametres.ResolutionNumberNbrCharacter = .GetInt64(73) ''' (73: RESO_NUMBER_NBR_CHAR)
                If Not .IsDBNull(74) Then objParametres.ResolutionNumberStaticPartIsPrefix = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(74))) ''' (74: RESO_STATIC_PART_IS_PREFIX)
                If Not .IsDBNull(75) Then objParametres.ResolutionNumberNextNumber = .GetInt64(75) ''' (75: RESO_NUMBER_NEXT_NUMBER)
                ' Ordinal 77, read just below into CSP_Language_1, is needed later together with
                ' ordinal 115 to work out IsBilingualCouncil. It must therefore be assigned before
                ' that check.
                If Not .IsDBNull(76) Then objParametres.NextNumPageMinutes = .GetInt64(76)
                If Not .IsDBNull(77) Then objParametres.CSP_Language_1 = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(77)))
                ' Ordinals 78 to 82 mix one flag-type resolution setting with text and other
                ' flags. Each follows the conversion shown on its own line.
                If Not .IsDBNull(78) Then objParametres.ResolutionNumberProposedBy = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(78))) ''' (78: RESOLUTION_NUMBER_PROPOSED_BY)
                If Not .IsDBNull(79) Then objParametres.ResolutionWording = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(79))) ''' (79: RESOLUTION_WORDING)
                If Not .IsDBNull(80) Then objParametres.StartTimeAndDuration = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(80))) ''' (80: START_TIME_AND_DURATION)
                If Not .IsDBNull(81) Then objParametres.MunicipalCouncil = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(81))) ''' (81: MUNICIPAL_COUNCIL)
                If Not .IsDBNull(82) Then objParametres.ExtractContentForm = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(82))) ''' (82: EXTRACT_CONTENT_FORM)
                If Not .IsDBNull(83) Then objParametres.ListMembersFormat = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(83))) ''' (83: LIST_MEMBERS_FORMAT)
                ' Template identifiers at ordinals 84, 85 and 88 are Int64 values, and a null
                ' leaves the identifier at its initial value.
                If Not .IsDBNull(84) Then objParametres.TemplateMinutesID = .GetInt64(84) ''' (84: TEMPLATE_MINUTES_ID)
                If Not .IsDBNull(85) Then objParametres.TemplateResolutionID = .GetInt64(85) ''' (85: TEMPLATE_RESOLUTION_ID)
                If Not .IsDBNull(86) Then objParametres.ListMembersFormatResolution = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(86))) ''' (86: LIST_MEMBER_FORMAT_RESOLUTION)
                If Not .IsDBNull(87) Then objParametres.ResolutionWordingMinutes = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(87)))
                If Not .IsDBNull(88) Then objParametres.TemplateScheduleId = .GetInt64(88) ''' (88: TEMPLATE_SCHEDULE_ID)
                ' Ordinals 89 to 97 are nine style flags in three groups of bold, underline and
                ' italic: for sections, sections with a form, and other items, in that order.
                If Not .IsDBNull(89) Then objParametres.StyleSectionBold = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(89))) ''' (89: STYLE_SECTION_BOLD)
                If Not .IsDBNull(90) Then objParametres.StyleSectionUnderline = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(90))) ''' (90: STYLE_SECTION_UNDERLINE)
                If Not .IsDBNull(91) Then objParametres.StyleSectionItalic = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(91))) ''' (91: STYLE_SECTION_ITALIC)
                If Not .IsDBNull(92) Then objParametres.StyleSectionWithFormBold = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(92))) ''' (92: STYLE_SECTION_WITH_FORM_BOLD)
                If Not .IsDBNull(93) Then objParametres.StyleSectionWithFormUnderline = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(93))) ''' (93: STYLE_SECTION_WITH_FORM_UNDERLINE)
                If Not .IsDBNull(94) Then objParametres.StyleSectionWithFormItalic = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(94))) ''' (94: STYLE_SECTION_WITH_FORM_ITALIC)
                If Not .IsDBNull(95) Then objParametres.StyleOtherItemBold = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(95))) ''' (95: STYLE_OTHER_ITEM_BOLD)
                If Not .IsDBNull(96) Then objParametres.StyleOtherItemUnderline = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(96))) ''' (96: STYLE_OTHER_ITEM_UNDERLINE)
                If Not .IsDBNull(97) Then objParametres.StyleOtherItemItalic = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(97))) ''' (97: STYLE_OTHER_ITEM_ITALIC)
                ' The master-section line break at ordinal 98 is a separate flag that follows the
                ' style triples.
                If Not .IsDBNull(98) Then objParametres.NewLineBeforeMasterSection = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(98))) ''' (98: NEW_LINE_BEFORE_MASTER_SECTION)
                'Besoin 33358 DATE VALIDATION
                If Not .IsDBNull(99) Then objParametres.DeclasConfidentASA_ELEC = .GetInt64(99) ''' (99: DECLAS_CONFIDENT_ASA_ELEC)
                ' Ordinals 99 to 101 mirror ordinals 63 to 65 for electronic items, with the same
                ' Int64 reading.
                If Not .IsDBNull(100) Then objParametres.DeclasConfidentAINA_ELEC = .GetInt64(100) ''' (100: DECLAS_CONFIDENT_AINA_ELEC)
                If Not .IsDBNull(101) Then objParametres.DeclasConfidentSAINA_ELEC = .GetInt64(101) ''' (101: DECLAS_CONFIDENT_SAINA_ELEC)
                ' Ordinals 102 to 104 are independent flags. Ordinal 103 is the home-page hide
                ' flag that the HideIMDFolderGM line later refers to.
                If Not .IsDBNull(102) Then objParametres.GenerateSubSectionBookmark = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(102))) ''' (102: GENERATE_SUB_SECTION_BOOKMARK)
                If Not .IsDBNull(103) Then objParametres.HideIMDFolderHomePage = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(103))) ''' (103: HIDE_IMD_FOLDER_HOME_PAGE)
                If Not .IsDBNull(104) Then objParametres.AutoLockModifyFile = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(104))) ''' (104: AUTO_LOCK_MODIFY_FILE)
                ' The diary template identifier at ordinal 105 joins the other template
                ' identifiers read as Int64.
                If Not .IsDBNull(105) Then objParametres.TemplateDiaryID = .GetInt64(105) ''' (105: TEMPLATE_DIARY_ID)
                'BESOIN 34741 Metadata dans le modele de document
                If Not .IsDBNull(106) Then
                    objParametres.TitleModelMetaCSP = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(106))) ''' (106: TITLE_MODEL_META_CSP)
                Else
                    ' Ordinals 106 to 110 are the only columns whose null branch assigns a value,
                    ' namely String.Empty. After this method these five metadata properties are
                    ' never left at their initial value and are never Nothing.
                    objParametres.TitleModelMetaCSP = String.Empty
                End If
                If Not .IsDBNull(107) Then
                    objParametres.ScheduleMetaValue = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(107))) ''' (107: SCHEDULE_META_VALUE)
                Else
                    objParametres.ScheduleMetaValue = String.Empty
                End If
                If Not .IsDBNull(108) Then
                    objParametres.DiaryMetaValue = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(108))) ''' (108: DIARY_META_VALUE)
                Else
                    objParametres.DiaryMetaValue = String.Empty
                End If
                If Not .IsDBNull(109) Then
                    objParametres.ResoMetaValue = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(109))) ''' (109: RESO_META_VALUE)
                Else
                    objParametres.ResoMetaValue = String.Empty
                End If
                If Not .IsDBNull(110) Then
                    objParametres.PVMetaValue = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(110))) ''' (110: PV_META_VALUE)
                Else
                    objParametres.PVMetaValue = String.Empty
                End If
                ' Ordinal 111 is a flag read with the usual guard.
                If Not .IsDBNull(111) Then objParametres.LineReturnCommentReso = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(111))) ''' (111: LINE_RETURN_COMMMENT_RESO)
                ' Ordinal 112 is an identifier read as Int64.
                If Not .IsDBNull(112) Then objParametres.ConvIdGD = .GetInt64(112) '' (112: CONV_ID_GD)

                ' The credit certificate code at ordinal 113 is decoded text, and its next number
                ' at ordinal 114 is Decimal, not Int64.
                If Not .IsDBNull(113) Then objParametres.CreditCertifCode = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(113))) ''' (113: CREDIT_CERTIF_CODE)
                If Not .IsDBNull(114) Then objParametres.CreditCertifNextNumber = .GetDecimal(114) ''' (114: CREDIT_CERTIF_NEXT_NUM)

                If Not .IsDBNull(115) Then objParametres.CSP_Language_2 = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(115))) ''' (115: CSP_LANGUAGE_2)
                ' The council counts as bilingual only when both languages are non-empty and
                ' differ. For example, ordinal 77 = "A" and ordinal 115 = "B" sets the flag; "A"
                ' and "A", or one missing, leaves it as the new object set it. The check must stay
                ' after both language reads.
                If Not String.IsNullOrEmpty(objParametres.CSP_Language_2) AndAlso Not String.IsNullOrEmpty(objParametres.CSP_Language_1) AndAlso Not objParametres.CSP_Language_1 = objParametres.CSP_Language_2 Then
                    objParametres.IsBilingualCouncil = True
                End If

                ' Ordinals 116 to 124 are task and document flags. The labels and wordings at 117
                ' and 118 are decoded text rather than flags.
                If Not .IsDBNull(116) Then objParametres.TaskNumberActivate = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(116))) '' (116: TASK_NUMBER_ACTIVATE)
                If Not .IsDBNull(117) Then objParametres.LabelForFirstLevelTask = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(117))) ''' (117: LABEL_FOR_FIRST_LEVEL_TASK)
                If Not .IsDBNull(118) Then objParametres.CreditCertificateWording = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(118))) ''' (118: CREDIT_CERTIFICATE_WORDING)

                If Not .IsDBNull(119) Then objParametres.CreateFactSheet = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(119))) '' (119: CREATE_FACT_SHEET)
                If Not .IsDBNull(120) Then objParametres.PdfPreviewFolderBookmark = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(120))) '' (120: PDF_PREVIEW_FOLDER_BOOKMARK)
                ' The trailing remark gives a query position of 122 while the reader ordinal is
                ' 121. The mapping always follows the ordinal passed to the reader.
                If Not .IsDBNull(121) Then objParametres.SecurityOnTaskDates = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(121))) ''' position 122 in the query
                If Not .IsDBNull(122) Then objParametres.AddChildTaskAfterDueDate = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(122))) '''(122: ADD_CHILD_TASK_AFTER_DUE_DATE)
                If Not .IsDBNull(123) Then objParametres.CloseTaskAnytime = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(123))) '''(123: CLOSE_TASK_ANYTIME)
                If Not .IsDBNull(124) Then objParametres.ManageNumericCopy = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(124))) '''(124: MANAGE_NUMERIC_COPY)
                ' HideIMDFolderGM keeps the encoded text as it is. It is not passed through
                ' SetBooleanFromChar like HideIMDFolderHomePage at ordinal 103 and
                ' HideIMDFolderAlrotoIS at ordinal 140.
                If Not .IsDBNull(125) Then objParametres.HideIMDFolderGM = BaseDAL.EncodeString(.GetString(125)) '''(125: HIDE_IMD_FOLDER_GM)
                ' Ordinals 126 and 127 are preview and principal-points flags.
                If Not .IsDBNull(126) Then objParametres.ShowFormPreview = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(126))) '''(126: SHOW_FORM_PREVIEW)
                If Not .IsDBNull(127) Then objParametres.GeneratePrincipalPoints = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(127))) '''(127: GENERATE_PRINCIPAL_POINTS)
                ' The two predefined e-mail texts at ordinals 128 and 129 are HTML-decoded after
                ' encoding.
                If Not .IsDBNull(128) Then objParametres.ReponseCourrielPredefini = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(128))) '''(128: REPONSE_COURRIEL_PREDEFINI)
                If Not .IsDBNull(129) Then objParametres.EnvoieCourrielPredefini = AntiXSSProtectionService.DecodeHTML(BaseDAL.EncodeString(.GetString(129))) '''(129: ENVOIE_COURRIEL_PREDEFINI)
                ' The file viewer has two switches: ordinal 130 and, separately, ordinal 133.
                ' Ordinal 132 between them is an Int64 identifier.
                If Not .IsDBNull(130) Then objParametres.ActivateFileViewer = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(130))) '''(130: OP_ACTIVATE_FILE_VIEWER)
                If Not .IsDBNull(131) Then objParametres.ValidateClosingDateOpenPeriod = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(131))) '''(131: VALIDATE_CLOSING_DATE_OPEN_PERIOD)
                If Not .IsDBNull(132) Then objParametres.ConvIdCSP = .GetInt64(132) '' (132: CONV_ID_CSP)
                If Not .IsDBNull(133) Then objParametres.ActivateFileViewerGC = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(133))) '''(133: OP_ACTIVATE_FILE_VIEWER_GC)
                If Not .IsDBNull(134) Then objParametres.ActivateTaskModelMetadata = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(134))) '''(134: ACTIVATE_TASK_MODEL_METADATA)
                ' The maximum title length at ordinal 135 is read as Decimal.
                If Not .IsDBNull(135) Then objParametres.MaxLengthTitleDocPhysique = .GetDecimal(135)
                ' Delegation rules 1 to 3 are at ordinals 136 to 138. Rule 4 is further down, at
                ' ordinal 145, so the four rules are not contiguous in the row.
                If Not .IsDBNull(136) Then objParametres.RegleDelegation1 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(136))) '''(136: IS_GRANTING_USER_SECURITY_RULE_1_ACTIVE)
                If Not .IsDBNull(137) Then objParametres.RegleDelegation2 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(137))) '''(137: IS_GRANTING_USER_SECURITY_RULE_2_ACTIVE)
                If Not .IsDBNull(138) Then objParametres.RegleDelegation3 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(138))) '''(138: IS_GRANTING_USER_SECURITY_RULE_3_ACTIVE)
                If Not .IsDBNull(139) Then objParametres.DisableFileAddOnTask = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(139))) '''(139: DISABLE_FILE_ADD_ON_TASK)
                ' Ordinal 140 is the flag-converted hide setting mentioned alongside
                ' HideIMDFolderGM.
                If Not .IsDBNull(140) Then objParametres.HideIMDFolderAlrotoIS = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(140))) '''(140: HIDE_IMD_FOLDER_IS)
                'Besoin 37975 
                If Not .IsDBNull(141) Then objParametres.OpNoSequenceClassification = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(141))) ''' (141: GENER_NO_SEQ_CLASSIFICATION)
                ' Ordinals 141 and 142 switch classification and global sequence numbering
                ' independently.
                If Not .IsDBNull(142) Then objParametres.OpNoSequenceGlobal = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(142))) ''' (142: GENER_NO_SEQ_GLOBAL)

                ' Ordinals 143 and 144 are two CSP approval-flow flags read with the usual guard.
                If Not .IsDBNull(143) Then objParametres.CspInboxAfterNewFomSave = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(143))) '''(143: CSP_INBOX_AFTER_NEW_FOM_SAVE)
                If Not .IsDBNull(144) Then objParametres.CspForceViewingBeforeApproval = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(144))) '''(144: CSP_FORCE_VIEWING_BEFORE_APPROVAL)
                If Not .IsDBNull(145) Then objParametres.RegleDelegation4 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(145))) '''(145: IS_GRANTING_USER_SECURITY_RULE_4_ACTIVE)
                ' Ordinals 146 to 150 control automatic signature and what a signature shows. Each
                ' is a separate flag.
                If Not .IsDBNull(146) Then objParametres.SignatureAutomatique = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(146))) '''(146: SIGNATURE_AUTOMATIQUE)
                If Not .IsDBNull(147) Then objParametres.AfficherDate = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(147))) ''' (147: AFFICHER_DATE)
                If Not .IsDBNull(148) Then objParametres.AfficherNomTexte = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(148))) ''' (148: AFFICHER_NOMTEXTE)
                If Not .IsDBNull(149) Then objParametres.AffichageSignature1 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(149))) '''(149: AFFICHAGE_SIGNATURE1)
                If Not .IsDBNull(150) Then objParametres.AffichageSignature2 = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(150))) '''(150: AFFICHAGE_SIGNATURE2)
                ' Ordinal 151 closes subtasks on completion when its flag converts to true.
                If Not .IsDBNull(151) Then objParametres.CloseSubTasksOnComplete = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(151))) '''(151: CLOSE_SUBTASKS_ON_COMPLETE)

                ' The encoded text is converted with CType to ParametresDateValidationTypes. Text
                ' that this conversion cannot handle throws out of the method, because no Try
                ' surrounds it.
                If Not .IsDBNull(152) Then objParametres.CalCalDatObj365ASA = CType((BaseDAL.EncodeString(.GetString(152))), ParametresDateValidationTypes) ''' (152: CAL_CAL_DAT_OBJ365_ASA)
                ' Unlike ordinal 152, ordinal 153 is assigned as encoded text with no conversion
                ' to ParametresDateValidationTypes.
                If Not .IsDBNull(153) Then objParametres.CalCalDatObj365SAI = (BaseDAL.EncodeString(.GetString(153)))  ''' (153: CAL_CAL_DAT_OBJ365_SAI)
                ' Ordinals 154 to 157 are the last row columns. Anything added after ordinal 157
                ' in the query must be read here at its matching ordinal.
                If Not .IsDBNull(154) Then objParametres.DelegationGrantPermissions = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(154))) '''(154: DELEGATION_GRANT_PERMISSIONS)
                If Not .IsDBNull(155) Then objParametres.AddAttachmentsInMergePreview = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(155))) '''(155: ADD_ATTACHMENTS_IN_MERGE_PREVIEW)
                'PTS 52368
                If Not .IsDBNull(156) Then objParametres.PropagatePermissiveSecurity = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(156))) '''(156: PROPAGATE_PERMISSIVE_SECURITY)

                If Not .IsDBNull(157) Then objParametres.BlockEditFormInApproval = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(157))) ''' PTS 53549

                ' These ten settings come from the grouped key/value store through
                ' MyBase.Session, not from the reader, and the lookups run on every call of this
                ' method. The group and key literals are the lookup keys, spelling and spacing
                ' included, such as "Activate loging with AlroTo account"; altering one reads a
                ' different entry. Each result is assigned with no condition, so these properties
                ' are always overwritten, unlike the row columns above.
                objParametres.IsSynchroWithAD = SetBooleanFromChar(ObtenirValeurParGroupeCle("Active Directory", "Synchro", MyBase.Session))
                ' Every lookup passes MyBase.Session, so the base class must hold a usable session
                ' when this method runs. A lookup that fails throws after the whole row has
                ' already been copied.
                objParametres.IsValidateGIDUnitAdm = SetBooleanFromChar(ObtenirValeurParGroupeCle("Dossier GID", "Validate unit adm", MyBase.Session))
                objParametres.IsVerrouEdition = SetBooleanFromChar(ObtenirValeurParGroupeCle("Verrou", "Edition", MyBase.Session))

                ' Workflow security, thumbnail display and real document date come from three
                ' different groups. Each lookup is independent of the others.
                objParametres.IsGenSecurOnWorkflow = SetBooleanFromChar(ObtenirValeurParGroupeCle("Workflow", "Security", MyBase.Session))
                objParametres.AffichageMiniatures = SetBooleanFromChar(ObtenirValeurParGroupeCle("Gestion", "Miniatures photos", MyBase.Session))
                objParametres.IsUpdateDateDocument = SetBooleanFromChar(ObtenirValeurParGroupeCle("Document", "DateReelle", MyBase.Session))

                ' The three MFA settings share the "MFA" group. Activate and Remember go through
                ' SetBooleanFromChar.
                objParametres.ActivateMFA = SetBooleanFromChar(ObtenirValeurParGroupeCle("MFA", "Activate", MyBase.Session))
                objParametres.RememberMFA = SetBooleanFromChar(ObtenirValeurParGroupeCle("MFA", "Remember", MyBase.Session))
                ' Expiration is the only store value not converted by SetBooleanFromChar. CType
                ' turns the returned value into parametresDelaisMFA, and a value it cannot convert
                ' throws out of this method.
                objParametres.ExpirationMFA = CType((ObtenirValeurParGroupeCle("MFA", "Expiration", MyBase.Session)), parametresDelaisMFA)

                ' The group here is written "AZUREAD" in capitals, and the key is used exactly as
                ' spelled. Both must match the stored entry for the lookup to find it.
                objParametres.AzureADAlrotoAccountLogin = SetBooleanFromChar(ObtenirValeurParGroupeCle("AZUREAD", "Activate loging with AlroTo account", MyBase.Session))

            End With
            'Retour objet Parametres
            Return objParametres
        End Function

#End Region
#End Region

    End Class

End Namespace
