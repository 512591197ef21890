' Builds one Parametres settings object from the current row of a SqlDataReader, mapping each
' column by ordinal to a property, then adds ten settings read from configuration instead of from
' the row. Each column goes through one of a few conversions: a direct 64-bit integer read, a
' decimal narrowed to Int64, flag text turned into a Boolean, a single-character code, a date, or
' text passed through EncodeString and, for most free-form values,
' AntiXSSProtectionService.DecodeHTML. The method never advances the reader, so the caller must
' already have called Read and must supply the columns in exactly the order these ordinals expect.
' One column is decrypted, and one flag is derived from two language columns after both have been
' read.
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql
Partial Public Class MssqlParametresDAL
    Inherits BaseDAL
    Implements IParametresDAL
#Region " Méthodes privées "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Créer un nouvel objet à partir d'un enregistrement de la base de données.
    ''' </summary>
    ''' <param name="objReader">L'enregistrement.</param>
    ''' <returns>Un objet de type <see cref="Parametres"/></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function CreateParametresObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As Parametres

        ' A new object is created on every call. Any DBNull column without an Else branch leaves
        ' its property at the value a new Parametres already holds, so no value from an earlier
        ' row can carry over.
        Dim objParametres As New Parametres

        ' Every read below uses an ordinal, not a column name, so inserting, removing or
        ' reordering a column in the row shifts every later property. SqlDataReader typed getters
        ' do not convert between SQL types, so each column must also have the type its getter
        ' expects: bigint for GetInt64, decimal or numeric for GetDecimal, a character type for
        ' GetString, datetime for GetDateTime and bit for GetBoolean. Otherwise an
        ' InvalidCastException is raised.
        With objReader
            ' The identifiers in ordinals 0 and 1 are read without an IsDBNull check, so the row
            ' must provide them. A DBNull here raises an exception instead of leaving the property
            ' unset.
            objParametres.IdParametres = .GetInt64(0)
            objParametres.IdConvention = .GetInt64(1)
            ' Decimal columns are narrowed with Convert.ToInt64, which rounds to the nearest
            ' integer and sends ties to the even value, so 2.5 becomes 2 and 3.5 becomes 4. A
            ' value beyond the Int64 range raises OverflowException.
            If Not .IsDBNull(2) Then objParametres.GenDureeConservation = Convert.ToInt64(.GetDecimal(2))
            ' Flag columns are stored as text and turned into a Boolean by
            ' MssqlCommun.SetBooleanFromChar after EncodeString. The same two-step pattern repeats
            ' for every text flag below, so a change in how flags are stored must be mirrored on
            ' each of those lines.
            If Not .IsDBNull(3) Then objParametres.IsGenAffichageDuVolume = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(3)))
            ' This mask is assigned after EncodeString alone, without the DecodeHTML step that the
            ' subdivision, location, container and sequence masks below receive.
            If Not .IsDBNull(4) Then objParametres.ClasMasqueCodeClassification = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objParametres.IsClasValidCodeAvecPlan = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(5)))
            If Not .IsDBNull(6) Then objParametres.IsClasGenererTitrePlan = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(6)))
            If Not .IsDBNull(7) Then objParametres.IsClasModifPeriodesConservation = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(7)))
            If Not .IsDBNull(8) Then objParametres.IsClasValidDureeAvecCalendrier = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(8)))
            If Not .IsDBNull(9) Then objParametres.IsSubdUniforme = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(9)))
            If Not .IsDBNull(10) Then objParametres.IsSubdNominative = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(10)))
            If Not .IsDBNull(11) Then objParametres.IsSubdSpecifique = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(11)))
            ' Free-text values pass through EncodeString and then
            ' AntiXSSProtectionService.DecodeHTML before assignment, so the property holds the
            ' decoded form of the stored text. The same chain is used for the other masks, the
            ' audit names in ordinals 33 and 35, and the wording and meta-value columns further
            ' down.
            If Not .IsDBNull(12) Then objParametres.SubUniformeMasque = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(12)))
            If Not .IsDBNull(13) Then objParametres.SubdNominativeMasque = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(13)))
            If Not .IsDBNull(14) Then objParametres.SubdSpecifiqueMasque = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(14)))
            ' The three subdivision levels are rounded to Int64 on read like the other decimal
            ' columns, so a stored fractional level such as 1.5 becomes 2.
            If Not .IsDBNull(15) Then objParametres.SubdUniformeNiveau = Convert.ToInt64(.GetDecimal(15))
            If Not .IsDBNull(16) Then objParametres.SubdNominativeNiveau = Convert.ToInt64(.GetDecimal(16))
            If Not .IsDBNull(17) Then objParametres.SubdSpecifiqueNiveau = Convert.ToInt64(.GetDecimal(17))
            If Not .IsDBNull(18) Then objParametres.CalMoisDebutAnnneeFinanciere = Convert.ToInt64(.GetDecimal(18))
            ' The calendar codes in ordinals 19 to 22, like those in ordinals 152 and 153, are
            ' kept as text after EncodeString, with no HTML decoding and no further conversion.
            If Not .IsDBNull(19) Then objParametres.CalCalDatPhyASA = EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then objParametres.CalCalDatPhySAI = EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then objParametres.CalCalDatElectASA = EncodeString(.GetString(21))
            If Not .IsDBNull(22) Then objParametres.CalCalDatElectSAI = EncodeString(.GetString(22))
            ' Convert.ToChar of a String requires exactly one character. A value such as "AB" or
            ' an empty string raises FormatException, so these three code columns and the
            ' separator in ordinal 40 must yield a single character after EncodeString.
            If Not .IsDBNull(23) Then objParametres.CalTypeSaisieDateOuverture = Convert.ToChar(EncodeString(.GetString(23)))
            If Not .IsDBNull(24) Then objParametres.CalTypeSaisieDateFermeture = Convert.ToChar(EncodeString(.GetString(24)))
            If Not .IsDBNull(25) Then objParametres.CalTypeSaisieAnneeFinanciere = Convert.ToChar(EncodeString(.GetString(25)))
            If Not .IsDBNull(26) Then objParametres.DepMasquelocalisation = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(26)))
            If Not .IsDBNull(27) Then objParametres.DepDelaiEmprunt = Convert.ToInt64(.GetDecimal(27))
            If Not .IsDBNull(28) Then objParametres.IsDepGenererNoContenant = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(28)))
            If Not .IsDBNull(29) Then objParametres.IsDepValiderLocalisation = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(29)))
            If Not .IsDBNull(30) Then objParametres.DepNbreSegments = Convert.ToInt64(.GetDecimal(30))
            If Not .IsDBNull(31) Then objParametres.MasqueSequence = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(31)))
            ' The creation and modification dates in ordinals 32 and 34 are read with GetDateTime.
            ' When they are DBNull, they stay at the default of a new Parametres.
            If Not .IsDBNull(32) Then objParametres.CreerLe = .GetDateTime(32)
            If Not .IsDBNull(33) Then objParametres.CreerPar = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(33)))
            If Not .IsDBNull(34) Then objParametres.ModifieLe = .GetDateTime(34)
            If Not .IsDBNull(35) Then objParametres.ModifiePar = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(35)))
            If Not .IsDBNull(36) Then objParametres.DepMasqueNoContenant = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(36)))
            If Not .IsDBNull(37) Then objParametres.IsGenSecurOnUniteAdm = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(37)))
            If Not .IsDBNull(38) Then objParametres.IsGenSecurOnObject = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(38)))
            If Not .IsDBNull(39) Then objParametres.IsGenSecurWithConfidentiality = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(39)))
            If Not .IsDBNull(40) Then objParametres.SequenceSeparator = Convert.ToChar(EncodeString(.GetString(40)))
            If Not .IsDBNull(41) Then objParametres.IsManageContainer = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(41)))
            If Not .IsDBNull(42) Then objParametres.GenSecurOnConvention = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(42)))
            If Not .IsDBNull(43) Then objParametres.IsModelTask = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(43)))
            If Not .IsDBNull(44) Then objParametres.GenSecurOnState = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(44)))
            If Not .IsDBNull(45) Then objParametres.CantAddTaskOnObjet = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(45)))
            If Not .IsDBNull(46) Then objParametres.IsAutoLockTask = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(46)))
            If Not .IsDBNull(47) Then objParametres.IsValidMainDocTask = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(47)))
            If Not .IsDBNull(48) Then objParametres.IsMustHaveOpenCloseDate = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(48)))
            If Not .IsDBNull(49) Then objParametres.NumeroCalendrier = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(49)))
            If Not .IsDBNull(50) Then objParametres.NumeroOrganismePublic = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(50)))
            If Not .IsDBNull(51) Then objParametres.DescriptionOrganismePublic = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(51)))
            ' MaxObjSuppr and NbrObjSuppr are decimal columns, each rounded to Int64 on its own.
            ' No relation between the two values is checked while reading.
            If Not .IsDBNull(52) Then objParametres.MaxObjSuppr = Convert.ToInt64(.GetDecimal(52))
            If Not .IsDBNull(53) Then objParametres.NbrObjSuppr = Convert.ToInt64(.GetDecimal(53))
            If Not .IsDBNull(54) Then objParametres.IsClasGenererTitrePlanNiv1 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(54)))
            If Not .IsDBNull(55) Then objParametres.IsClasGenererTitrePlanNiv2 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(55)))
            If Not .IsDBNull(56) Then objParametres.IsAutoBuildSendEmail = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(56)))
            If Not .IsDBNull(57) Then objParametres.IsActivationNoSeqDossierPhysique = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(57)))
            If Not .IsDBNull(58) Then objParametres.IsActivationNoSeqDossierGID = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(58)))
            If Not .IsDBNull(59) Then objParametres.IsActivationNoSeqFichier = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(59)))
            If Not .IsDBNull(60) Then objParametres.NombreEtiquettesDefaut = Convert.ToInt64(.GetDecimal(60))
            If Not .IsDBNull(61) Then objParametres.ManualRuleOnObject = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(61)))
            If Not .IsDBNull(62) Then objParametres.IsInformationsParDepot = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(62)))
            ' These confidentiality values are read directly as Int64 rather than through
            ' GetDecimal, so the columns must be bigint. The electronic counterparts in ordinals
            ' 99 to 101 are read the same way.
            If Not .IsDBNull(63) Then objParametres.DeclasConfidentASA = .GetInt64(63)
            If Not .IsDBNull(64) Then objParametres.DeclasConfidentAINA = .GetInt64(64)
            If Not .IsDBNull(65) Then objParametres.DeclasConfidentSAINA = .GetInt64(65)
            ' The Try covers only the decryption and the comparison, and the empty Catch swallows
            ' every exception. A value that cannot be decrypted is therefore treated like a
            ' DBNull, and reading of the remaining columns continues.
            If Not .IsDBNull(66) Then
                Try
                    ' The comparison is an exact match against "1", so decrypted text such as " 1"
                    ' or "true" does not enable the option.
                    If CryptoUtils.DecryptTripleDES(EncodeString(.GetString(66))) = "1" Then
                        ' Only True is ever assigned here, so this branch can turn the option on
                        ' but never off. When the decrypted text differs, IsCspConv keeps the
                        ' value a new Parametres gives it.
                        objParametres.IsCspConv = True
                    End If
                Catch ex As Exception
                    ' Le cryptage à changé empêche d'activer les changements de préférences par erreur.
                End Try
            End If

            ' The inbox and form identifiers are plain bigint reads. A DBNull leaves each one at
            ' its default, and no sentinel value is set here.
            If Not .IsDBNull(67) Then objParametres.CspInboxID = .GetInt64(67)
            If Not .IsDBNull(68) Then objParametres.CspFormsID = .GetInt64(68)
            If Not .IsDBNull(69) Then objParametres.IsManagePermissiveSecurity = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(69)))
            If Not .IsDBNull(70) Then objParametres.HideDeniedObjects = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(70)))
            If Not .IsDBNull(71) Then objParametres.AutoGenerateResolutionNumber = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(71)))
            If Not .IsDBNull(72) Then objParametres.ResolutionNumberStaticPart = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(72)))
            ' The resolution counter values in ordinals 73, 75 and 76 are read as Int64 exactly as
            ' stored, with no range or consistency check in this method.
            If Not .IsDBNull(73) Then objParametres.ResolutionNumberNbrCharacter = .GetInt64(73)
            If Not .IsDBNull(74) Then objParametres.ResolutionNumberStaticPartIsPrefix = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(74)))
            If Not .IsDBNull(75) Then objParametres.ResolutionNumberNextNumber = .GetInt64(75)
            If Not .IsDBNull(76) Then objParametres.NextNumPageMinutes = .GetInt64(76)
            If Not .IsDBNull(77) Then objParametres.CSP_Language_1 = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(77)))
            If Not .IsDBNull(78) Then objParametres.ResolutionNumberProposedBy = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(78)))
            If Not .IsDBNull(79) Then objParametres.ResolutionWording = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(79)))
            If Not .IsDBNull(80) Then objParametres.StartTimeAndDuration = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(80)))
            If Not .IsDBNull(81) Then objParametres.MunicipalCouncil = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(81)))
            If Not .IsDBNull(82) Then objParametres.ExtractContentForm = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(82)))
            If Not .IsDBNull(83) Then objParametres.ListMembersFormat = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(83)))
            If Not .IsDBNull(84) Then objParametres.TemplateMinutesID = .GetInt64(84)
            If Not .IsDBNull(85) Then objParametres.TemplateResolutionID = .GetInt64(85)
            If Not .IsDBNull(86) Then objParametres.ListMembersFormatResolution = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(86)))
            If Not .IsDBNull(87) Then objParametres.ResolutionWordingMinutes = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(87)))
            If Not .IsDBNull(88) Then objParametres.TemplateScheduleId = .GetInt64(88)
            If Not .IsDBNull(89) Then objParametres.StyleSectionBold = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(89)))
            If Not .IsDBNull(90) Then objParametres.StyleSectionUnderline = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(90)))
            If Not .IsDBNull(91) Then objParametres.StyleSectionItalic = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(91)))
            If Not .IsDBNull(92) Then objParametres.StyleSectionWithFormBold = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(92)))
            If Not .IsDBNull(93) Then objParametres.StyleSectionWithFormUnderline = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(93)))
            If Not .IsDBNull(94) Then objParametres.StyleSectionWithFormItalic = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(94)))
            If Not .IsDBNull(95) Then objParametres.StyleOtherItemBold = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(95)))
            If Not .IsDBNull(96) Then objParametres.StyleOtherItemUnderline = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(96)))
            If Not .IsDBNull(97) Then objParametres.StyleOtherItemItalic = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(97)))
            If Not .IsDBNull(98) Then objParametres.NewLineBeforeMasterSection = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(98)))
            '20160214 depacementent massif
            If Not .IsDBNull(99) Then objParametres.DeclasConfidentASA_ELEC = .GetInt64(99)
            If Not .IsDBNull(100) Then objParametres.DeclasConfidentAINA_ELEC = .GetInt64(100)
            If Not .IsDBNull(101) Then objParametres.DeclasConfidentSAINA_ELEC = .GetInt64(101)
            '20160411 - ajout bookmarks lignes sommaire
            If Not .IsDBNull(102) Then objParametres.GenerateSubSectionBookmark = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(102)))
            If Not .IsDBNull(103) Then objParametres.HideIMDFolderHomePage = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(103)))
            If Not .IsDBNull(104) Then objParametres.AutoLockModifyFile = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(104)))
            If Not .IsDBNull(105) Then objParametres.TemplateDiaryID = .GetInt64(105)
            ' The five meta-value columns in ordinals 106 to 110 are the only ones with an Else
            ' branch. A DBNull becomes String.Empty, so callers get an empty string instead of the
            ' object's default for these properties.
            If Not .IsDBNull(106) Then
                objParametres.TitleModelMetaCSP = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(106)))
            Else
                objParametres.TitleModelMetaCSP = String.Empty
            End If
            If Not .IsDBNull(107) Then
                objParametres.ScheduleMetaValue = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(107)))
            Else
                objParametres.ScheduleMetaValue = String.Empty
            End If
            If Not .IsDBNull(108) Then
                objParametres.DiaryMetaValue = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(108)))
            Else
                objParametres.DiaryMetaValue = String.Empty
            End If
            If Not .IsDBNull(109) Then
                objParametres.ResoMetaValue = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(109)))
            Else
                objParametres.ResoMetaValue = String.Empty
            End If
            If Not .IsDBNull(110) Then
                objParametres.PVMetaValue = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(110)))
            Else
                objParametres.PVMetaValue = String.Empty
            End If
            If Not .IsDBNull(111) Then objParametres.LineReturnCommentReso = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(111)))
            ' ConvIdGD here and ConvIdCSP in ordinal 132 are null-checked bigint reads, separate
            ' from the IdConvention read from ordinal 1 without a check.
            If Not .IsDBNull(112) Then objParametres.ConvIdGD = .GetInt64(112)
            If Not .IsDBNull(113) Then objParametres.CreditCertifCode = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(113)))
            If Not .IsDBNull(114) Then objParametres.CreditCertifNextNumber = .GetInt64(114)
            If Not .IsDBNull(115) Then objParametres.CSP_Language_2 = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(115)))
            'Langue d'affichage
            If Not String.IsNullOrEmpty(objParametres.CSP_Language_2) AndAlso Not String.IsNullOrEmpty(objParametres.CSP_Language_1) AndAlso objParametres.CSP_Language_1 <> objParametres.CSP_Language_2 Then
                ' IsBilingualCouncil depends on both language properties, so its test must stay
                ' after the reads of ordinals 77 and 115. It is set only when both values are
                ' non-empty and differ. For example, "fr" and "en" give True, while "fr" and "fr",
                ' or a missing second language, leave the property untouched. The code never
                ' assigns False.
                objParametres.IsBilingualCouncil = True
            End If
            ' Ordinal 116 is read with GetBoolean, not through SetBooleanFromChar, so unlike the
            ' surrounding flags it must be a bit column. A character column here raises
            ' InvalidCastException.
            If Not .IsDBNull(116) Then objParametres.TaskNumberActivate = .GetBoolean(116)
            If Not .IsDBNull(117) Then objParametres.LabelForFirstLevelTask = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(117)))
            If Not .IsDBNull(118) Then objParametres.CreditCertificateWording = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(118)))
            If Not .IsDBNull(119) Then objParametres.CreateFactSheet = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(119)))
            If Not .IsDBNull(120) Then objParametres.PdfPreviewFolderBookmark = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(120)))
            If Not .IsDBNull(121) Then objParametres.SecurityOnTaskDates = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(121)))
            If Not .IsDBNull(122) Then objParametres.AddChildTaskAfterDueDate = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(122)))
            If Not .IsDBNull(123) Then objParametres.CloseTaskAnytime = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(123)))
            If Not .IsDBNull(124) Then objParametres.ManageNumericCopy = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(124)))
            ' This value is kept as the stored text and is not converted to a Boolean, unlike
            ' HideIMDFolderHomePage and HideIMDFolderAlrotoIS.
            If Not .IsDBNull(125) Then objParametres.HideIMDFolderGM = EncodeString(.GetString(125))
            If Not .IsDBNull(126) Then objParametres.ShowFormPreview = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(126)))
            If Not .IsDBNull(127) Then objParametres.GeneratePrincipalPoints = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(127)))
            If Not .IsDBNull(128) Then objParametres.ReponseCourrielPredefini = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(128)))
            If Not .IsDBNull(129) Then objParametres.EnvoieCourrielPredefini = AntiXSSProtection.AntiXSSProtectionService.DecodeHTML(EncodeString(.GetString(129)))
            If Not .IsDBNull(130) Then objParametres.ActivateFileViewer = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(130)))
            'activate closing date
            If Not .IsDBNull(131) Then objParametres.ValidateClosingDateOpenPeriod = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(131)))
            If Not .IsDBNull(132) Then objParametres.ConvIdCSP = .GetInt64(132)
            If Not .IsDBNull(133) Then objParametres.ActivateFileViewerGC = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(133)))
            'activate the task metadata on model tasks.
            If Not .IsDBNull(134) Then objParametres.ActivateTaskModelMetadata = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(134)))
            'max length of document physic name
            If Not .IsDBNull(135) Then objParametres.MaxLengthTitleDocPhysique = Convert.ToInt64(.GetDecimal(135))
            'Activate the possibility to delegate permissions by.
            '1.A user to his assistant.
            If Not .IsDBNull(136) Then objParametres.RegleDelegation1 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(136)))
            '2.A position position to an IMD application user.
            If Not .IsDBNull(137) Then objParametres.RegleDelegation2 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(137)))
            '3.A position position to an Intranet application user.
            If Not .IsDBNull(138) Then objParametres.RegleDelegation3 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(138)))
            'disable the task file add form page
            If Not .IsDBNull(139) Then objParametres.DisableFileAddOnTask = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(139)))
            'Hide the content manager.
            If Not .IsDBNull(140) Then objParametres.HideIMDFolderAlrotoIS = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(140)))
            'inbox no sequence classification
            If Not .IsDBNull(141) Then objParametres.OpNoSequenceClassification = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(141)))
            'inbox no sequence global
            If Not .IsDBNull(142) Then objParametres.OpNoSequenceGlobal = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(142)))
            'Save the edition with form in Inbox
            If Not .IsDBNull(143) Then objParametres.CspInboxAfterNewFomSave = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(143)))
            'Switch to form viewing before the approval
            If Not .IsDBNull(144) Then objParametres.CspForceViewingBeforeApproval = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(144)))
            'Activate the possibility to delegate permissions to a vacant position
            If Not .IsDBNull(145) Then objParametres.RegleDelegation4 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(145)))
            'Activate automatic signature
            If Not .IsDBNull(146) Then objParametres.SignatureAutomatique = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(146)))
            'Display date of signature on the document
            If Not .IsDBNull(147) Then objParametres.AfficherDate = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(147)))
            'Display the signer name on the document
            If Not .IsDBNull(148) Then objParametres.AfficherNomTexte = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(148)))
            'Active signature rule 1
            If Not .IsDBNull(149) Then objParametres.AffichageSignature1 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(149)))
            'Active signature rule 2
            If Not .IsDBNull(150) Then objParametres.AffichageSignature2 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(150)))
            'Active the close of the sub-tasks is close automatic
            If Not .IsDBNull(151) Then objParametres.CloseSubTasksOnComplete = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(151)))

            ' Ordinal 157 is the last column read from the row. Appending a new column after it
            ' keeps every existing ordinal valid, while inserting one earlier would shift all the
            ' later reads.
            If Not .IsDBNull(152) Then objParametres.CalCalDatObj365ASA = EncodeString(.GetString(152))
            If Not .IsDBNull(153) Then objParametres.CalCalDatObj365SAI = EncodeString(.GetString(153))
            If Not .IsDBNull(154) Then objParametres.DelegationGrantPermissions = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(154)))
            If Not .IsDBNull(155) Then objParametres.AddAttachmentsInMergePreview = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(155)))
            'Propagate permissive denial to objects below the immediate object
            If Not .IsDBNull(156) Then objParametres.PropagatePermissiveSecurity = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(156)))
            'Block edit forms when the forms is in an approval workflow 
            If Not .IsDBNull(157) Then objParametres.BlockEditFormInApproval = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(157)))

            ' The remaining settings do not come from the row. Each is looked up by group and key
            ' through Config.ObtenirValeurParGroupeCle with the Session in scope, so it reflects
            ' configuration when the object is built. All ten lookups run on every call.
            objParametres.IsSynchroWithAD = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Active Directory", "Synchro", Session))
            ' These configuration values go through the same SetBooleanFromChar conversion as the
            ' stored flags but skip EncodeString. They must therefore use the same flag
            ' representation as the database columns.
            objParametres.IsValidateGIDUnitAdm = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Dossier GID", "Validate unit adm", Session))
            objParametres.IsVerrouEdition = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Verrou", "Edition", Session))
            objParametres.IsGenSecurOnWorkflow = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Workflow", "Security", Session))
            objParametres.AffichageMiniatures = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Gestion", "Miniatures photos", Session))
            objParametres.IsUpdateDateDocument = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("Document", "DateReelle", Session))
            objParametres.ActivateMFA = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("MFA", "Activate", Session))
            objParametres.RememberMFA = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("MFA", "Remember", Session))
            ' ExpirationMFA is the only configuration value assigned exactly as the lookup returns
            ' it, with no Boolean conversion.
            objParametres.ExpirationMFA = Config.ObtenirValeurParGroupeCle("MFA", "Expiration", Session)
            objParametres.AzureADAlrotoAccountLogin = MssqlCommun.SetBooleanFromChar(Config.ObtenirValeurParGroupeCle("AZUREAD", "Activate loging with AlroTo account", Session))
        End With

        ' The object is returned filled from this single row. The reader is neither advanced nor
        ' closed, so the caller remains responsible for moving to the next row and disposing of
        ' the reader.
        Return objParametres

    End Function
#End Region
End Class
End Namespace
