' Turns the current row of an open SqlDataReader into a DossierPhysiqueReportEntity, with one
' private helper for each report row layout: iconographic folders, deliberation folders,
' bibliographic references, catalog folders and correspondence/task entries. Each helper reads
' columns by fixed ordinal and skips NULL columns, so the entity keeps whatever value it starts
' with for those. Text passes through EncodeString before it is stored. The caller owns the reader
' and must have moved it onto a row before calling; no helper advances, closes or disposes it. The
' correspondence helper also builds a full calendar class code, derives task numbering and a task
' sort key, blanks fields that its queries never supply, and can return Nothing for hidden tasks.
#Region "Imports"

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.DAL
Imports System.Data.SqlClient
Imports System.Text
Imports System.Exception
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED


#End Region

Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Methodes privees"

    ''' <summary>
    ''' Maps a 10-column iconographic row (ordinals 0 to 9): convention, title, description, opening
    ''' date, closing date, admin unit code and description, cote, author and remarks. The query
    ''' feeding it must return exactly this order, because nothing is looked up by column name.
    ''' </summary>
    Private Function CreateDossiersIconographiquesFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As DossierPhysiqueReportEntity

        Dim DossierPhysiqueReport As New DossierPhysiqueReportEntity
        Dim dataReader As SqlDataReader = objReader

        ' The caller's session is attached before any column is read, so the entity carries it
        ' even when every column is NULL.
        DossierPhysiqueReport.OSession = oSession

        ' GetString throws on a NULL value, so each column is tested with IsDBNull first; a NULL
        ' column leaves the property at the entity's initial value instead of setting it to an
        ' empty string.
        If Not dataReader.IsDBNull(0) Then
            DossierPhysiqueReport.Convention = EncodeString(dataReader.GetString(0))
        End If

        If Not dataReader.IsDBNull(1) Then
            ' DirectCast to GEDObjet binds the assignment to the member as declared on GEDObjet,
            ' so it reaches that member even if the entity declares one with the same name.
            DirectCast(DossierPhysiqueReport, GEDObjet).Titre = EncodeString(dataReader.GetString(1))
        End If

        If Not dataReader.IsDBNull(2) Then
            DirectCast(DossierPhysiqueReport, GEDObjet).Description = EncodeString(dataReader.GetString(2))
        End If

        If Not dataReader.IsDBNull(3) Then
            ' GetDateTime needs a date-typed column; if the query returned this column as text, it
            ' would throw InvalidCastException rather than parse it.
            DossierPhysiqueReport.DateOuverture = dataReader.GetDateTime(3)
        End If

        If Not dataReader.IsDBNull(4) Then
            DossierPhysiqueReport.DateFermeture = dataReader.GetDateTime(4)
        End If

        If Not dataReader.IsDBNull(5) Then
            DossierPhysiqueReport.CodeUnitAdmin = EncodeString(dataReader.GetString(5))
        End If

        If Not dataReader.IsDBNull(6) Then
            DossierPhysiqueReport.UniteAdm_Description = EncodeString(dataReader.GetString(6))
        End If

        If Not dataReader.IsDBNull(7) Then
            DossierPhysiqueReport.Cote = EncodeString(dataReader.GetString(7))
        End If


        If Not dataReader.IsDBNull(8) Then
            DossierPhysiqueReport.Auteur = EncodeString(dataReader.GetString(8))
        End If

        If Not dataReader.IsDBNull(9) Then
            DossierPhysiqueReport.Remarques = EncodeString(dataReader.GetString(9))
        End If

        ' Only the local copy is cleared; the ByRef parameter objReader is a separate variable, so
        ' the caller's reader stays open and on the same row.
        dataReader = Nothing
        Return DossierPhysiqueReport

    End Function

    ''' <summary>
    ''' Maps a 10-column deliberation row. It shares ordinals 0 to 2 with the iconographic layout,
    ''' but here the admin unit code and description sit at 3 and 4, and the only date,
    ''' DateDeliberation, is the last column (9).
    ''' </summary>
    Private Function CreateDossiersDeliberationProcesVerbauxFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As DossierPhysiqueReportEntity

        Dim DossierPhysiqueReport As New DossierPhysiqueReportEntity
        Dim dataReader As SqlDataReader = objReader

        DossierPhysiqueReport.OSession = oSession

        If Not dataReader.IsDBNull(0) Then
            DossierPhysiqueReport.Convention = EncodeString(dataReader.GetString(0))
        End If


        If Not dataReader.IsDBNull(1) Then
            DirectCast(DossierPhysiqueReport, GEDObjet).Titre = EncodeString(dataReader.GetString(1))
        End If

        If Not dataReader.IsDBNull(2) Then
            DirectCast(DossierPhysiqueReport, GEDObjet).Description = EncodeString(dataReader.GetString(2))
        End If

        If Not dataReader.IsDBNull(3) Then
            DossierPhysiqueReport.CodeUnitAdmin = EncodeString(dataReader.GetString(3))
        End If

        If Not dataReader.IsDBNull(4) Then
            DossierPhysiqueReport.UniteAdm_Description = EncodeString(dataReader.GetString(4))
        End If

        If Not dataReader.IsDBNull(5) Then
            DossierPhysiqueReport.Cote = EncodeString(dataReader.GetString(5))
        End If

        If Not dataReader.IsDBNull(6) Then
            ' Avis, Descripteur and Idendificateur are read only by this layout; the other helpers
            ' leave them at the entity's initial values.
            DossierPhysiqueReport.Avis = EncodeString(dataReader.GetString(6))
        End If

        If Not dataReader.IsDBNull(7) Then
            DossierPhysiqueReport.Descripteur = EncodeString(dataReader.GetString(7))
        End If


        If Not dataReader.IsDBNull(8) Then
            DossierPhysiqueReport.Idendificateur = EncodeString(dataReader.GetString(8))
        End If

        If Not dataReader.IsDBNull(9) Then
            ' Unlike the iconographic layout, this row has no opening or closing dates, so
            ' DateOuverture and DateFermeture stay untouched.
            DossierPhysiqueReport.DateDeliberation = dataReader.GetDateTime(9)
        End If

        dataReader = Nothing
        Return DossierPhysiqueReport


    End Function

    ''' <summary>
    ''' Maps a 4-column bibliographic row: convention, title, author and AdrBiblio. Description,
    ''' dates and cote are not read, so they keep the entity's initial values.
    ''' </summary>
    Private Function CreateReferencesBibliographiquesFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As DossierPhysiqueReportEntity

        Dim DossierPhysiqueReport As New DossierPhysiqueReportEntity
        Dim dataReader As SqlDataReader = objReader

        DossierPhysiqueReport.OSession = oSession

        If Not dataReader.IsDBNull(0) Then
            DossierPhysiqueReport.Convention = EncodeString(dataReader.GetString(0))
        End If


        If Not dataReader.IsDBNull(1) Then
            DirectCast(DossierPhysiqueReport, GEDObjet).Titre = EncodeString(dataReader.GetString(1))
        End If

        If Not dataReader.IsDBNull(2) Then
            DossierPhysiqueReport.Auteur = EncodeString(dataReader.GetString(2))
        End If

        If Not dataReader.IsDBNull(3) Then
            DossierPhysiqueReport.AdrBiblio = EncodeString(dataReader.GetString(3))
        End If

        dataReader = Nothing
        Return DossierPhysiqueReport


    End Function

    ''' <summary>
    ''' Maps a 5-column catalog row: convention, title, author, AnneeAcquisPubli and cote.
    ''' </summary>
    Private Function CreateDossiersCatalographiquesFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As DossierPhysiqueReportEntity

        Dim DossierPhysiqueReport As New DossierPhysiqueReportEntity
        Dim dataReader As SqlDataReader = objReader

        DossierPhysiqueReport.OSession = oSession

        If Not dataReader.IsDBNull(0) Then
            DossierPhysiqueReport.Convention = EncodeString(dataReader.GetString(0))
        End If

        If Not dataReader.IsDBNull(1) Then
            DirectCast(DossierPhysiqueReport, GEDObjet).Titre = EncodeString(dataReader.GetString(1))
        End If

        If Not dataReader.IsDBNull(2) Then
            DossierPhysiqueReport.Auteur = EncodeString(dataReader.GetString(2))
        End If

        If Not dataReader.IsDBNull(3) Then
            ' AnneeAcquisPubli is read with GetString, so the query must return it as text; a
            ' numeric column here would throw InvalidCastException.
            DossierPhysiqueReport.AnneeAcquisPubli = EncodeString(dataReader.GetString(3))
        End If

        If Not dataReader.IsDBNull(4) Then
            DossierPhysiqueReport.Cote = EncodeString(dataReader.GetString(4))
        End If


        dataReader = Nothing
        Return DossierPhysiqueReport


    End Function

    ''' <summary>
    ''' Builds a correspondence/task entry. Columns 0-9 are common to every typeObjet. From column
    ''' 10 on, the layout depends on typeObjet. DocumentPhysique expects 55 columns (0-54).
    ''' Fichier and Email expect 50 (0-49), because five document-only columns are absent
    ''' and the rest shift down. For any other typeObjet, nothing past column 9 is read. Returns
    ''' Nothing when the row's hidden-task flag is set, so callers must skip Nothing results.
    ''' </summary>
    Private Function CreateCorrespondancesFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader, typeObjet As Integer, taskNumberActivate As Boolean) As DossierPhysiqueReportEntity

        ' Columns 0 to 9 are read for every typeObjet; everything after the Select Case below runs
        ' for all types, including those with no branch.
        Dim documentPhysiqueReport As New DossierPhysiqueReportEntity
        Dim dataReader As SqlDataReader = objReader

        ' These three Long locals default to 0, so a NULL calendar column reaches
        ' FormaterCodeClassComplet as 0 rather than being skipped.
        Dim NiveauAbstraction As Long
        Dim NiveauHierarchique As Long
        Dim EtapeCycleVie As Long
        ' Defaults to False and is set only from column 54 (document) or 49 (file or email), so
        ' rows of any other type are never dropped as hidden.
        Dim tacheCachee As Boolean

        documentPhysiqueReport.OSession = oSession


        ' TypeObjet comes from the argument, not from the row. The caller must pass the type that
        ' matches the query's column layout; a mismatch reads the wrong ordinals or fails on a
        ' type cast.
        documentPhysiqueReport.TypeObjet = typeObjet


        If Not dataReader.IsDBNull(0) Then
            ' IdConvention is read here because it is one of the inputs passed to
            ' FormaterCodeClassComplet below.
            DirectCast(documentPhysiqueReport, GEDObjet).IdConvention = dataReader.GetInt64(0)
        End If

        If Not dataReader.IsDBNull(1) Then
            documentPhysiqueReport.Convention = EncodeString(dataReader.GetString(1))
        End If

        If Not dataReader.IsDBNull(2) Then
            documentPhysiqueReport.TitreCodeClass = EncodeString(dataReader.GetString(2))
        End If

        If Not dataReader.IsDBNull(3) Then
            documentPhysiqueReport.ConfidentialityDescriptionDossierPhysique = EncodeString(dataReader.GetString(3))
        End If

        If Not dataReader.IsDBNull(4) Then
            documentPhysiqueReport.CodeClass = EncodeString(dataReader.GetString(4))
        End If

        If Not dataReader.IsDBNull(5) Then
            ' Support arrives as a bigint id and is stored as its decimal text, for example 3
            ' becomes "3".
            documentPhysiqueReport.Support = CStr(dataReader.GetInt64(5))
        End If

        If Not dataReader.IsDBNull(6) Then
            documentPhysiqueReport.NumeroSequence = EncodeString(dataReader.GetString(6))
        End If

        'Récupération des valeurs du calendrier sur le niveau Classe
        If Not dataReader.IsDBNull(7) Then
            NiveauAbstraction = dataReader.GetInt64(7)
        End If

        'Récupération des valeurs du calendrier sur le niveau Classe
        If Not dataReader.IsDBNull(8) Then
            NiveauHierarchique = dataReader.GetInt64(8)
        End If

        'Récupération des valeurs du calendrier sur le niveau Classe
        If Not dataReader.IsDBNull(9) Then
            EtapeCycleVie = dataReader.GetInt64(9)
        End If

        ' Runs only after columns 0 to 9 are read, because it needs CodeClass, the three calendar
        ' values, IdConvention and NumeroSequence. It is passed this class's Session member, not
        ' the oSession argument.
        documentPhysiqueReport.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(documentPhysiqueReport.CodeClass, NiveauAbstraction, NiveauHierarchique, EtapeCycleVie, DirectCast(documentPhysiqueReport, GEDObjet).IdConvention, documentPhysiqueReport.NumeroSequence, Session)


        ' Holds the group number from column 52 (document) or 47 (file or email). It is not stored
        ' on the entity directly; it becomes TaskNumber only for top-level tasks, further down.
        ' For other types, or when the column is NULL, it stays 0.
        Dim GroupTaskNumberAux As Long = 0


        ' The branch picks the ordinal map for columns 10 and up. Any typeObjet other than these
        ' three skips straight to the shared steps with only columns 0 to 9 filled.
        Select Case typeObjet
            Case GEDObjetTypes.DocumentPhysique
                If Not dataReader.IsDBNull(10) Then
                    ' The column is read with GetDecimal, so it must be numeric. Convert.ToInt64
                    ' rounds to the nearest whole number, with halves going to the even neighbour
                    ' (2.5 becomes 2, 3.5 becomes 4), and throws OverflowException beyond the
                    ' Int64 range.
                    documentPhysiqueReport.Volume = Convert.ToInt64(dataReader.GetDecimal(10))
                End If

                If Not dataReader.IsDBNull(11) Then
                    Dim Exemplaire As String = EncodeString(dataReader.GetString(11))
                    ' Any value other than "S" or "P" leaves TypeExemplaire at the entity's
                    ' default rather than empty.
                    Select Case Exemplaire

                        Case "S"
                            documentPhysiqueReport.TypeExemplaire = "S - Secondaire"

                        Case "P"
                            documentPhysiqueReport.TypeExemplaire = "P - Principal"


                    End Select
                Else
                    ' A NULL column forces an empty string, which differs from the unknown-code
                    ' case above.
                    documentPhysiqueReport.TypeExemplaire = String.Empty
                End If

                If Not dataReader.IsDBNull(12) Then
                    documentPhysiqueReport.TitreObjet = EncodeString(dataReader.GetString(12))
                End If

                If Not dataReader.IsDBNull(13) Then
                    documentPhysiqueReport.DescriptionDocumentPhysique = EncodeString(dataReader.GetString(13))
                End If

                If Not dataReader.IsDBNull(14) Then
                    documentPhysiqueReport.ConfidentialityDescriptionDocumentPhysique = EncodeString(dataReader.GetString(14))
                End If

                If Not dataReader.IsDBNull(15) Then
                    documentPhysiqueReport.IdDocumentPhysique = dataReader.GetInt64(15)
                End If

                If Not dataReader.IsDBNull(16) Then
                    documentPhysiqueReport.DateCreation = dataReader.GetDateTime(16)
                End If

                If Not dataReader.IsDBNull(17) Then
                    documentPhysiqueReport.CodeUnitAdmin = EncodeString(dataReader.GetString(17))
                End If

                If Not dataReader.IsDBNull(18) Then
                    documentPhysiqueReport.UniteAdm_Description = EncodeString(dataReader.GetString(18))
                End If

                If Not dataReader.IsDBNull(19) Then
                    documentPhysiqueReport.TitreTache = EncodeString(dataReader.GetString(19))
                End If

                If Not dataReader.IsDBNull(20) Then
                    documentPhysiqueReport.DescriptionTache = EncodeString(dataReader.GetString(20))
                End If

                If Not dataReader.IsDBNull(21) Then
                    documentPhysiqueReport.IdTache = dataReader.GetInt64(21)
                End If

                If Not dataReader.IsDBNull(22) Then
                    ' The decimal is narrowed to Int32 before widening to Long, so a rank outside
                    ' the Int32 range throws OverflowException even though RangTache holds a Long.
                    ' Fractions round to even, for example 1.5 becomes 2 and 2.5 becomes 2.
                    documentPhysiqueReport.RangTache = CLng(Convert.ToInt32(dataReader.GetDecimal(22)))
                End If

                If Not dataReader.IsDBNull(23) Then
                    documentPhysiqueReport.IdTypeTache = dataReader.GetInt64(23)
                End If

                If Not dataReader.IsDBNull(24) Then
                    documentPhysiqueReport.IdAuteur = dataReader.GetInt64(24)
                End If

                If Not dataReader.IsDBNull(25) Then
                    documentPhysiqueReport.DateTransmission = dataReader.GetDateTime(25)
                End If

                If Not dataReader.IsDBNull(26) Then
                    documentPhysiqueReport.DateEcheanceRef = dataReader.GetDateTime(26)
                End If

                If Not dataReader.IsDBNull(27) Then
                    documentPhysiqueReport.DateReport = dataReader.GetDateTime(27)
                End If

                If Not dataReader.IsDBNull(28) Then
                    documentPhysiqueReport.DateCompletee = dataReader.GetDateTime(28)
                End If


                If Not dataReader.IsDBNull(29) Then
                    documentPhysiqueReport.RemarquesTache = EncodeString(dataReader.GetString(29))
                End If

                If Not dataReader.IsDBNull(30) Then
                    documentPhysiqueReport.TypeTache = EncodeString(dataReader.GetString(30))
                End If

                If Not dataReader.IsDBNull(31) Then
                    documentPhysiqueReport.NomDe = EncodeString(dataReader.GetString(31))
                End If

                If Not dataReader.IsDBNull(32) Then
                    documentPhysiqueReport.PrenomDe = EncodeString(dataReader.GetString(32))
                End If

                If Not dataReader.IsDBNull(33) Then
                    documentPhysiqueReport.NomA = EncodeString(dataReader.GetString(33))
                End If

                If Not dataReader.IsDBNull(34) Then
                    documentPhysiqueReport.PrenomA = EncodeString(dataReader.GetString(34))
                End If

                If Not dataReader.IsDBNull(35) Then
                    documentPhysiqueReport.TitreMeta = EncodeString(dataReader.GetString(35))
                End If

                If Not dataReader.IsDBNull(36) Then
                    documentPhysiqueReport.ValeurMeta = EncodeString(dataReader.GetString(36))
                End If

                If Not dataReader.IsDBNull(37) Then
                    ' The sender (De) and recipient (A) user columns are both encoded first and
                    ' then passed to GetUAUsager, so GetUAUsager always receives encoded text.
                    documentPhysiqueReport.UAUsagerDe = GetUAUsager(EncodeString(dataReader.GetString(37)))
                End If

                If Not dataReader.IsDBNull(38) Then
                    documentPhysiqueReport.UAUsagerA = GetUAUsager(EncodeString(dataReader.GetString(38)))
                End If

                If Not dataReader.IsDBNull(39) Then
                    documentPhysiqueReport.FonctionDe = EncodeString(dataReader.GetString(39))
                End If

                If Not dataReader.IsDBNull(40) Then
                    documentPhysiqueReport.FonctionA = EncodeString(dataReader.GetString(40))
                End If


                If Not dataReader.IsDBNull(41) Then
                    ' IdDossierPhysique and the GEDObjet Titre come from the row only for physical
                    ' documents; the file and email branch sets them to 0 and empty.
                    documentPhysiqueReport.IdDossierPhysique = dataReader.GetInt64(41)
                End If

                If Not dataReader.IsDBNull(42) Then
                    DirectCast(documentPhysiqueReport, GEDObjet).Titre = EncodeString(dataReader.GetString(42))
                End If


                If Not dataReader.IsDBNull(43) Then
                    documentPhysiqueReport.CC = EncodeString(dataReader.GetString(43))
                End If

                If Not dataReader.IsDBNull(44) Then
                    ' LLevel has the same Int32 narrowing as RangTache. Its value later decides
                    ' IdTacheTri, where 3 is the only special case.
                    documentPhysiqueReport.LLevel = CLng(Convert.ToInt32(dataReader.GetDecimal(44)))
                End If

                If Not dataReader.IsDBNull(45) Then
                    documentPhysiqueReport.IdTacheParent = dataReader.GetInt64(45)
                End If

                If Not dataReader.IsDBNull(46) Then
                    documentPhysiqueReport.IdTachePrinc = dataReader.GetInt64(46)
                End If

                If Not dataReader.IsDBNull(47) Then
                    documentPhysiqueReport.RemarquesTachePrinc = EncodeString(dataReader.GetString(47))
                End If


                If Not dataReader.IsDBNull(48) Then
                    documentPhysiqueReport.DateTransmissionPrinc = dataReader.GetDateTime(48)
                End If

                If Not dataReader.IsDBNull(49) Then
                    documentPhysiqueReport.DateEcheanceRefPrinc = dataReader.GetDateTime(49)
                End If

                If Not dataReader.IsDBNull(50) Then
                    documentPhysiqueReport.DateReportPrinc = dataReader.GetDateTime(50)
                End If

                If Not dataReader.IsDBNull(51) Then
                    documentPhysiqueReport.DateCompleteePrinc = dataReader.GetDateTime(51)
                End If

                If Not dataReader.IsDBNull(52) Then
                    ' Column 52 goes into the local group number and column 53 straight into
                    ' GroupTaskNumber; only the local can become TaskNumber.
                    GroupTaskNumberAux = dataReader.GetInt64(52)
                End If


                If Not dataReader.IsDBNull(53) Then
                    documentPhysiqueReport.GroupTaskNumber = dataReader.GetInt64(53)
                End If


                If Not dataReader.IsDBNull(54) Then
                    ' The character flag is turned into a Boolean by SetBooleanFromChar. It is
                    ' checked only at the end, after every column has been read.
                    tacheCachee = MssqlCommun.SetBooleanFromChar(EncodeString(dataReader.GetString(54)))
                End If


            ' Files and emails share one layout. It has the same fields as the document branch in
            ' the same order, minus Volume, TypeExemplaire, the document confidentiality,
            ' IdDossierPhysique and Titre. As a result, document ordinals 12 and 13 become 10 and
            ' 11, 15 to 40 shift down by 3 (15 becomes 12, 40 becomes 37), and 43 to 54 shift down
            ' by 5 (43 becomes 38, 54 becomes 49).
            Case GEDObjetTypes.Fichier, GEDObjetTypes.Email

                If Not dataReader.IsDBNull(10) Then
                    documentPhysiqueReport.TitreObjet = EncodeString(dataReader.GetString(10))
                End If

                If Not dataReader.IsDBNull(11) Then
                    documentPhysiqueReport.DescriptionDocumentPhysique = EncodeString(dataReader.GetString(11))
                End If

                If Not dataReader.IsDBNull(12) Then
                    documentPhysiqueReport.IdDocumentPhysique = dataReader.GetInt64(12)
                End If

                If Not dataReader.IsDBNull(13) Then
                    documentPhysiqueReport.DateCreation = dataReader.GetDateTime(13)
                End If

                If Not dataReader.IsDBNull(14) Then
                    documentPhysiqueReport.CodeUnitAdmin = EncodeString(dataReader.GetString(14))
                End If

                If Not dataReader.IsDBNull(15) Then
                    documentPhysiqueReport.UniteAdm_Description = EncodeString(dataReader.GetString(15))
                End If

                If Not dataReader.IsDBNull(16) Then
                    documentPhysiqueReport.TitreTache = EncodeString(dataReader.GetString(16))
                End If

                If Not dataReader.IsDBNull(17) Then
                    documentPhysiqueReport.DescriptionTache = EncodeString(dataReader.GetString(17))
                End If

                If Not dataReader.IsDBNull(18) Then
                    documentPhysiqueReport.IdTache = dataReader.GetInt64(18)
                End If

                If Not dataReader.IsDBNull(19) Then
                    documentPhysiqueReport.RangTache = CLng(Convert.ToInt32(dataReader.GetDecimal(19)))
                End If

                If Not dataReader.IsDBNull(20) Then
                    documentPhysiqueReport.IdTypeTache = dataReader.GetInt64(20)
                End If

                If Not dataReader.IsDBNull(21) Then
                    documentPhysiqueReport.IdAuteur = dataReader.GetInt64(21)
                End If

                If Not dataReader.IsDBNull(22) Then
                    documentPhysiqueReport.DateTransmission = dataReader.GetDateTime(22)
                End If

                If Not dataReader.IsDBNull(23) Then
                    documentPhysiqueReport.DateEcheanceRef = dataReader.GetDateTime(23)
                End If

                If Not dataReader.IsDBNull(24) Then
                    documentPhysiqueReport.DateReport = dataReader.GetDateTime(24)
                End If

                If Not dataReader.IsDBNull(25) Then
                    documentPhysiqueReport.DateCompletee = dataReader.GetDateTime(25)
                End If


                If Not dataReader.IsDBNull(26) Then
                    documentPhysiqueReport.RemarquesTache = EncodeString(dataReader.GetString(26))
                End If

                If Not dataReader.IsDBNull(27) Then
                    documentPhysiqueReport.TypeTache = EncodeString(dataReader.GetString(27))
                End If

                If Not dataReader.IsDBNull(28) Then
                    documentPhysiqueReport.NomDe = EncodeString(dataReader.GetString(28))
                End If

                If Not dataReader.IsDBNull(29) Then
                    documentPhysiqueReport.PrenomDe = EncodeString(dataReader.GetString(29))
                End If

                If Not dataReader.IsDBNull(30) Then
                    documentPhysiqueReport.NomA = EncodeString(dataReader.GetString(30))
                End If

                If Not dataReader.IsDBNull(31) Then
                    documentPhysiqueReport.PrenomA = EncodeString(dataReader.GetString(31))
                End If


                If Not dataReader.IsDBNull(32) Then
                    documentPhysiqueReport.TitreMeta = EncodeString(dataReader.GetString(32))
                End If

                If Not dataReader.IsDBNull(33) Then
                    documentPhysiqueReport.ValeurMeta = EncodeString(dataReader.GetString(33))
                End If


                If Not dataReader.IsDBNull(34) Then
                    documentPhysiqueReport.UAUsagerDe = GetUAUsager(EncodeString(dataReader.GetString(34)))
                End If

                If Not dataReader.IsDBNull(35) Then
                    documentPhysiqueReport.UAUsagerA = GetUAUsager(EncodeString(dataReader.GetString(35)))
                End If

                If Not dataReader.IsDBNull(36) Then
                    documentPhysiqueReport.FonctionDe = EncodeString(dataReader.GetString(36))
                End If

                If Not dataReader.IsDBNull(37) Then
                    documentPhysiqueReport.FonctionA = EncodeString(dataReader.GetString(37))
                End If


                If Not dataReader.IsDBNull(38) Then
                    documentPhysiqueReport.CC = EncodeString(dataReader.GetString(38))
                End If

                If Not dataReader.IsDBNull(39) Then
                    documentPhysiqueReport.LLevel = CLng(Convert.ToInt32(dataReader.GetDecimal(39)))
                End If

                If Not dataReader.IsDBNull(40) Then
                    documentPhysiqueReport.IdTacheParent = dataReader.GetInt64(40)
                End If

                If Not dataReader.IsDBNull(41) Then
                    documentPhysiqueReport.IdTachePrinc = dataReader.GetInt64(41)
                End If

                If Not dataReader.IsDBNull(42) Then
                    documentPhysiqueReport.RemarquesTachePrinc = EncodeString(dataReader.GetString(42))
                End If


                If Not dataReader.IsDBNull(43) Then
                    documentPhysiqueReport.DateTransmissionPrinc = dataReader.GetDateTime(43)
                End If

                If Not dataReader.IsDBNull(44) Then
                    documentPhysiqueReport.DateEcheanceRefPrinc = dataReader.GetDateTime(44)
                End If

                If Not dataReader.IsDBNull(45) Then
                    documentPhysiqueReport.DateReportPrinc = dataReader.GetDateTime(45)
                End If

                If Not dataReader.IsDBNull(46) Then
                    documentPhysiqueReport.DateCompleteePrinc = dataReader.GetDateTime(46)
                End If

                If Not dataReader.IsDBNull(47) Then
                    GroupTaskNumberAux = dataReader.GetInt64(47)
                End If

                If Not dataReader.IsDBNull(48) Then
                    documentPhysiqueReport.GroupTaskNumber = dataReader.GetInt64(48)
                End If


                If Not dataReader.IsDBNull(49) Then
                    tacheCachee = MssqlCommun.SetBooleanFromChar(EncodeString(dataReader.GetString(49)))
                End If

                ' The fields absent from this layout are set explicitly to 0 or an empty string,
                ' so file and email entries never keep the entity's initial values for them.
                documentPhysiqueReport.Volume = 0
                documentPhysiqueReport.TypeExemplaire = String.Empty
                documentPhysiqueReport.ConfidentialityDescriptionDocumentPhysique = String.Empty
                documentPhysiqueReport.IdDossierPhysique = 0
                DirectCast(documentPhysiqueReport, GEDObjet).Titre = String.Empty

        End Select


        ' A task with IdTacheParent 0 is top-level and takes the group number; a subtask takes its
        ' own rank. For example, parent 0 with column 52 = 7 gives TaskNumber 7, while parent 120
        ' with RangTache 2 gives TaskNumber 2.
        If documentPhysiqueReport.IdTacheParent = 0 Then
            documentPhysiqueReport.TaskNumber = GroupTaskNumberAux
        Else
            documentPhysiqueReport.TaskNumber = documentPhysiqueReport.RangTache
        End If


        ' The flag is copied onto the entity unchanged; this method uses it for nothing else.
        documentPhysiqueReport.TaskNumberActivate = taskNumberActivate

        ' A level-3 row uses its parent's id as IdTacheTri, so it shares that key with the parent
        ' task row. Every other level uses its own id: LLevel 3 with IdTache 45 and IdTacheParent
        ' 12 gives 12, and LLevel 2 with IdTache 12 also gives 12.
        If documentPhysiqueReport.LLevel = 3 Then
            documentPhysiqueReport.IdTacheTri = documentPhysiqueReport.IdTacheParent
        Else
            documentPhysiqueReport.IdTacheTri = documentPhysiqueReport.IdTache
        End If

        ' None of the column layouts supplies these ELVILIA, author and transmission fields, so
        ' every correspondence entity gets an empty string for them, whatever its type.
        documentPhysiqueReport.IndexSpecialiseELVILIA = String.Empty
        documentPhysiqueReport.DestinataireELVILIA = String.Empty
        documentPhysiqueReport.RepondantELVILIA = String.Empty
        documentPhysiqueReport.SignataireELVILIA = String.Empty
        documentPhysiqueReport.CodeSuiviELVILIA = String.Empty
        documentPhysiqueReport.Organisme = String.Empty
        documentPhysiqueReport.NomAuteur = String.Empty
        documentPhysiqueReport.Titredefonction = String.Empty
        documentPhysiqueReport.TransmisDe = String.Empty
        documentPhysiqueReport.TransmisA = String.Empty
        documentPhysiqueReport.Remarque = String.Empty
        documentPhysiqueReport.MemoDocument = String.Empty
        documentPhysiqueReport.ModeReceptionELVILIA = String.Empty

        ' The contact, address and language fields are also blanked for every type, for the same
        ' reason: no layout above reads them.
        documentPhysiqueReport.Appelation = String.Empty
        documentPhysiqueReport.DossierBSM = String.Empty
        documentPhysiqueReport.SyGID_SC = String.Empty
        documentPhysiqueReport.Adresse = String.Empty
        documentPhysiqueReport.Ville = String.Empty
        documentPhysiqueReport.Province = String.Empty
        documentPhysiqueReport.CodePostal = String.Empty
        documentPhysiqueReport.Pays = String.Empty
        documentPhysiqueReport.Telephone = String.Empty
        documentPhysiqueReport.Telecopieur = String.Empty
        documentPhysiqueReport.Courriel = String.Empty
        documentPhysiqueReport.Langue = String.Empty
        documentPhysiqueReport.LangueCorr = String.Empty
        documentPhysiqueReport.EvenementELVILIA = String.Empty
        documentPhysiqueReport.CodeGeographique = String.Empty

        ' The whole row is read before the hidden flag is tested, so a hidden row whose columns
        ' have unexpected types still throws instead of being skipped.
        If tacheCachee = True Then
            documentPhysiqueReport = Nothing
        End If

        ' As in the other helpers, only the local reference is cleared; the caller's reader
        ' remains usable for its next Read.
        dataReader = Nothing
        Return documentPhysiqueReport


    End Function

#End Region

End Class
