' Two private mappers turn the current row of an Oracle data reader into a
' DossierPhysiqueReportEntity for report output. CreateCorrespondancesFromDataReader chooses
' between two column layouts based on the object type, while CreateAvisRelanceFromDataReader reads
' a single layout of its own. Both read columns by fixed position, so they depend on the exact
' SELECT column order of the query that opened the reader. Both compute TaskNumber and IdTacheTri
' with the same rules, and both return Nothing when the row's cancel flag is set, so callers must
' skip Nothing results. Neither method calls Read or Close, so the caller positions the reader on
' a row before each call and keeps ownership of it.
Imports Oracle.DataAccess.Client
Imports System.Xml.Serialization
Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.Mapping

Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces

Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Private Methods"

    ''' <summary>
    ''' Assigne les valeurs appropriés aux proriétés de la classe 
    ''' concernée à partir du resultat SQL
    ''' </summary>
    ''' <param name="objReader">resultat SQL</param>
    ''' <param name="typeObjet">Type d'objet</param>
    ''' <param name="oSession">Session appelante</param>
    Private Function CreateCorrespondancesFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal typeObjet As Integer, ByVal taskNumberActivate As Boolean) As DossierPhysiqueReportEntity

        ' instanciation de l'entité concernée
        Dim entity As New DossierPhysiqueReportEntity()
        ' Local alias of the caller's reader, which is read by ordinal only. Setting this alias to
        ' Nothing at the end does not affect the caller's reader.
        Dim myReader As OracleDataReader = objReader

        ' Year, month and day parts used to build the full class code. Each stays 0 when its
        ' column (7, 8 or 9) is null, and that 0 is passed on as is.
        Dim annee As Int64
        Dim mois As Int64
        Dim jours As Int64

        ' Task number taken from the query. It stays 0 when its column is null and is used only
        ' when the task has no parent (see the TaskNumber rule below).
        Dim taskNumber As Int64 = 0

        ' Defaults to False, so a row whose cancel column is null is kept and returned.
        Dim isAnnule As Boolean

        ' Session and type are set before any column is read. The type also picks the column
        ' layout in the Select Case below.
        entity.OSession = oSession
        entity.TypeObjet = typeObjet

        ' Columns 0 to 9 have the same meaning in every layout. Any type not handled by the Select
        ' Case below only gets these first ten columns mapped.
        If Not myReader.IsDBNull(0) Then
            DirectCast(entity, GEDObjet).IdConvention = myReader.GetInt64(0)
        End If
        If Not myReader.IsDBNull(1) Then
            entity.Convention = BaseDAL.EncodeString(myReader.GetString(1))
        End If
        If Not myReader.IsDBNull(2) Then
            entity.TitreCodeClass = BaseDAL.EncodeString(myReader.GetString(2))
        End If
        If Not myReader.IsDBNull(3) Then
            entity.ConfidentialityDescriptionDossierPhysique = BaseDAL.EncodeString(myReader.GetString(3))
        End If
        If Not myReader.IsDBNull(4) Then
            entity.CodeClass = BaseDAL.EncodeString(myReader.GetString(4))
        End If
        If Not myReader.IsDBNull(5) Then
            ' Support arrives as a number and is stored as its text form, for example 3 becomes
            ' "3". It does not go through EncodeString.
            entity.Support = CStr(myReader.GetInt64(5))
        End If
        If Not myReader.IsDBNull(6) Then
            entity.NumeroSequence = BaseDAL.EncodeString(myReader.GetString(6))
        End If
        If Not myReader.IsDBNull(7) Then
            annee = myReader.GetInt64(7)
        End If
        If Not myReader.IsDBNull(8) Then
            mois = myReader.GetInt64(8)
        End If
        If Not myReader.IsDBNull(9) Then
            jours = myReader.GetInt64(9)
        End If
        ' Runs only after columns 0 to 9 are read, because it needs CodeClass, NumeroSequence and
        ' IdConvention already set on the entity. Missing date parts are passed as 0. It uses the
        ' DAL's own Session, not the oSession argument.
        entity.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(entity.CodeClass, annee, mois, jours, DirectCast(entity, GEDObjet).IdConvention, entity.NumeroSequence, Me.Session)
        ' Picks the column layout. DossierPhysique rows carry 55 columns (0 to 54) and
        ' Fichier/Email rows carry 50 (0 to 49). The same fields sit at different ordinals in
        ' each, so a change to either query must be mirrored in the matching branch.
        Select Case typeObjet
            Case GEDObjetTypes.DossierPhysique
                'On récupère les champs qui sont spécifiques au rapport 190 avec rattachemnt M-E-Q
                If Not myReader.IsDBNull(10) Then
                    ' The NUMBER column is read as Decimal and converted to Long through its text
                    ' form. For example, 12 becomes "12" and then 12.
                    entity.Volume = Long.Parse(myReader.GetDecimal(10).ToString())
                End If
                If Not myReader.IsDBNull(11) Then
                    ' The one-letter copy code is turned into a display label. For example, "P"
                    ' gives "P - Principal". Any other letter leaves TypeExemplaire unset, and a
                    ' null column sets it to an empty string.
                    Select Case BaseDAL.EncodeString(myReader.GetString(11))
                        Case "S"
                            entity.TypeExemplaire = "S - Secondaire"
                        Case "P"
                            entity.TypeExemplaire = "P - Principal"
                    End Select
                Else
                    entity.TypeExemplaire = String.Empty
                End If
                If Not myReader.IsDBNull(12) Then
                    entity.TitreObjet = BaseDAL.EncodeString(myReader.GetString(12))
                End If
                If Not myReader.IsDBNull(13) Then
                    entity.DescriptionDocumentPhysique = BaseDAL.EncodeString(myReader.GetString(13))
                End If
                If Not myReader.IsDBNull(14) Then
                    entity.ConfidentialityDescriptionDocumentPhysique = BaseDAL.EncodeString(myReader.GetString(14))
                End If
                If Not myReader.IsDBNull(15) Then
                    entity.IdDocumentPhysique = myReader.GetInt64(15)
                End If
                If Not myReader.IsDBNull(16) Then
                    entity.DateCreation = myReader.GetDateTime(16)
                End If
                If Not myReader.IsDBNull(17) Then
                    entity.CodeUnitAdmin = BaseDAL.EncodeString(myReader.GetString(17))
                End If
                If Not myReader.IsDBNull(18) Then
                    entity.UniteAdm_Description = BaseDAL.EncodeString(myReader.GetString(18))
                End If
                If Not myReader.IsDBNull(19) Then
                    entity.TitreTache = BaseDAL.EncodeString(myReader.GetString(19))
                End If
                If Not myReader.IsDBNull(20) Then
                    entity.DescriptionTache = BaseDAL.EncodeString(myReader.GetString(20))
                End If

                If Not myReader.IsDBNull(21) Then
                    entity.IdTache = myReader.GetInt64(21)
                End If

                If Not myReader.IsDBNull(22) Then
                    ' Rank arrives as Decimal. Convert.ToInt32 rounds to the nearest integer, with
                    ' ties going to the even number, so 2.5 gives 2 and 3.5 gives 4. Whole-number
                    ' ranks pass through unchanged.
                    entity.RangTache = Convert.ToInt32(myReader.GetDecimal(22))
                End If

                If Not myReader.IsDBNull(23) Then
                    entity.IdTypeTache = myReader.GetInt64(23)
                End If
                If Not myReader.IsDBNull(24) Then
                    entity.IdAuteur = myReader.GetInt64(24)
                End If
                If Not myReader.IsDBNull(25) Then
                    entity.DateTransmission = myReader.GetDateTime(25)
                End If
                If Not myReader.IsDBNull(26) Then
                    entity.DateEcheanceRef = myReader.GetDateTime(26)
                End If
                If Not myReader.IsDBNull(27) Then
                    entity.DateReport = myReader.GetDateTime(27)
                End If
                If Not myReader.IsDBNull(28) Then
                    entity.DateCompletee = myReader.GetDateTime(28)
                End If
                If Not myReader.IsDBNull(29) Then
                    entity.RemarquesTache = BaseDAL.EncodeString(myReader.GetString(29))
                End If
                If Not myReader.IsDBNull(30) Then
                    entity.TypeTache = BaseDAL.EncodeString(myReader.GetString(30))
                End If
                If Not myReader.IsDBNull(31) Then
                    entity.NomDe = BaseDAL.EncodeString(myReader.GetString(31))
                End If
                If Not myReader.IsDBNull(32) Then
                    entity.PrenomDe = BaseDAL.EncodeString(myReader.GetString(32))
                End If
                If Not myReader.IsDBNull(33) Then
                    entity.NomA = BaseDAL.EncodeString(myReader.GetString(33))
                End If
                If Not myReader.IsDBNull(34) Then
                    entity.PrenomA = BaseDAL.EncodeString(myReader.GetString(34))
                End If
                If Not myReader.IsDBNull(35) Then
                    entity.TitreMeta = BaseDAL.EncodeString(myReader.GetString(35))
                End If
                If Not myReader.IsDBNull(36) Then
                    entity.ValeurMeta = BaseDAL.EncodeString(myReader.GetString(36))
                End If
                If Not myReader.IsDBNull(37) Then
                    ' In this layout, each user's administrative unit arrives as one text column
                    ' and is turned into the display value by GetUAUsager. The AvisRelance mapper
                    ' instead joins a code column and a description column.
                    entity.UAUsagerDe = GetUAUsager(BaseDAL.EncodeString(myReader.GetString(37)))
                End If
                If Not myReader.IsDBNull(38) Then
                    entity.UAUsagerA = GetUAUsager(BaseDAL.EncodeString(myReader.GetString(38)))
                End If
                If Not myReader.IsDBNull(39) Then
                    entity.FonctionDe = BaseDAL.EncodeString(myReader.GetString(39))
                End If
                If Not myReader.IsDBNull(40) Then
                    entity.FonctionA = BaseDAL.EncodeString(myReader.GetString(40))
                End If


                If Not myReader.IsDBNull(41) Then
                    ' Columns 41 and 42 exist only in the DossierPhysique layout. The
                    ' Fichier/Email branch clears these two fields instead of reading them.
                    entity.IdDossierPhysique = myReader.GetInt64(41)
                End If
                If Not myReader.IsDBNull(42) Then
                    DirectCast(entity, GEDObjet).Titre = BaseDAL.EncodeString(myReader.GetString(42))
                End If

                If Not myReader.IsDBNull(43) Then
                    entity.CC = BaseDAL.EncodeString(myReader.GetString(43))
                End If

                If Not myReader.IsDBNull(44) Then
                    ' LLevel is read as Decimal and rounded like RangTache. It decides IdTacheTri
                    ' after the Select Case.
                    entity.LLevel = Convert.ToInt32(myReader.GetDecimal(44))
                End If

                If Not myReader.IsDBNull(45) Then
                    ' The parent id stays 0 when the column is null. A 0 here makes the row count
                    ' as a top-level task in the TaskNumber rule below.
                    entity.IdTacheParent = myReader.GetInt64(45)
                End If

                If Not myReader.IsDBNull(46) Then
                    entity.IdTachePrinc = myReader.GetInt64(46)
                End If

                If Not myReader.IsDBNull(47) Then
                    entity.RemarquesTachePrinc = BaseDAL.EncodeString(myReader.GetString(47))
                End If

                If Not myReader.IsDBNull(48) Then
                    entity.DateTransmissionPrinc = myReader.GetDateTime(48)
                End If

                If Not myReader.IsDBNull(49) Then
                    entity.DateEcheanceRefPrinc = myReader.GetDateTime(49)
                End If

                If Not myReader.IsDBNull(50) Then
                    entity.DateReportPrinc = myReader.GetDateTime(50)
                End If

                If Not myReader.IsDBNull(51) Then
                    entity.DateCompleteePrinc = myReader.GetDateTime(51)
                End If

                If Not myReader.IsDBNull(52) Then
                    ' Kept in a local rather than on the entity, because it is only copied to
                    ' TaskNumber for tasks without a parent.
                    taskNumber = myReader.GetInt64(52)
                End If

                If Not myReader.IsDBNull(53) Then
                    entity.GroupTaskNumber = myReader.GetInt64(53)
                End If

                If Not myReader.IsDBNull(54) Then
                    ' The cancel flag is a character column turned into a Boolean by
                    ' OracleCommon.SetBooleanFromChar. It is not stored on the entity and only
                    ' decides whether the method returns Nothing.
                    isAnnule = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(myReader.GetString(54)))
                End If

            ' Same fields as the DossierPhysique layout, without Volume, TypeExemplaire, document
            ' confidentiality, IdDossierPhysique and Titre, so every later ordinal moves down. For
            ' example, IdTache is column 18 here instead of 21, and the cancel flag is 49 instead
            ' of 54.
            Case GEDObjetTypes.Fichier, GEDObjetTypes.Email
                If Not myReader.IsDBNull(10) Then
                    entity.TitreObjet = BaseDAL.EncodeString(myReader.GetString(10))
                End If
                If Not myReader.IsDBNull(11) Then
                    entity.DescriptionDocumentPhysique = BaseDAL.EncodeString(myReader.GetString(11))
                End If
                If Not myReader.IsDBNull(12) Then
                    entity.IdDocumentPhysique = myReader.GetInt64(12)
                End If
                If Not myReader.IsDBNull(13) Then
                    entity.DateCreation = myReader.GetDateTime(13)
                End If
                If Not myReader.IsDBNull(14) Then
                    entity.CodeUnitAdmin = BaseDAL.EncodeString(myReader.GetString(14))
                End If
                If Not myReader.IsDBNull(15) Then
                    entity.UniteAdm_Description = BaseDAL.EncodeString(myReader.GetString(15))
                End If
                If Not myReader.IsDBNull(16) Then
                    entity.TitreTache = BaseDAL.EncodeString(myReader.GetString(16))
                End If
                If Not myReader.IsDBNull(17) Then
                    entity.DescriptionTache = BaseDAL.EncodeString(myReader.GetString(17))
                End If

                If Not myReader.IsDBNull(18) Then
                    entity.IdTache = myReader.GetInt64(18)
                End If

                If Not myReader.IsDBNull(19) Then
                    ' Same Decimal-to-Int32 rounding as the DossierPhysique branch, read from
                    ' column 19 instead of 22.
                    entity.RangTache = Convert.ToInt32(myReader.GetDecimal(19))
                End If

                If Not myReader.IsDBNull(20) Then
                    entity.IdTypeTache = myReader.GetInt64(20)
                End If
                If Not myReader.IsDBNull(21) Then
                    entity.IdAuteur = myReader.GetInt64(21)
                End If
                If Not myReader.IsDBNull(22) Then
                    entity.DateTransmission = myReader.GetDateTime(22)
                End If
                If Not myReader.IsDBNull(23) Then
                    entity.DateEcheanceRef = myReader.GetDateTime(23)
                End If
                If Not myReader.IsDBNull(24) Then
                    entity.DateReport = myReader.GetDateTime(24)
                End If
                If Not myReader.IsDBNull(25) Then
                    entity.DateCompletee = myReader.GetDateTime(25)
                End If
                If Not myReader.IsDBNull(26) Then
                    entity.RemarquesTache = BaseDAL.EncodeString(myReader.GetString(26))
                End If
                If Not myReader.IsDBNull(27) Then
                    entity.TypeTache = BaseDAL.EncodeString(myReader.GetString(27))
                End If
                If Not myReader.IsDBNull(28) Then
                    entity.NomDe = BaseDAL.EncodeString(myReader.GetString(28))
                End If
                If Not myReader.IsDBNull(29) Then
                    entity.PrenomDe = BaseDAL.EncodeString(myReader.GetString(29))
                End If
                If Not myReader.IsDBNull(30) Then
                    entity.NomA = BaseDAL.EncodeString(myReader.GetString(30))
                End If
                If Not myReader.IsDBNull(31) Then
                    entity.PrenomA = BaseDAL.EncodeString(myReader.GetString(31))
                End If
                If Not myReader.IsDBNull(32) Then
                    entity.TitreMeta = BaseDAL.EncodeString(myReader.GetString(32))
                End If
                If Not myReader.IsDBNull(33) Then
                    entity.ValeurMeta = BaseDAL.EncodeString(myReader.GetString(33))
                End If
                If Not myReader.IsDBNull(34) Then
                    ' The unit columns sit at 34 and 35 here instead of 37 and 38, and still go
                    ' through GetUAUsager.
                    entity.UAUsagerDe = GetUAUsager(BaseDAL.EncodeString(myReader.GetString(34)))
                End If
                If Not myReader.IsDBNull(35) Then
                    entity.UAUsagerA = GetUAUsager(BaseDAL.EncodeString(myReader.GetString(35)))
                End If
                If Not myReader.IsDBNull(36) Then
                    entity.FonctionDe = BaseDAL.EncodeString(myReader.GetString(36))
                End If
                If Not myReader.IsDBNull(37) Then
                    entity.FonctionA = BaseDAL.EncodeString(myReader.GetString(37))
                End If

                If Not myReader.IsDBNull(38) Then
                    entity.CC = BaseDAL.EncodeString(myReader.GetString(38))
                End If

                If Not myReader.IsDBNull(39) Then
                    entity.LLevel = Convert.ToInt32(myReader.GetDecimal(39))
                End If

                If Not myReader.IsDBNull(40) Then
                    entity.IdTacheParent = myReader.GetInt64(40)
                End If

                If Not myReader.IsDBNull(41) Then
                    entity.IdTachePrinc = myReader.GetInt64(41)
                End If

                If Not myReader.IsDBNull(42) Then
                    entity.RemarquesTachePrinc = BaseDAL.EncodeString(myReader.GetString(42))
                End If

                If Not myReader.IsDBNull(43) Then
                    entity.DateTransmissionPrinc = myReader.GetDateTime(43)
                End If

                If Not myReader.IsDBNull(44) Then
                    entity.DateEcheanceRefPrinc = myReader.GetDateTime(44)
                End If

                If Not myReader.IsDBNull(45) Then
                    entity.DateReportPrinc = myReader.GetDateTime(45)
                End If

                If Not myReader.IsDBNull(46) Then
                    entity.DateCompleteePrinc = myReader.GetDateTime(46)
                End If

                If Not myReader.IsDBNull(47) Then
                    ' Task number read from column 47 here. It feeds the same TaskNumber rule as
                    ' column 52 in the DossierPhysique branch.
                    taskNumber = myReader.GetInt64(47)
                End If

                If Not myReader.IsDBNull(48) Then
                    entity.GroupTaskNumber = myReader.GetInt64(48)
                End If

                If Not myReader.IsDBNull(49) Then
                    ' Cancel flag read from column 49 in this layout.
                    isAnnule = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(myReader.GetString(49)))
                End If

                ' Fields this layout does not supply are forced to neutral values, so file and
                ' email rows always carry a zero volume, a zero folder id and empty texts for
                ' these fields.
                entity.Volume = 0
                entity.TypeExemplaire = String.Empty
                entity.ConfidentialityDescriptionDocumentPhysique = String.Empty
                entity.IdDossierPhysique = 0
                DirectCast(entity, GEDObjet).Titre = String.Empty

        End Select

        'Affectation de TaskNumber
        If entity.IdTacheParent = 0 Then
            ' A task without a parent (IdTacheParent 0, including a null column) uses the query's
            ' task number. A child task uses its own rank instead. For example, parent 0 with
            ' column 52 = 7 gives TaskNumber 7, and parent 15 with RangTache 2 gives TaskNumber 2.
            entity.TaskNumber = taskNumber
        Else
            entity.TaskNumber = entity.RangTache
        End If

        ' Copied unchanged from the caller. Nothing in this method reads it.
        entity.TaskNumberActivate = taskNumberActivate

        'Affectation de IdTacheTri
        If entity.LLevel = 3 Then
            ' Level-3 rows sort under their parent task's id, and every other level sorts under
            ' its own id. For example, LLevel 3, IdTache 40 and IdTacheParent 12 give IdTacheTri
            ' 12. With LLevel 2, the result is 40.
            entity.IdTacheTri = entity.IdTacheParent
        Else
            entity.IdTacheTri = entity.IdTache
        End If

        ' This query supplies none of these report fields, so each one is given an empty string
        ' instead of being left unset.
        entity.IndexSpecialiseELVILIA = String.Empty
        entity.DestinataireELVILIA = String.Empty
        entity.RepondantELVILIA = String.Empty
        entity.SignataireELVILIA = String.Empty
        entity.CodeSuiviELVILIA = String.Empty
        entity.Organisme = String.Empty
        entity.NomAuteur = String.Empty

        'On vide la Titredefonction car on ne devait pas utiliser le champs puisqu'il est en fait équivalent de Fonctionde 
        entity.Titredefonction = String.Empty

        entity.TransmisDe = String.Empty
        entity.TransmisA = String.Empty
        entity.Remarque = String.Empty
        entity.MemoDocument = String.Empty
        entity.ModeReceptionELVILIA = String.Empty
        entity.Appelation = String.Empty
        entity.DossierBSM = String.Empty
        entity.SyGID_SC = String.Empty
        entity.Adresse = String.Empty
        entity.Ville = String.Empty
        entity.Province = String.Empty
        entity.CodePostal = String.Empty
        entity.Pays = String.Empty
        entity.Telephone = String.Empty
        entity.Telecopieur = String.Empty
        entity.Courriel = String.Empty
        entity.Langue = String.Empty
        entity.LangueCorr = String.Empty
        entity.EvenementELVILIA = String.Empty
        entity.CodeGeographique = String.Empty

        ' Checked only after the entity has been fully mapped. A cancelled row is built and then
        ' dropped, and the caller receives Nothing.
        If isAnnule Then
            'Si l'objet est annulé on le retourne pas en résultat
            entity = Nothing
        End If

        ' assignation du résultat de la requête
        myReader = Nothing

        ' Clearing myReader above only clears the local alias. The caller's reader stays open and
        ' on the same row.
        Return entity
    End Function

    ''' <summary>
    ''' Assigne les valeurs appropriés aux proriétés de la classe 
    ''' concernée à partir du resultat SQL
    ''' </summary>
    ''' <param name="objReader">resultat SQL</param>
    ''' <param name="oSession">Session appelante</param>
    Private Function CreateAvisRelanceFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal typeObjet As Integer, ByVal usagerDeA As String, ByVal taskNumberActivate As Boolean) As DossierPhysiqueReportEntity

        ' instanciation de l'entité concernée
        Dim entity As New DossierPhysiqueReportEntity()
        ' The unit code and its description are kept in locals so they can be joined into a single
        ' display value once both are known.
        Dim uaDe As String = String.Empty
        Dim descrUaDe As String = String.Empty
        Dim uaAu As String = String.Empty
        Dim descrUaAu As String = String.Empty

        ' Same defaults as in the correspondence mapper. Task number is 0 and the cancel flag is
        ' False when their columns are null.
        Dim taskNumber As Int64 = 0
        Dim isAnnule As Boolean

        Dim myReader As OracleDataReader = objReader

        entity.OSession = oSession
        entity.TypeObjet = typeObjet
        ' UsagerDeA comes from the caller, not from the reader, and is stored as given.
        entity.UsagerDeA = usagerDeA

        ' This query has a single 35-column layout (0 to 34) with no branch on typeObjet. Its
        ' ordinals differ from both correspondence layouts, for example IdTache is column 6 here.
        If Not myReader.IsDBNull(0) Then
            DirectCast(entity, GEDObjet).IdConvention = myReader.GetInt64(0)
        End If
        If Not myReader.IsDBNull(1) Then
            entity.Convention = BaseDAL.EncodeString(myReader.GetString(1))
        End If
        If Not myReader.IsDBNull(2) Then
            entity.TitreObjet = BaseDAL.EncodeString(myReader.GetString(2))
        End If
        If Not myReader.IsDBNull(3) Then
            entity.IdDocumentPhysique = myReader.GetInt64(3)
        End If
        If Not myReader.IsDBNull(4) Then
            entity.CodeUnitAdmin = BaseDAL.EncodeString(myReader.GetString(4))
        End If
        If Not myReader.IsDBNull(5) Then
            entity.UniteAdm_Description = BaseDAL.EncodeString(myReader.GetString(5))
        End If
        If Not myReader.IsDBNull(6) Then
            entity.IdTache = myReader.GetInt64(6)
        End If

        If Not myReader.IsDBNull(7) Then
            ' Decimal rank rounded to Int32, with ties going to the even number as in the other
            ' mapper.
            entity.RangTache = Convert.ToInt32(myReader.GetDecimal(7))
        End If

        If Not myReader.IsDBNull(8) Then
            entity.IdTypeTache = myReader.GetInt64(8)
        End If
        If Not myReader.IsDBNull(9) Then
            entity.IdAuteur = myReader.GetInt64(9)
        End If
        If Not myReader.IsDBNull(10) Then
            entity.DateTransmission = myReader.GetDateTime(10)
        End If
        ' A date in column 12 takes priority and fills both DateEcheanceRef and DateReport. Column
        ' 11 is used only when column 12 is null, and then only DateEcheanceRef is set. For
        ' example, column 11 = 1 March and column 12 = 15 March give 15 March in both fields.
        If Not myReader.IsDBNull(12) Then
            entity.DateEcheanceRef = myReader.GetDateTime(12)
            entity.DateReport = myReader.GetDateTime(12)
        ElseIf Not myReader.IsDBNull(11) Then
            entity.DateEcheanceRef = myReader.GetDateTime(11)
        End If
        If Not myReader.IsDBNull(13) Then
            entity.DateCompletee = myReader.GetDateTime(13)
        End If
        If Not myReader.IsDBNull(14) Then
            entity.RemarquesTache = BaseDAL.EncodeString(myReader.GetString(14))
        End If
        If Not myReader.IsDBNull(15) Then
            entity.TypeTache = BaseDAL.EncodeString(myReader.GetString(15))
        End If
        If Not myReader.IsDBNull(16) Then
            entity.TitreMeta = BaseDAL.EncodeString(myReader.GetString(16))
        End If
        If Not myReader.IsDBNull(17) Then
            entity.ValeurMeta = BaseDAL.EncodeString(myReader.GetString(17))
        End If
        If Not myReader.IsDBNull(18) Then
            entity.NomDe = BaseDAL.EncodeString(myReader.GetString(18))
        End If
        If Not myReader.IsDBNull(19) Then
            entity.PrenomDe = BaseDAL.EncodeString(myReader.GetString(19))
        End If
        If Not myReader.IsDBNull(20) Then
            entity.FonctionDe = BaseDAL.EncodeString(myReader.GetString(20))
        End If
        If Not myReader.IsDBNull(21) Then
            ' A null code becomes an empty string, so the joining test below treats a missing
            ' column and an empty value the same way.
            uaDe = BaseDAL.EncodeString(myReader.GetString(21))
        Else
            uaDe = String.Empty
        End If
        If Not myReader.IsDBNull(22) Then
            descrUaDe = BaseDAL.EncodeString(myReader.GetString(22))
        Else
            descrUaDe = String.Empty
        End If

        ' The "code - description" value is built only when both parts are non-empty. For example,
        ' "A12" and "Finance" give "A12 - Finance". If either part is missing, UAUsagerDe is left
        ' unset.
        If Not String.IsNullOrEmpty(uaDe) And Not String.IsNullOrEmpty(descrUaDe) Then
            entity.UAUsagerDe = uaDe + " - " + descrUaDe
        End If

        If Not myReader.IsDBNull(23) Then
            entity.NomA = BaseDAL.EncodeString(myReader.GetString(23))
        End If
        If Not myReader.IsDBNull(24) Then
            entity.PrenomA = BaseDAL.EncodeString(myReader.GetString(24))
        End If
        If Not myReader.IsDBNull(25) Then
            entity.FonctionA = BaseDAL.EncodeString(myReader.GetString(25))
        End If
        If Not myReader.IsDBNull(26) Then
            ' Recipient-side unit code, handled like the sender-side code above: null becomes an
            ' empty string.
            uaAu = BaseDAL.EncodeString(myReader.GetString(26))
        Else
            uaAu = String.Empty
        End If

        If Not myReader.IsDBNull(27) Then
            descrUaAu = BaseDAL.EncodeString(myReader.GetString(27))
        Else
            descrUaAu = String.Empty
        End If

        ' Same joining rule for the recipient's unit. For example, "B07" with an empty description
        ' leaves UAUsagerA unset.
        If Not String.IsNullOrEmpty(uaAu) And Not String.IsNullOrEmpty(descrUaAu) Then
            entity.UAUsagerA = uaAu + " - " + descrUaAu
        End If

        If Not myReader.IsDBNull(28) Then
            ' The parent id must be read before both the IdTacheTri and TaskNumber rules below,
            ' because both rules test it. It stays 0 when the column is null.
            entity.IdTacheParent = myReader.GetInt64(28)
        End If

        If Not myReader.IsDBNull(29) Then
            entity.TitreTache = BaseDAL.EncodeString(myReader.GetString(29))
        End If

        If Not myReader.IsDBNull(30) Then
            ' LLevel is read before the sort rule that depends on it.
            entity.LLevel = Convert.ToInt32(myReader.GetDecimal(30))
        End If

        'Gestion Id.tache_tri
        'Si LLevel = 3, on utilise l'ID de la T-P dans Id_tache_tri
        'Sinon on utilise l'Id de la T-CC
        If entity.LLevel = 3 Then
            ' For example, LLevel 3 with IdTacheParent 12 gives IdTacheTri 12. Level 1 or 2 with
            ' IdTache 40 gives 40. A null LLevel column leaves LLevel at its default and falls
            ' into the Else branch.
            entity.IdTacheTri = entity.IdTacheParent
        Else
            entity.IdTacheTri = entity.IdTache
        End If

        If Not myReader.IsDBNull(31) Then
            entity.IdTachePrinc = myReader.GetInt64(31)
        End If

        If Not myReader.IsDBNull(32) Then
            ' Group number copied straight from column 32. It is not used in any rule in this
            ' method.
            entity.GroupTaskNumber = myReader.GetInt64(32)
        End If

        If Not myReader.IsDBNull(33) Then
            ' Task number from column 33. It is used only if the task turns out to have no parent.
            taskNumber = myReader.GetInt64(33)
        End If

        If Not myReader.IsDBNull(34) Then
            ' Cancel flag from column 34, converted the same way as in the correspondence mapper.
            isAnnule = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(myReader.GetString(34)))
        End If

        If entity.IdTacheParent = 0 Then
            ' Same rule as the correspondence mapper. For example, parent 0 with column 33 = 5
            ' gives TaskNumber 5, and parent 9 with RangTache 3 gives 3.
            entity.TaskNumber = taskNumber
        Else
            entity.TaskNumber = entity.RangTache
        End If

        ' Passed through unchanged for the report to use.
        entity.TaskNumberActivate = taskNumberActivate

        ' Only these two fields are cleared here. The other fields that the correspondence mapper
        ' blanks are left as the entity sets them.
        entity.NomAuteur = String.Empty
        entity.SyGIDSC = String.Empty

        ' As in the correspondence mapper, the entity is built in full and only then dropped, so
        ' callers must handle a Nothing return for cancelled rows.
        If isAnnule Then
            'Si l'objet est annulé on le retourne pas en résultat
            entity = Nothing
        End If

        ' assignation du résultat de la requête
        myReader = Nothing

        ' Returns the mapped entity, or Nothing for a cancelled row. The caller's reader is left
        ' untouched.
        Return entity
    End Function

#End Region

End Class
