' Turns the current row of a SQL Server data reader into a ContenantReportEntity for several
' reports: storage container lists, content summaries, transfer slips, and contracts that are due
' or to be microfilmed. Every builder reads columns by ordinal, so each one depends on the exact
' column order of the query that feeds it. NULL columns are skipped and the entity keeps its
' defaults, and string columns pass through EncodeString. The caller must have already positioned
' the reader on a row, and no builder advances it. Some branches run extra lookups per row
' (depots, metadata, event history, users), so one row can cost several further queries.
Option Strict Off
Option Explicit On

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports System.Data.SqlClient

Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IContenantReportEntityDAL

#Region "Create entity information from provider data"

#Region "GetStorageContainerList"

    ''' <summary>
    ''' Créer une instance de CContenant à partir d'un DataReader
    ''' </summary>
    ''' <param name="oSession">La session en cours</param>
    ''' <param name="objReader">Le DtataReader contenant les données</param>
    ''' <param name="type">le type de liste « C », « L », « S » ou « S+ »</param>
    ''' <returns>une instance de CContenant</returns>
    ''' <remarks></remarks>
    Private Function CreateContenantFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, type As String, emptyLine As Boolean) As ContenantReportEntity
        ' Each call builds a fresh entity tied to oSession. The emptyLine flag makes a placeholder
        ' row that carries only the convention id instead of the row's data.
        Dim result As New ContenantReportEntity()
        Dim reader As SqlClient.SqlDataReader

        ' reader is a local alias of the caller's reader. Setting it to Nothing at the end clears
        ' only the alias and leaves the caller's reader open for its next Read.
        reader = objReader
        result.OSession = oSession

        If Not emptyLine Then

            ' Columns 0 to 19 and 21 mean the same thing for every list type. Columns 20 and 22
            ' onward change meaning with type, so a query change must keep that layout for each
            ' type.
            If Not reader.IsDBNull(0) Then result.Convention = EncodeString(reader.GetString(0))
            If Not reader.IsDBNull(1) Then result.IdObjet = reader.GetInt64(1)
            If Not reader.IsDBNull(2) Then result.IdParentObjet = reader.GetInt64(2)
            If Not reader.IsDBNull(3) Then result.TitreObjet = EncodeString(reader.GetString(3))
            If Not reader.IsDBNull(4) Then result.DescriptionObjet = EncodeString(reader.GetString(4))
            ' Column 5 is numeric, so it is read as Decimal and converted with CLng. A fractional
            ' value would be rounded to the nearest integer, with ties going to even.
            If Not reader.IsDBNull(5) Then result.TypeObjet = CLng(reader.GetDecimal(5))
            If Not reader.IsDBNull(6) Then result.IdconventionObjet = reader.GetInt64(6)
            If Not reader.IsDBNull(7) Then result.Idcontenant = reader.GetInt64(7)
            If Not reader.IsDBNull(8) Then result.NoContenant = EncodeString(reader.GetString(8))
            If Not reader.IsDBNull(9) Then result.IdTypeDeContenant = reader.GetInt64(9)
            If Not reader.IsDBNull(10) Then result.TypeContenu = EncodeString(reader.GetString(10))
            If Not reader.IsDBNull(11) Then result.Statut = EncodeString(reader.GetString(11))
            ' Column 12 is read without a NULL check, so it must be non-null. Only "0", "1" and
            ' "3" are mapped. For example, "1" gives "Semi-Actif", while "2" or any other value
            ' leaves Etat at its default.
            Select Case EncodeString(reader.GetString(12))
                Case "0"
                    result.Etat = "Inactif"
                Case "1"
                    result.Etat = "Semi-Actif"
                Case "3"
                    result.Etat = "Détruit"
            End Select
            If Not reader.IsDBNull(13) Then result.IdSerieDeContenants = reader.GetInt64(13)
            If Not reader.IsDBNull(14) Then result.IdUniteAdministrative = reader.GetInt64(14)
            If Not reader.IsDBNull(15) Then result.IdLocalisationEtendue = reader.GetInt64(15)
            If Not reader.IsDBNull(16) Then result.Capacite = EncodeString(reader.GetString(16))
            If Not reader.IsDBNull(17) Then result.CodeUniteAdm = EncodeString(reader.GetString(17))
            If Not reader.IsDBNull(18) Then result.DescriptionUniteAdm = EncodeString(reader.GetString(18))
            If Not reader.IsDBNull(19) Then result.CodeLocalisationEtendue = EncodeString(reader.GetString(19))

            ' DateDisposition is taken from column 21 for every type. Disposition itself comes
            ' from column 20 for C and L, but from column 29 for the summary types.
            If Not reader.IsDBNull(21) Then result.DateDisposition = CType(reader.GetDateTime(21), Date?)

            ' A type other than C, L, S or S+ leaves every type-specific field at its default.
            Select Case type
                Case "C" 'C'est un contenu
                    ' For a content list, columns 22 to 24 are the administrative unit code, its
                    ' description and the depot code, all as text.
                    If Not reader.IsDBNull(20) Then result.Disposition = EncodeString(reader.GetString(20))

                    If Not reader.IsDBNull(22) Then result.CodeUniteAdministrative = EncodeString(reader.GetString(22))
                    If Not reader.IsDBNull(23) Then result.DescriptionUniteAdministrative = EncodeString(reader.GetString(23))
                    If Not reader.IsDBNull(24) Then result.Depot = EncodeString(reader.GetString(24))
                Case "L" 'C'est un listage
                    ' For a listing, column 22 is a depot id and column 23 a transfer date, not
                    ' the text columns the C branch reads at the same ordinals.
                    If Not reader.IsDBNull(20) Then result.Disposition = EncodeString(reader.GetString(20))
                    If Not reader.IsDBNull(22) Then result.IdDepot = reader.GetInt64(22)
                    If Not reader.IsDBNull(23) Then result.DateTransfert = reader.GetDateTime(23)

                    ' The depot code is resolved in order: the row's own depot id, then the depot
                    ' of the extended location, then an empty string. When the location's depot
                    ' lookup returns Nothing, Depot is left at its default rather than set to
                    ' empty.
                    If result.IdDepot > 0 Then
                        result.Depot = DepotContexte.ObtenirUnDepot(oSession, result.IdDepot).Code
                    ElseIf result.IdLocalisationEtendue > 0 Then
                        Dim localisationEtendue = New LocalisationEtendueContexte().ObtenirLocalisationEtendue(result.IdLocalisationEtendue, False)
                        Dim oDepot As Depot = DepotContexte.ObtenirUnDepot(oSession, localisationEtendue.IdDepot)

                        If oDepot IsNot Nothing Then
                            result.Depot = oDepot.Code
                        End If
                    Else
                        result.Depot = String.Empty
                    End If
                Case "S", "S+" 'Sommaire
                    ' S and S+ share the layout of columns 22 to 33.
                    If Not reader.IsDBNull(22) Then result.IdContenuSommaire = reader.GetInt64(22)
                    If Not reader.IsDBNull(23) Then result.Regle = reader.GetInt64(23)
                    If Not reader.IsDBNull(24) Then result.DateOuverture = CType(reader.GetDateTime(24), Date?)
                    If Not reader.IsDBNull(25) Then result.DateFermeture = CType(reader.GetDateTime(25), Date?)
                    If Not reader.IsDBNull(26) Then result.TitreContenu = EncodeString(reader.GetString(26))
                    If Not reader.IsDBNull(27) Then result.RegleConservation = EncodeString(reader.GetString(27))
                    If Not reader.IsDBNull(28) Then result.DelaiConservation = EncodeString(reader.GetString(28))
                    ' The colon keeps both assignments under the If, so Disposition mirrors the
                    ' retention period description only when column 29 is non-null.
                    If Not reader.IsDBNull(29) Then result.DelaiConservationDescr = EncodeString(reader.GetString(29)) : result.Disposition = result.DelaiConservationDescr
                    If Not reader.IsDBNull(30) Then result.CodeSerieDeDossiers = EncodeString(reader.GetString(30))
                    If Not reader.IsDBNull(31) Then result.DescriptionSerieDeDossiers = EncodeString(reader.GetString(31))
                    If Not reader.IsDBNull(32) Then result.CodeUniteAdministrative = EncodeString(reader.GetString(32))
                    If Not reader.IsDBNull(33) Then result.DescriptionUniteAdministrative = EncodeString(reader.GetString(33))

                    ' S+ adds two metadata lookups keyed on IdContenuSommaire, each a separate
                    ' GetMeta call per row. The guard on column 22 ensures the id was actually
                    ' read; objReader is the same reader as the local alias.
                    If type = "S+" Then
                        If Not objReader.IsDBNull(22) Then result.AutreRegle = GetMeta(result.IdContenuSommaire, "AutreRègle")
                        If Not objReader.IsDBNull(22) Then result.TypeDocument = GetMeta(result.IdContenuSommaire, "TypeDocument")
                    End If
            End Select
        Else
            ' In placeholder mode only column 6 is read, without a NULL check, so the query must
            ' still return a non-null convention id on empty lines.
            result.IdconventionObjet = reader.GetInt64(6)
        End If

        reader = Nothing
        ' ID mirrors IdObjet. For placeholder rows IdObjet was never set, so ID keeps the entity's
        ' default.
        result.ID = result.IdObjet

        Return result
    End Function

#End Region

#Region "GetContenuSommaireList"

    ''' <summary>
    ''' Maps one content summary row, using a 13-column layout that does not depend on the list
    ''' type. Unlike the other builders, the row's ID is read directly from column 12, not copied
    ''' from IdObjet.
    ''' </summary>
    Private Function CreateContenuSommaireFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, type As String, emptyLine As Boolean) As ContenantReportEntity
        Dim result As New ContenantReportEntity()
        Dim reader As SqlClient.SqlDataReader

        reader = objReader
        result.OSession = oSession

        If Not emptyLine Then
            If Not reader.IsDBNull(0) Then result.Convention = EncodeString(reader.GetString(0))
            If Not reader.IsDBNull(1) Then result.TitreObjet = EncodeString(reader.GetString(1))
            If Not reader.IsDBNull(2) Then result.CodeUniteAdm = EncodeString(reader.GetString(2))
            If Not reader.IsDBNull(3) Then result.DescriptionUniteAdm = EncodeString(reader.GetString(3))
            If Not reader.IsDBNull(4) Then result.DateOuverture = CType(reader.GetDateTime(4), Date?)
            If Not reader.IsDBNull(5) Then result.DateFermeture = CType(reader.GetDateTime(5), Date?)
            ' The label count is stored in the DAL instance field m_nbreEtiquette, not on the
            ' entity. Each call overwrites it, so after a loop it holds the value from the last
            ' row whose column 6 was non-null.
            If Not reader.IsDBNull(6) Then m_nbreEtiquette = CType(reader.GetDecimal(6), Integer)
            If Not reader.IsDBNull(7) Then result.NoContenantDebut = EncodeString(reader.GetString(7))
            If Not reader.IsDBNull(8) Then result.NoContenantFin = EncodeString(reader.GetString(8))
            If Not reader.IsDBNull(9) Then result.IdLocalisationEtendue = reader.GetInt64(9)
            If Not reader.IsDBNull(10) Then result.CodeLocalisationEtendue = EncodeString(reader.GetString(10))
            If Not reader.IsDBNull(11) Then result.NoContenant = EncodeString(reader.GetString(11))

            ' Column 12 is read without a NULL check and must always be present on non-empty rows.
            ' Placeholder rows keep the default ID.
            result.ID = reader.GetInt64(12)

        End If
        reader = Nothing
        Return result
    End Function

#End Region

#Region "CreateBordereauFromDataReader"

    ''' <summary>
    ''' Créer une instance de CContenant à partir d'un DataReader
    ''' </summary>
    ''' <param name="oSession">La session en cours</param>
    ''' <param name="objReader">Le DtataReader contenant les données</param>
    ''' <param name="typeCont">le type de contenant « S » ou « D »</param>
    ''' <returns>une instance de CContenant</returns>
    ''' <remarks></remarks>
    Private Function CreateBordereauFromDataReader(ByRef oSession As DALSession, reportType As String, ByRef objReader As SqlClient.SqlDataReader, emptyLine As Boolean, noContenant As String, codeUniteAdministrative As String, typeCont As String, ByRef params As Parametres) As ContenantReportEntity
        ' Builds one transfer slip line. typeCont chooses the column layout, and reportType and
        ' params decide how the date range DateDe/DateA is worked out.
        Dim result As New ContenantReportEntity()
        Dim reader As SqlClient.SqlDataReader

        reader = objReader
        result.OSession = oSession

        If Not emptyLine Then
            If Not reader.IsDBNull(0) Then result.Convention = EncodeString(reader.GetString(0))
            If Not reader.IsDBNull(1) Then result.DescriptionObjet = EncodeString(reader.GetString(1))
            ' A NULL unit code becomes an empty string rather than staying Nothing, so consumers
            ' of this report always get a string.
            If Not reader.IsDBNull(2) Then result.CodeUniteAdministrative = EncodeString(reader.GetString(2)) Else result.CodeUniteAdministrative = String.Empty
            If Not reader.IsDBNull(3) Then result.DescriptionUniteAdministrative = EncodeString(reader.GetString(3))
            If Not reader.IsDBNull(4) Then result.NoContenant = EncodeString(reader.GetString(4))
            ' Column 5 is read unguarded and only "0" and "1" are mapped; other states leave Etat
            ' unset.
            Select Case EncodeString(reader.GetString(5))
                Case "0"
                    result.Etat = "Inactif"
                Case "1"
                    result.Etat = "Semi-Actif"
            End Select
            If Not reader.IsDBNull(6) Then result.IdLocalisationEtendue = reader.GetInt64(6)
            If Not reader.IsDBNull(7) Then result.Statut = EncodeString(reader.GetString(7))
            If Not reader.IsDBNull(8) Then result.CodeLocalisationEtendue = EncodeString(reader.GetString(8))
            If Not reader.IsDBNull(9) Then result.TitreDossier = EncodeString(reader.GetString(9))
            If Not reader.IsDBNull(10) Then result.RegleConservation = EncodeString(reader.GetString(10))

            ' These ids stay 0 when their columns are NULL, and they are still passed to
            ' FormaterCodeClassComplet as 0.
            Dim idClassification As Long
            Dim idTypeClassification As Long
            Dim idNiveauClassification As Long
            Dim idSerie As Long

            ' "D" means detailed content and "S" means summary content, each with its own meaning
            ' for columns 11 onward. Any other value fills only the common columns 0 to 10.
            Select Case typeCont
                Case "D"
                    result.TypeContainer = Contenant.TYPECONTENU.DETAILLE
                    If Not reader.IsDBNull(11) Then result.CodeClassification = EncodeString(reader.GetString(11))
                    If Not reader.IsDBNull(12) Then result.NumeroSequence = EncodeString(reader.GetString(12))
                    ' Column 13 is the content id, and it drives the metadata lookups and the
                    ' event history query. When it is NULL, IdObjet, AutreRegle, TypeDocument and
                    ' Responsable all stay unset.
                    If Not reader.IsDBNull(13) Then
                        result.IdContenuSommaire = reader.GetInt64(13)
                        result.IdObjet = result.IdContenuSommaire
                        result.AutreRegle = GetMeta(result.IdContenuSommaire, "AutreRègle")
                        result.TypeDocument = GetMeta(result.IdContenuSommaire, "TypeDocument")

                        ' Only Declasser events are loaded for this folder.
                        Dim oListeEvenements As EvenementList = GEDObjet.GetListeEvenement(result.IdContenuSommaire, Integer.Parse(TypeEvenement.Declasser), -1)

                        ' Sorting is done only when there are at least two events. Item 0 after
                        ' sorting by SurvenuLe is the event whose user becomes Responsable.
                        If oListeEvenements.Count > 1 Then oListeEvenements.SortList("SurvenuLe", 1)

                        If oListeEvenements.Count > 0 Then
                            ' If the user is found, their name is shown. Otherwise the raw Usager
                            ' value stored on the event is used.
                            Dim oUsager As UserData = UserData.GetUser(oSession, oListeEvenements.Item(0).Usager, 0, 0, False)

                            If oUsager IsNot Nothing Then
                                result.Responsable = oUsager.Nom
                            Else
                                result.Responsable = oListeEvenements.Item(0).Usager
                            End If
                        End If
                    End If
                    ' These opening and closing dates can be replaced further down when the report
                    ' type is "Detailed".
                    If Not reader.IsDBNull(14) Then result.DateOuverture = reader.GetDateTime(14)
                    If Not reader.IsDBNull(15) Then result.DateFermeture = reader.GetDateTime(15)

                    If Not reader.IsDBNull(16) Then idClassification = reader.GetInt64(16)
                    If Not reader.IsDBNull(17) Then idTypeClassification = reader.GetInt64(17)
                    If Not reader.IsDBNull(18) Then idNiveauClassification = reader.GetInt64(18)
                    If Not reader.IsDBNull(19) Then idSerie = reader.GetInt64(19)

                    ' The full classification code is built from the code, the four ids read above
                    ' and the sequence number. It uses the class's Session property rather than
                    ' the oSession argument.
                    result.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(result.CodeClassification, idClassification, idTypeClassification, idNiveauClassification, idSerie, result.NumeroSequence, Session)

                    If Not reader.IsDBNull(20) Then result.Capacite = EncodeString(reader.GetString(20))
                    ' Column 21 is not read in this layout. The colon keeps the Disposition copy
                    ' under the same NULL check.
                    If Not reader.IsDBNull(22) Then result.DelaiConservationDescr = EncodeString(reader.GetString(22)) : result.Disposition = result.DelaiConservationDescr
                    If Not reader.IsDBNull(23) Then result.DateDisposition = CType(reader.GetDateTime(23), Date?)
                    If Not reader.IsDBNull(24) Then result.DateReelle = CType(reader.GetDateTime(24), Date?)
                    ' The depot code is shown in parentheses, so "ABC" becomes "(ABC)".
                    If Not reader.IsDBNull(25) Then result.Depot = "(" & EncodeString(reader.GetString(25)) & ")"
                    If Not reader.IsDBNull(26) Then result.DescriptionDossier = EncodeString(reader.GetString(26))
                    If Not reader.IsDBNull(27) Then result.DateTransfert = reader.GetDateTime(27)

                    If Not reader.IsDBNull(28) Then result.Idcontenant = reader.GetInt64(28)
                    If Not reader.IsDBNull(29) Then result.AnneeFinanciere = EncodeString(reader.GetString(29))


                    ' When the content has no disposal date of its own, it takes the container's
                    ' DateDisposition from column 23, which may itself still be unset.
                    If Not reader.IsDBNull(30) Then
                        result.DateDispositionContenu = CType(reader.GetDateTime(30), Date?)
                    Else
                        result.DateDispositionContenu = result.DateDisposition
                    End If

                    ' For "Detailed" reports, the opening and closing dates are replaced by the
                    ' minimum and maximum physical document dates, but only when at least one
                    ' physical document exists. DateDe and DateA are not set on this path.
                    If reportType = "Detailed" Then
                        '' Si type = «Detailed (Contenu)», la DateDe = dateMin(Contenu.DocumentsPhysiques.DateValidation) et DateA = dateMax(Contenu.DocumentsPhysiques.DateValidation)
                        result.NbrDocumentsPhysiques = GetNbrDocumentsPhysiques(result.IdObjet)
                        If result.NbrDocumentsPhysiques > 0 Then
                            result.DateOuverture = CType(GetDateDocumentsPhysiques(result.IdObjet, "min"), Date?)
                            result.DateFermeture = CType(GetDateDocumentsPhysiques(result.IdObjet, "max"), Date?)
                        End If

                    Else
                        ' Under DateOuverture or DateFermeture, the range runs from the opening date to the
                        ' closing date.
                        If params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateOuverture OrElse params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture Then
                            ''' S'ils existent, la DateDe = Contenant.DateOuverture et DateA = Contenant.DateFermeture
                            ''' si non Contenu "D" => DateDe = DateA = DateOuverture
                            result.DateDe = result.DateOuverture
                            ' A missing closing date, or one equal to Date.MinValue, collapses the
                            ' range to a single day. For example, opening 2020-03-01 with no
                            ' closing date gives DateDe = DateA = 2020-03-01.
                            If result.DateFermeture IsNot Nothing AndAlso result.DateFermeture > Date.MinValue Then
                                result.DateA = result.DateFermeture
                            Else
                                result.DateA = result.DateOuverture
                            End If
                        Else
                            ' With AnneFinanciere and no fiscal year, DateDe and DateA
                            ' stay unset. This branch does not fall back to the opening dates.
                            If params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.AnneFinanciere AndAlso Not String.IsNullOrEmpty(result.AnneeFinanciere) Then
                                ' The fiscal year text is parsed by length. A 9-character value
                                ' such as "2019-2020" gives DateDe 01/01/2019 and DateA
                                ' 01/01/2020. Because day and month are both 01, the
                                ' culture-dependent Convert.ToDateTime reads these strings the
                                ' same way in any culture.
                                If result.AnneeFinanciere.Length = 9 Then
                                    result.DateDe = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                                    result.DateA = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                                ElseIf result.AnneeFinanciere.Length = 5 Then
                                    If Left(result.AnneeFinanciere, 1) = "-" Then
                                        result.DateDe = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                                        result.DateA = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                                    Else
                                        result.DateDe = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                                        result.DateA = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case "S"
                    ' In the summary layout, column 11 is a numeric document count, converted to
                    ' Long with rounding, rather than a classification code.
                    result.TypeContainer = Contenant.TYPECONTENU.SOMMAIRE
                    If Not reader.IsDBNull(11) Then result.NbrDocumentsPhysiques = CType(reader.GetDecimal(11), Long)
                    If Not reader.IsDBNull(12) Then result.DateOuverture = reader.GetDateTime(12)
                    If Not reader.IsDBNull(13) Then result.DateFermeture = reader.GetDateTime(13)

                    If Not reader.IsDBNull(14) Then result.Capacite = EncodeString(reader.GetString(14))
                    If Not reader.IsDBNull(16) Then result.DelaiConservationDescr = EncodeString(reader.GetString(16)) : result.Disposition = result.DelaiConservationDescr
                    If Not reader.IsDBNull(17) Then result.DateDisposition = CType(reader.GetDateTime(17), Date?)
                    If Not reader.IsDBNull(18) Then result.DateReelle = CType(reader.GetDateTime(18), Date?)

                    If Not reader.IsDBNull(19) Then
                        result.IdContenuSommaire = reader.GetInt64(19)
                        result.IdObjet = result.IdContenuSommaire
                        result.AutreRegle = GetMeta(result.IdContenuSommaire, "AutreRègle")
                        result.TypeDocument = GetMeta(result.IdContenuSommaire, "TypeDocument")
                        ' Summary content takes Responsable from metadata, whereas detailed
                        ' content takes it from the event history.
                        result.Responsable = GetMeta(result.IdContenuSommaire, "Responsable")
                    End If
                    ' The depot code is wrapped in parentheses, as in the detailed branch.
                    If Not reader.IsDBNull(20) Then result.Depot = "(" & EncodeString(reader.GetString(20)) & ")"
                    If Not reader.IsDBNull(21) Then result.DescriptionDossier = EncodeString(reader.GetString(21))
                    If Not reader.IsDBNull(22) Then result.DateTransfert = reader.GetDateTime(22)
                    If Not reader.IsDBNull(23) Then result.Idcontenant = reader.GetInt64(23)
                    If Not reader.IsDBNull(24) Then result.Regle = reader.GetInt64(24)

                    If Not reader.IsDBNull(25) Then result.AnneeFinanciere = EncodeString(reader.GetString(25))

                    '' La DateDe = Contenant.DateOuverture et DateA = Contenant.DateFermeture
                    If Not String.IsNullOrEmpty(result.AnneeFinanciere) Then
                        ' Summary content always tries to fill DateDe/DateA: from the fiscal year
                        ' when one is present, otherwise from the opening and closing dates. A
                        ' fiscal year of a length other than 9 or 5 still leaves both unset.
                        If result.AnneeFinanciere.Length = 9 Then
                            result.DateDe = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                            result.DateA = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                        ElseIf result.AnneeFinanciere.Length = 5 Then
                            If Left(result.AnneeFinanciere, 1) = "-" Then
                                result.DateDe = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                                result.DateA = CType(Convert.ToDateTime("01/01/" & Right(result.AnneeFinanciere, 4)), Date?)
                            Else
                                result.DateDe = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                                result.DateA = CType(Convert.ToDateTime("01/01/" & Left(result.AnneeFinanciere, 4)), Date?)
                            End If
                        End If
                    Else
                        ' The opening date is used here even when it is itself unset, so DateDe
                        ' can be Nothing.
                        result.DateDe = result.DateOuverture
                        If result.DateFermeture IsNot Nothing AndAlso result.DateFermeture > Date.MinValue Then
                            result.DateA = result.DateFermeture
                        Else
                            result.DateA = result.DateOuverture
                        End If
                    End If

                    '' DateDispositionContenu = DelaisDeConservation -> DateDeDisposition                      
                    result.DateDispositionContenu = result.DateDisposition
            End Select

        Else
            ' In placeholder mode the reader is not touched at all. The container number and unit
            ' code come from the caller's arguments.
            result.CodeUniteAdministrative = codeUniteAdministrative
            result.NoContenant = noContenant
        End If

        reader = Nothing
        ' IdObjet is set only when the D or S branch read a content id, so other rows keep the
        ' default ID.
        result.ID = result.IdObjet

        Return result
    End Function

#End Region

#Region "GetEntitiesWithFilters"

    ''' <summary>
    ''' Créer une instance de CContenant à partir d'un DataReader de GetEntitiesWithFilters
    ''' </summary>
    ''' <param name="oSession">La session en cours</param>
    ''' <param name="objReader">Le DtataReader contenant les données</param>
    ''' <returns>une instance de CContenant</returns>
    ''' <remarks></remarks>
    Private Function CreateContratsAEcheanceFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader) As ContenantReportEntity
        ' Maps one row of the contracts-due report: convention, container number, extended
        ' location, notice date, other party and contract reference.
        Dim result As New ContenantReportEntity()
        Dim reader As SqlClient.SqlDataReader

        reader = objReader
        result.OSession = oSession

        If Not reader.IsDBNull(0) Then result.Convention = EncodeString(reader.GetString(0))
        If Not reader.IsDBNull(1) Then result.NoContenant = EncodeString(reader.GetString(1))
        If Not reader.IsDBNull(2) Then result.CodeLocalisationEtendue = EncodeString(reader.GetString(2))
        ' DateAvis is assigned straight from the reader without the Date? conversion the other
        ' builders use for nullable dates.
        If Not reader.IsDBNull(3) Then result.DateAvis = reader.GetDateTime(3)
        If Not reader.IsDBNull(4) Then result.AutrePartie = EncodeString(reader.GetString(4))
        If Not reader.IsDBNull(5) Then result.CoteContrat = EncodeString(reader.GetString(5))


        reader = Nothing
        ' IdObjet is never read in this builder, so every row's ID is the entity default.
        result.ID = result.IdObjet

        Return result

    End Function

    ''' <summary>
    ''' Créer une instance de CContenant à partir d'un DataReader de GetEntitiesWithFilters
    ''' </summary>
    ''' <param name="oSession">La session en cours</param>
    ''' <param name="objReader">Le DtataReader contenant les données</param>
    ''' <returns>une instance de CContenant</returns>
    ''' <remarks></remarks>
    Private Function CreateContratsAMicrofilmerFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader) As ContenantReportEntity
        ' Maps a contract-to-microfilm row. Columns 3 and 4 are not read here, and the contract
        ' reference comes from column 5, the same ordinal used in the contracts-due builder.
        Dim result As New ContenantReportEntity()
        Dim reader As SqlClient.SqlDataReader

        reader = objReader
        result.OSession = oSession

        If Not reader.IsDBNull(0) Then result.Convention = EncodeString(reader.GetString(0))
        If Not reader.IsDBNull(1) Then result.NoContenant = EncodeString(reader.GetString(1))
        If Not reader.IsDBNull(2) Then result.CodeLocalisationEtendue = EncodeString(reader.GetString(2))
        If Not reader.IsDBNull(5) Then result.CoteContrat = EncodeString(reader.GetString(5))


        reader = Nothing
        ' As in the contracts-due builder, IdObjet is never assigned, so ID keeps its default for
        ' every row.
        result.ID = result.IdObjet

        Return result

    End Function

#End Region

#End Region

End Class
