' Turns rows from Oracle data readers into ContenantReportEntity objects for container,
' summary-content, transfer-slip and contract reports. Every builder reads columns by fixed
' ordinal position, so each query's SELECT list must keep the column order these methods expect.
' Each builder stores the session on the entity, skips null columns, and passes text through
' BaseDAL.EncodeString. Several builders also run extra lookups for every row, such as metadata,
' depot, location, event history and user lookups. CreateContenuSommaireFromDataReader also writes
' a label count to the class field m_nbreEtiquette, so the last non-null row read decides that
' value.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.Template
Imports System.Linq

Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL

    Implements IContenantReportEntityDAL


#Region " Variables "

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Builds one container row. EmptyLine produces a blank placeholder that carries only the
    ''' convention id, and type selects which trailing columns are read and what they mean. Columns
    ''' 0 to 19 and 21 have the same meaning for every type. From column 20 on, the same ordinal
    ''' holds different data per type; for example, column 22 is a unit code for "C", a depot id for
    ''' "L" and a summary-content id for "S".
    ''' </summary>
    Private Function CreateContenantFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal type As String, ByVal EmptyLine As Boolean) As ContenantReportEntity
        Dim oContenant As ContenantReportEntity = New ContenantReportEntity
        With objReader
            oContenant.OSession = oSession

            ' On a data row, each nullable column is copied only when present, so the entity keeps
            ' its own default for null columns.
            If Not EmptyLine Then
                If Not (.IsDBNull(0)) Then oContenant.Convention = BaseDAL.EncodeString(.GetString(0))
                If Not (.IsDBNull(1)) Then oContenant.IdObjet = .GetInt64(1)
                If Not (.IsDBNull(2)) Then oContenant.IdParentObjet = .GetInt64(2)
                If Not (.IsDBNull(3)) Then oContenant.TitreObjet = BaseDAL.EncodeString(.GetString(3))
                If Not (.IsDBNull(4)) Then oContenant.DescriptionObjet = BaseDAL.EncodeString(.GetString(4))
                ' The decimal type code goes through its string form into a Long; for example, 5D
                ' becomes "5" and then 5.
                If Not (.IsDBNull(5)) Then oContenant.TypeObjet = Long.Parse(.GetDecimal(5).ToString)
                If Not (.IsDBNull(6)) Then oContenant.IdconventionObjet = .GetInt64(6)

                If Not (.IsDBNull(7)) Then oContenant.Idcontenant = .GetInt64(7)
                If Not (.IsDBNull(8)) Then oContenant.NoContenant = BaseDAL.EncodeString(.GetString(8))
                If Not (.IsDBNull(9)) Then oContenant.IdTypeDeContenant = .GetInt64(9)
                If Not (.IsDBNull(10)) Then oContenant.TypeContenu = BaseDAL.EncodeString(.GetString(10))
                If Not (.IsDBNull(11)) Then oContenant.Statut = BaseDAL.EncodeString(.GetString(11))
                ' The state code maps to a French label: "0", "1" and "3" are known. Any other
                ' code leaves Etat unassigned.
                Select Case BaseDAL.EncodeString(.GetString(12))
                    Case "0"
                        oContenant.Etat = "Inactif"
                    Case "1"
                        oContenant.Etat = "Semi-Actif"
                    Case "3"
                        oContenant.Etat = "Détruit"
                End Select
                If Not (.IsDBNull(13)) Then oContenant.IdSerieDeContenants = .GetInt64(13)
                If Not (.IsDBNull(14)) Then oContenant.IdUniteAdministrative = .GetInt64(14)
                If Not (.IsDBNull(15)) Then oContenant.IdLocalisationEtendue = .GetInt64(15)
                If Not (.IsDBNull(16)) Then oContenant.Capacite = BaseDAL.EncodeString(.GetString(16))
                If Not (.IsDBNull(17)) Then oContenant.CodeUniteAdm = BaseDAL.EncodeString(.GetString(17))
                If Not (.IsDBNull(18)) Then oContenant.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(18))
                If Not (.IsDBNull(19)) Then oContenant.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(19))
                ' The disposition date at column 21 is read for every type. Column 20 is read only
                ' for "C" and "L", because summary rows take Disposition from column 29 instead.
                If Not (.IsDBNull(21)) Then oContenant.DateDisposition = .GetDateTime(21)
                ' Types other than "C", "L", "S" and "S+" read nothing past column 21.
                Select Case type
                    Case "C"
                        If Not (.IsDBNull(20)) Then oContenant.Disposition = BaseDAL.EncodeString(.GetString(20))
                        If Not (.IsDBNull(22)) Then oContenant.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(22))
                        If Not (.IsDBNull(23)) Then oContenant.DescriptionUniteAdministrative = BaseDAL.EncodeString(.GetString(23))
                        If Not (.IsDBNull(24)) Then oContenant.Depot = BaseDAL.EncodeString(.GetString(24))
                    Case "L"
                        If Not (.IsDBNull(20)) Then oContenant.Disposition = BaseDAL.EncodeString(.GetString(20))
                        If Not (.IsDBNull(22)) Then oContenant.IdDepot = .GetInt64(22)
                        If Not (.IsDBNull(23)) Then oContenant.DateTransfert = .GetDateTime(23)
                        ' For "L", the depot code comes from the depot id when column 22 gave a
                        ' positive id. Otherwise it is found through the depot of the row's
                        ' extended location, so each such row costs one or two extra lookups.
                        If oContenant.IdDepot > 0L Then
                            oContenant.Depot = DepotContexte.ObtenirUnDepot(oSession, oContenant.IdDepot).Code
                        Else 'get depot that contains the inventoryvolumes
                            If oContenant.IdLocalisationEtendue > 0L Then
                                ' The location is loaded through a fresh context by its id, and
                                ' its IdDepot is then used to fetch the depot with the session.
                                Dim oLocalisation = New LocalisationEtendueContexte().ObtenirLocalisationEtendue(oContenant.IdLocalisationEtendue, False)
                                Dim odepot = DepotContexte.ObtenirUnDepot(oSession, oLocalisation.IdDepot)
                                ' If no depot comes back, Depot is left unassigned rather than set
                                ' to empty.
                                If odepot IsNot Nothing Then oContenant.Depot = odepot.Code
                            Else
                                ' With neither a depot id nor a location id, Depot is set to an
                                ' explicit empty string.
                                oContenant.Depot = String.Empty
                            End If
                        End If
                    Case "S", "S+"
                        ' "S" and "S+" share this column layout. "S+" only adds the two metadata
                        ' lookups further down.
                        If Not (.IsDBNull(22)) Then oContenant.IdContenuSommaire = .GetInt64(22)
                        If Not (.IsDBNull(23)) Then oContenant.Regle = .GetInt64(23)
                        If Not (.IsDBNull(24)) Then oContenant.DateOuverture = .GetDateTime(24)
                        If Not (.IsDBNull(25)) Then oContenant.DateFermeture = .GetDateTime(25)
                        If Not (.IsDBNull(26)) Then oContenant.TitreContenu = BaseDAL.EncodeString(.GetString(26))
                        If Not (.IsDBNull(27)) Then oContenant.RegleConservation = BaseDAL.EncodeString(.GetString(27))
                        If Not (.IsDBNull(28)) Then oContenant.DelaiConservation = BaseDAL.EncodeString(.GetString(28))
                        If Not (.IsDBNull(29)) Then
                            oContenant.DelaiConservationDescr = BaseDAL.EncodeString(.GetString(29))
                            ' For summary rows, the retention-period description doubles as the
                            ' disposition text shown in the report.
                            oContenant.Disposition = oContenant.DelaiConservationDescr
                        End If
                        If Not (.IsDBNull(30)) Then oContenant.CodeSerieDeDossiers = BaseDAL.EncodeString(.GetString(30))
                        If Not (.IsDBNull(31)) Then oContenant.DescriptionSerieDeDossiers = BaseDAL.EncodeString(.GetString(31))
                        If Not (.IsDBNull(32)) Then oContenant.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(32))
                        If Not (.IsDBNull(33)) Then oContenant.DescriptionUniteAdministrative = BaseDAL.EncodeString(.GetString(33))

                        ' Both lookups need the summary-content id, so they are guarded by the
                        ' same non-null check on column 22. Each adds a per-row metadata query.
                        If type = "S+" Then
                            If Not objReader.IsDBNull(22) Then
                                oContenant.AutreRegle = GetMeta(oContenant.IdContenuSommaire, "AutreRègle")
                            End If
                            If Not objReader.IsDBNull(22) Then
                                oContenant.TypeDocument = GetMeta(oContenant.IdContenuSommaire, "TypeDocument")
                            End If
                        End If

                End Select
            Else
                ' A placeholder row reads only column 6, without a null check, so the query must
                ' return a convention id even for empty lines.
                oContenant.IdconventionObjet = .GetInt64(6)
            End If
        End With

        ' ID mirrors IdObjet. On placeholder rows, IdObjet was never read, so ID keeps the new
        ' entity's value.
        oContenant.ID = oContenant.IdObjet

        Return oContenant
    End Function

    ''' <summary>
    ''' Builds one summary-content row for label output. Besides the convention and title, it reads
    ''' the administrative unit, the open and close dates, the first and last container numbers and
    ''' the location. With EmptyLine set, nothing is read and the entity carries only the session.
    ''' </summary>
    Private Function CreateContenuSommaireFromDataReader(ByVal oSession As Commun.DAL.DALSession, ByRef objReader As OracleDataReader, ByVal type As String, ByVal EmptyLine As Boolean) As ContenantReportEntity
        Dim oContenant As ContenantReportEntity = New ContenantReportEntity
        With objReader
            oContenant.OSession = oSession

            If Not EmptyLine Then
                If Not .IsDBNull(0) Then oContenant.Convention = BaseDAL.EncodeString(.GetString(0))
                If Not .IsDBNull(1) Then oContenant.TitreObjet = BaseDAL.EncodeString(.GetString(1))
                If Not .IsDBNull(2) Then oContenant.CodeUniteAdm = BaseDAL.EncodeString(.GetString(2))
                If Not .IsDBNull(3) Then oContenant.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(3))

                If Not .IsDBNull(4) Then oContenant.DateOuverture = .GetDateTime(4)
                If Not .IsDBNull(5) Then oContenant.DateFermeture = .GetDateTime(5)

                ' The label count goes into the class field, not the entity. Convert.ToInt32
                ' rounds a decimal to the nearest integer, and halves go to the even neighbour.
                If Not .IsDBNull(6) Then m_nbreEtiquette = Convert.ToInt32(.GetDecimal(6))
                If Not .IsDBNull(7) Then oContenant.NoContenantDebut = BaseDAL.EncodeString(.GetString(7))
                If Not .IsDBNull(8) Then oContenant.NoContenantFin = BaseDAL.EncodeString(.GetString(8))

                If Not .IsDBNull(9) Then oContenant.IdLocalisationEtendue = .GetInt64(9)
                If Not .IsDBNull(10) Then oContenant.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(10))

                If Not .IsDBNull(11) Then oContenant.NoContenant = BaseDAL.EncodeString(.GetString(11))

                ' Unlike the other builders, ID comes straight from column 12 rather than from
                ' IdObjet. It is read without a null check.
                oContenant.ID = .GetInt64(12)
            End If
        End With


        Return oContenant
    End Function

    ''' <summary>
    ''' Builds one transfer-slip row. typeCont "D" reads a detailed-content layout and "S" reads a
    ''' summary layout; ordinals from 11 on differ between them. Both layouts set IdObjet from the
    ''' content id, and ID then follows it. With emptyLine set, the row only echoes the supplied
    ''' container number and unit code.
    ''' </summary>
    Private Function CreateBordereauFromDataReader(ByRef oSession As Commun.DAL.DALSession, ByVal reportType As String, ByRef objReader As OracleDataReader, ByVal emptyLine As Boolean, ByVal noContenant As String, ByVal codeUniteAdministrative As String, ByVal typeCont As String, ByRef params As Parametres) As ContenantReportEntity

        Dim oContenant As ContenantReportEntity = New ContenantReportEntity
        With objReader
            oContenant.OSession = oSession

            If Not emptyLine Then
                If Not .IsDBNull(0) Then oContenant.Convention = BaseDAL.EncodeString(.GetString(0))
                If Not .IsDBNull(1) Then oContenant.DescriptionObjet = BaseDAL.EncodeString(.GetString(1))
                ' A missing unit code becomes an empty string, so data rows always carry a
                ' non-null code.
                If Not .IsDBNull(2) Then
                    oContenant.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(2))
                Else
                    oContenant.CodeUniteAdministrative = String.Empty
                End If
                If Not .IsDBNull(3) Then oContenant.DescriptionUniteAdministrative = BaseDAL.EncodeString(.GetString(3))
                If Not .IsDBNull(4) Then oContenant.NoContenant = BaseDAL.EncodeString(.GetString(4))
                ' Only states "0" and "1" get a label here. Any other value leaves Etat
                ' unassigned.
                Select Case BaseDAL.EncodeString(.GetString(5))
                    Case "0"
                        oContenant.Etat = "Inactif"
                    Case "1"
                        oContenant.Etat = "Semi-Actif"
                End Select
                If Not .IsDBNull(6) Then oContenant.IdLocalisationEtendue = .GetInt64(6)
                If Not .IsDBNull(7) Then oContenant.Statut = BaseDAL.EncodeString(.GetString(7))
                If Not .IsDBNull(8) Then oContenant.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(8))
                If Not .IsDBNull(9) Then oContenant.TitreDossier = BaseDAL.EncodeString(.GetString(9))
                If Not .IsDBNull(10) Then oContenant.RegleConservation = BaseDAL.EncodeString(.GetString(10))
                ' typeCont values other than "D" and "S" leave TypeContainer and every later field
                ' unassigned.
                Select Case typeCont
                    Case "D"
                        Dim CodeClassFond As Long
                        Dim CodeClassSerie As Long
                        Dim CodeClassSousSerie As Long
                        Dim CodeClassDossier As Long

                        oContenant.TypeContainer = Contenant.TYPECONTENU.DETAILLE
                        If Not .IsDBNull(11) Then oContenant.CodeClassification = BaseDAL.EncodeString(.GetString(11))
                        If Not .IsDBNull(12) Then oContenant.NumeroSequence = BaseDAL.EncodeString(.GetString(12))
                        If Not .IsDBNull(13) Then
                            oContenant.IdContenuSommaire = .GetInt64(13)
                            oContenant.IdObjet = oContenant.IdContenuSommaire
                            oContenant.AutreRegle = GetMeta(oContenant.IdContenuSommaire, "AutreRègle")
                            oContenant.TypeDocument = GetMeta(oContenant.IdContenuSommaire, "TypeDocument")

                            ' The responsible person is taken from the content's "Ajouter" events.
                            ' The list is sorted newest first by SurvenuLe when it holds more than
                            ' one entry, so Item(0) is the most recent add.
                            Dim historyList As EvenementList = GEDObjet.GetListeEvenement(oContenant.IdContenuSommaire, Integer.Parse(CStr(TypeEvenement.Ajouter)), -1L)
                            If historyList.Count > 1 Then
                                historyList.SortList("SurvenuLe", System.ComponentModel.ListSortDirection.Descending)
                            End If
                            If historyList.Count > 0 Then
                                ' If the user lookup returns Nothing, the raw Usager value from
                                ' the event is shown instead of a name.
                                Dim user = UserData.GetUser(oSession, historyList.Item(0).Usager, 0L, 0L, False)
                                If user IsNot Nothing Then
                                    oContenant.Responsable = user.Nom
                                Else
                                    oContenant.Responsable = historyList.Item(0).Usager
                                End If
                            End If
                        End If
                        If Not .IsDBNull(14) Then oContenant.DateOuverture = .GetDateTime(14)
                        If Not .IsDBNull(15) Then oContenant.DateFermeture = .GetDateTime(15)
                        If Not .IsDBNull(16) Then CodeClassFond = .GetInt64(16)
                        If Not .IsDBNull(17) Then CodeClassSerie = .GetInt64(17)
                        If Not .IsDBNull(18) Then CodeClassSousSerie = .GetInt64(18)
                        If Not .IsDBNull(19) Then CodeClassDossier = .GetInt64(19)
                        ' The full classification code is built from the code, four numeric parts
                        ' and the sequence number. Parts whose columns are null stay at 0. This
                        ' call uses the class's own Session, not the oSession argument.
                        oContenant.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(oContenant.CodeClassification, CodeClassFond, CodeClassSerie, CodeClassSousSerie, CodeClassDossier, oContenant.NumeroSequence, Me.Session)
                        If Not .IsDBNull(20) Then oContenant.Capacite = BaseDAL.EncodeString(.GetString(20))
                        If Not .IsDBNull(22) Then
                            oContenant.DelaiConservationDescr = BaseDAL.EncodeString(.GetString(22))
                            oContenant.Disposition = oContenant.DelaiConservationDescr
                        End If
                        If Not .IsDBNull(23) Then oContenant.DateDisposition = .GetDateTime(23)
                        If Not .IsDBNull(24) Then oContenant.DateReelle = .GetDateTime(24)
                        ' The depot code is wrapped in parentheses for display; for example, "D1"
                        ' becomes "(D1)".
                        If Not .IsDBNull(25) Then oContenant.Depot = "(" & BaseDAL.EncodeString(.GetString(25)) & ")"
                        If Not .IsDBNull(26) Then oContenant.DescriptionDossier = BaseDAL.EncodeString(.GetString(26))
                        If Not .IsDBNull(27) Then oContenant.DateTransfert = .GetDateTime(27)
                        If Not .IsDBNull(28) Then oContenant.Idcontenant = .GetInt64(28)
                        If Not .IsDBNull(29) Then
                            oContenant.AnneeFinanciere = BaseDAL.EncodeString(.GetString(29))
                        End If
                        ' If the content has no disposition date of its own, it inherits the
                        ' container's DateDisposition.
                        If Not .IsDBNull(30) Then
                            oContenant.DateDispositionContenu = .GetDateTime(30)
                        Else
                            oContenant.DateDispositionContenu = oContenant.DateDisposition
                        End If
                        ' A "Detailed" report counts the physical documents. When there are any,
                        ' it replaces the open and close dates with the earliest and latest dates
                        ' of those documents. Other report types fill DateDe and DateA instead.
                        If reportType = "Detailed" Then
                            oContenant.NbrDocumentsPhysiques = GetNbrDocumentsPhysiques(oContenant.IdObjet)
                            If oContenant.NbrDocumentsPhysiques > 0 Then
                                oContenant.DateOuverture = GetDateDocumentsPhysiques(oContenant.IdObjet, "min")
                                oContenant.DateFermeture = GetDateDocumentsPhysiques(oContenant.IdObjet, "max")
                            End If
                        Else
                            ' The setting decides where the date range comes from. 1 or 2 use the
                            ' open and close dates, 3 uses the fiscal year, and any other value
                            ' leaves DateDe and DateA unset. DateA falls back to the opening date
                            ' when the closing date is missing or Date.MinValue.
                            If params.CalCalDatPhySAI = 1 OrElse params.CalCalDatPhySAI = 2 Then
                                oContenant.DateDe = oContenant.DateOuverture
                                If oContenant.DateFermeture IsNot Nothing AndAlso oContenant.DateFermeture > Date.MinValue Then
                                    oContenant.DateA = oContenant.DateFermeture
                                Else
                                    oContenant.DateA = oContenant.DateOuverture
                                End If
                            ElseIf params.CalCalDatPhySAI = 3 Then
                                If Not String.IsNullOrEmpty(oContenant.AnneeFinanciere) Then
                                    ' A nine-character fiscal year spans two years. For example,
                                    ' "2019-2020" gives DateDe 01/01/2019 and DateA 01/01/2020.
                                    ' Day and month are both 01, so the result is the same under
                                    ' day-first and month-first cultures.
                                    If oContenant.AnneeFinanciere.Length = 9 Then
                                        oContenant.DateDe = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                        oContenant.DateA = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                                    ElseIf oContenant.AnneeFinanciere.Length = 5 Then
                                        If Left(oContenant.AnneeFinanciere, 1) = "-" Then
                                            oContenant.DateDe = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                                            oContenant.DateA = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                                        Else
                                            oContenant.DateDe = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                            oContenant.DateA = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ' Summary rows read the physical document count from the query, instead of
                    ' counting documents as the detailed branch does.
                    Case "S"
                        oContenant.TypeContainer = Contenant.TYPECONTENU.SOMMAIRE
                        If Not .IsDBNull(11) Then oContenant.NbrDocumentsPhysiques = Long.Parse(.GetDecimal(11).ToString)
                        If Not .IsDBNull(12) Then oContenant.DateOuverture = .GetDateTime(12)
                        If Not .IsDBNull(13) Then oContenant.DateFermeture = .GetDateTime(13)
                        If Not .IsDBNull(14) Then oContenant.Capacite = BaseDAL.EncodeString(.GetString(14))
                        If Not .IsDBNull(16) Then
                            oContenant.DelaiConservationDescr = BaseDAL.EncodeString(.GetString(16))
                            oContenant.Disposition = oContenant.DelaiConservationDescr
                        End If
                        If Not .IsDBNull(17) Then oContenant.DateDisposition = .GetDateTime(17)
                        If Not .IsDBNull(18) Then oContenant.DateReelle = .GetDateTime(18)
                        If Not .IsDBNull(19) Then
                            oContenant.IdContenuSommaire = .GetInt64(19)
                            oContenant.IdObjet = oContenant.IdContenuSommaire
                            oContenant.AutreRegle = GetMeta(oContenant.IdContenuSommaire, "AutreRègle")
                            oContenant.TypeDocument = GetMeta(oContenant.IdContenuSommaire, "TypeDocument")
                            ' Summary rows take Responsable from metadata, not from the event
                            ' history used for detailed rows.
                            oContenant.Responsable = GetMeta(oContenant.IdContenuSommaire, "Responsable")
                        End If
                        If Not .IsDBNull(20) Then oContenant.Depot = "(" & BaseDAL.EncodeString(.GetString(20)) & ")"
                        If Not .IsDBNull(21) Then oContenant.DescriptionDossier = BaseDAL.EncodeString(.GetString(21))
                        If Not .IsDBNull(22) Then oContenant.DateTransfert = .GetDateTime(22)

                        If Not .IsDBNull(23) Then oContenant.Idcontenant = .GetInt64(23)
                        If Not .IsDBNull(24) Then oContenant.Regle = .GetInt64(24)
                        If Not .IsDBNull(25) Then
                            oContenant.AnneeFinanciere = BaseDAL.EncodeString(.GetString(25))
                        End If
                        ' Here the fiscal year always wins when it is present, whatever the
                        ' CalCalDatPhySAI setting. A non-empty value whose length is neither 9 nor
                        ' 5 leaves the range unset. With no fiscal year, the range falls back to
                        ' the open and close dates.
                        If Not String.IsNullOrEmpty(oContenant.AnneeFinanciere) Then
                            If oContenant.AnneeFinanciere.Length = 9 Then
                                oContenant.DateDe = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                oContenant.DateA = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                            ElseIf oContenant.AnneeFinanciere.Length = 5 Then
                                If Left(oContenant.AnneeFinanciere, 1) = "-" Then
                                    oContenant.DateDe = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                                    oContenant.DateA = Convert.ToDateTime("01/01/" & Right(oContenant.AnneeFinanciere, 4))
                                Else
                                    oContenant.DateDe = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                    oContenant.DateA = Convert.ToDateTime("01/01/" & Left(oContenant.AnneeFinanciere, 4))
                                End If
                            End If
                        Else
                            oContenant.DateDe = oContenant.DateOuverture
                            If oContenant.DateFermeture IsNot Nothing AndAlso oContenant.DateFermeture > Date.MinValue Then
                                oContenant.DateA = oContenant.DateFermeture
                            Else
                                oContenant.DateA = oContenant.DateOuverture
                            End If
                        End If

                        ' Summary rows never read a content-level disposition date; they reuse the
                        ' container's.
                        oContenant.DateDispositionContenu = oContenant.DateDisposition
                End Select
            Else
                ' Placeholder rows carry the caller's container number and unit code, so an empty
                ' line can still be labelled and grouped.
                oContenant.CodeUniteAdministrative = codeUniteAdministrative
                oContenant.NoContenant = noContenant
            End If
        End With


        ' ID follows IdObjet, which only the "D" and "S" branches set, from the content id.
        oContenant.ID = oContenant.IdObjet

        Return oContenant
    End Function
    ''' <summary>
    ''' Builds a row for contracts reaching their notice date: convention, container number,
    ''' location code, notice date, other party and contract reference. It has no placeholder mode,
    ''' so every call reads the current row.
    ''' </summary>
    Private Function CreateContratsAEcheanceFromDataReader(ByVal oSession As Commun.DAL.DALSession, ByRef objReader As OracleDataReader) As ContenantReportEntity
        Dim oContenant As ContenantReportEntity = New ContenantReportEntity
        With objReader
            oContenant.OSession = oSession
            If Not .IsDBNull(0) Then oContenant.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then oContenant.NoContenant = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then oContenant.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then oContenant.DateAvis = .GetDateTime(3)
            If Not .IsDBNull(4) Then oContenant.AutrePartie = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then oContenant.CoteContrat = BaseDAL.EncodeString(.GetString(5))
        End With


        ' IdObjet is not read by this builder, so ID takes whatever the new entity holds.
        oContenant.ID = oContenant.IdObjet

        Return oContenant
    End Function
    ''' <summary>
    ''' Builds a row for contracts to microfilm. Columns 3 and 4 are not read, but the contract
    ''' reference is still taken from column 5, so the query must return at least six columns.
    ''' </summary>
    Private Function CreateContratsAMicrofilmerFromDataReader(ByVal oSession As Commun.DAL.DALSession, ByRef objReader As OracleDataReader) As ContenantReportEntity
        Dim oContenant As ContenantReportEntity = New ContenantReportEntity
        With objReader
            oContenant.OSession = oSession
            If Not .IsDBNull(0) Then oContenant.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then oContenant.NoContenant = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then oContenant.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(5) Then oContenant.CoteContrat = BaseDAL.EncodeString(.GetString(5))
        End With


        oContenant.ID = oContenant.IdObjet

        Return oContenant
    End Function

#End Region

End Class
