' Turns the current row of an OracleDataReader into a DossierPhysiqueReportEntity for several
' report exports, reading every column by fixed ordinal, so each query feeding a builder must
' return its columns in exactly that order. The physical-file builder does the most work: it turns
' state and copy codes into labels, moves dates into a repetitive year, fills the volume or folder
' range display fields, can build a classification plan title, and finds the box and depot through
' content or location lookups. It also sets the class fields m_nbrEtiquette and m_nbrVC for the
' current row. The four other builders copy a few text and date columns for iconographic,
' deliberation, bibliographic and catalog exports. No builder advances or closes the reader, and
' text columns pass through BaseDAL.EncodeString before they are stored.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports DataAccess = GALMEZA.Weldarex.AlroTo.Commun.Oracle.Shared
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades


Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Champs privés"
#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Builds one export row from the reader's current position, or a blank row when EmptyLine is
    ''' True, in which case the reader is never read. CntDe is the first number of a folder range.
    ''' AnneeDossierRepetitif above zero turns on date shifting for rows whose column 29 is "0". The
    ''' affXxx flags count as on only when they equal "1".
    ''' </summary>
    Private Function CreateDossierPhysiqueExportFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, _
                                      ByRef objReader As OracleDataReader, _
                                      ByVal affVolume As String, _
                                      ByVal affTitrePlan As String, _
                                      ByVal affTitrePlanNiv1 As String, _
                                      ByVal affTitrePlanNiv2 As String, _
                                      ByVal EmptyLine As Boolean, _
                                      ByVal CntDe As Integer, _
                                      ByVal AnneeDossierRepetitif As Integer) As DossierPhysiqueReportEntity

        Dim objTmp As New DossierPhysiqueReportEntity
        Dim dr As OracleDataReader = objReader

        objTmp.OSession = oSession

        ' These four stay 0 when their columns are null, and that 0 is what both class code
        ' formatters receive.
        Dim Annee As Int64, Periode As Int64, Categorie As Int64, Folio As Int64
        If Not EmptyLine Then
            If Not dr.IsDBNull(0) Then objTmp.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(0))
            If Not dr.IsDBNull(1) Then objTmp.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(1))

            'Volume . sera déterminé plus bas dans affVolume
            If Not dr.IsDBNull(2) Then objTmp.Volume = Int64.Parse(dr.GetDecimal(2).ToString())

            If Not dr.IsDBNull(3) Then objTmp.DateOuverture = dr.GetDateTime(3)

            ' The same test, on column 29 and AnneeDossierRepetitif, is run again for the closing
            ' date further down, so the two dates are shifted independently, each only when it is
            ' present.
            If Not dr.IsDBNull(29) AndAlso GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(29)) = "0" AndAlso AnneeDossierRepetitif > 0 AndAlso objTmp.DateOuverture.HasValue Then
                ' Moves the opening date into the repetitive year and keeps the month and day.
                ' A file opened in year 10 with AnneeDossierRepetitif 12 gets AddYears(2).
                ' A row with no opening date (column 3 null) is left as is. A Feb 29 date lands
                ' on Feb 28 when the target year is not a leap year.
                objTmp.DateOuverture = objTmp.DateOuverture.Value.AddYears(AnneeDossierRepetitif - objTmp.DateOuverture.Value.Year)
            End If

            If Not dr.IsDBNull(4) Then
                Dim dCodeEtat As Decimal = dr.GetDecimal(4)

                ' Any code that matches none of these five states leaves Etat at the entity's
                ' default.
                If dCodeEtat = EtatsCalendrier.ACTIF Then
                    objTmp.Etat = "Actif"
                ElseIf dCodeEtat = EtatsCalendrier.SEMI_ACTIF Then
                    objTmp.Etat = "Semi-Actif"
                ElseIf dCodeEtat = EtatsCalendrier.INACTIF Then
                    objTmp.Etat = "Inactif"
                ElseIf dCodeEtat = EtatsCalendrier.DETRUIT Then
                    objTmp.Etat = "Détruit"
                ElseIf dCodeEtat = EtatsCalendrier.VERSE Then
                    objTmp.Etat = "Versé"
                End If

            End If

            If Not dr.IsDBNull(5) Then
                Dim dCodeTypeExemplaire As Decimal = dr.GetDecimal(5)
                ' Only the secondary and primary codes map, to "S" and "P"; any other code leaves
                ' TypeExemplaire unset.
                If dCodeTypeExemplaire = ExemplaireTypes.SECONDAIRE Then
                    objTmp.TypeExemplaire = "S"
                ElseIf dCodeTypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                    objTmp.TypeExemplaire = "P"
                End If

            End If

            If Not dr.IsDBNull(6) Then objTmp.CodeUnitAdmin = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(6))
            If Not dr.IsDBNull(7) Then objTmp.CodeClass = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(7))
            If Not dr.IsDBNull(8) Then objTmp.Support = dr.GetInt64(8)
            If Not dr.IsDBNull(9) Then objTmp.NumeroSequence = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(9))
            If Not dr.IsDBNull(10) Then objTmp.UniteAdm_Description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(10))
            If Not dr.IsDBNull(11) Then objTmp.DateCreation = dr.GetDateTime(11)
            ' m_nbrEtiquette is a class field, so it is reset first: a null column 12 gives 0,
            ' which is turned into one below.
            m_nbrEtiquette = 0
            If Not dr.IsDBNull(12) Then m_nbrEtiquette = Convert.ToInt32(dr.GetDecimal(12))

            If m_nbrEtiquette = 0 Then
                'Pour le moment c'est une etiquette par defaut
                m_nbrEtiquette = 1
            End If

            If Not dr.IsDBNull(13) Then objTmp.DateTransfert = dr.GetDateTime(13)
            If Not dr.IsDBNull(14) Then objTmp.DateDisposition = dr.GetDateTime(14)
            If Not dr.IsDBNull(15) Then objTmp.ID = dr.GetInt64(15)
            If Not dr.IsDBNull(16) Then objTmp.Classeur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(16))
            If Not dr.IsDBNull(17) Then objTmp.NoBoite = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(17))
            If Not dr.IsDBNull(18) Then objTmp.Depot = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(18))
            If Not dr.IsDBNull(19) Then Annee = dr.GetInt64(19)
            If Not dr.IsDBNull(20) Then Periode = dr.GetInt64(20)
            If Not dr.IsDBNull(21) Then Categorie = dr.GetInt64(21)
            If Not dr.IsDBNull(22) Then Folio = dr.GetInt64(22)
            ' Combines CodeClass, year, period, category, folio and sequence into the full
            ' calendar code, using the inherited Session rather than the oSession argument.
            objTmp.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(objTmp.CodeClass, Annee, Periode,
                                                                                    Categorie, Folio,
                                                                                    objTmp.NumeroSequence, Session)

            If Not dr.IsDBNull(23) Then objTmp.IDParent = dr.GetInt64(23)
            If Not dr.IsDBNull(24) Then objTmp.DateModification = dr.GetDateTime(24)
            If Not dr.IsDBNull(25) Then objTmp.AnneeFinanciere = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(25))
            If Not dr.IsDBNull(26) Then objTmp.description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(26))

            'NbrChemise
            If Not dr.IsDBNull(27) Then objTmp.NbrChemise = Convert.ToInt32(dr.GetDecimal(27))

            'Pour les entrees V/Cote et Chemise/V/Cote
            If Not dr.IsDBNull(31) Then objTmp.NoContenant = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(31))
            If Not dr.IsDBNull(32) Then objTmp.DescriptionContenant = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(32))
            If Not dr.IsDBNull(33) Then objTmp.DateFermeture = dr.GetDateTime(33)
            ' The closing date gets the same year move as the opening date; a closing date in year
            ' 11 with AnneeDossierRepetitif 12 gets AddYears(1).
            If objTmp.DateFermeture.HasValue AndAlso Not dr.IsDBNull(29) AndAlso GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(29)) = "0" AndAlso AnneeDossierRepetitif > 0 Then
                objTmp.DateFermeture = objTmp.DateFermeture.Value.AddYears(AnneeDossierRepetitif - objTmp.DateFermeture.Value.Year)
            End If
            If Not dr.IsDBNull(34) Then objTmp.DescriptionLocalisation = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(34))

            'Choix du volume
            objTmp.AffVolume = "1"
            ' Defaults are set first so a row with neither several volumes nor several folders
            ' shows no volume and no range.
            objTmp.AffichageVolume = String.Empty
            objTmp.AffichageNbrChemiseDe = String.Empty
            objTmp.AffichageNbrChemiseA = String.Empty
            ' m_nbrVC is reset for each row so a row without folders does not keep the previous
            ' row's folder count.
            m_nbrVC = 1

            ' Volume takes priority over folders. With Volume 3 and NbrChemise 5, AffichageVolume
            ' is 3, m_nbrVC stays 1 and the range stays empty. With Volume 1, NbrChemise 4 and
            ' CntDe 1, the range is "1" to "4" and m_nbrVC is 4.
            If objTmp.Volume > 1 Then
                objTmp.AffichageVolume = objTmp.Volume
                ' The caller's affVolume flag is copied only for multi-volume rows; every other
                ' row keeps "1".
                objTmp.AffVolume = affVolume
            ElseIf objTmp.NbrChemise > 1 Then
                m_nbrVC = objTmp.NbrChemise
                objTmp.AffichageNbrChemiseDe = CntDe.ToString()
                objTmp.AffichageNbrChemiseA = objTmp.NbrChemise.ToString()
            End If

            'Plan de classification
            If affTitrePlan = "1" Then
                ' Columns 28 and 30 are read only when the plan title is wanted; otherwise
                ' TitreCodeClass and CodeClassIDParent stay unset.
                If Not dr.IsDBNull(28) Then objTmp.TitreCodeClass = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(28))
                If Not dr.IsDBNull(30) Then objTmp.CodeClassIDParent = dr.GetInt64(30)
                ' The parent titles come before the row's own title. If GetTitresPlan returns "A"
                ' and the row title is "B", the result is "A ► B". An empty return leaves the
                ' title unchanged.
                If affTitrePlanNiv1 = "1" Or affTitrePlanNiv2 = "1" Then
                    Dim titrePlanClassification As String = GetTitresPlan(objTmp.CodeClassIDParent, affTitrePlanNiv1)
                    If Not String.IsNullOrEmpty(titrePlanClassification) Then
                        objTmp.TitreCodeClass = titrePlanClassification & " ► " & objTmp.TitreCodeClass
                    End If
                End If

                ' The year, period and category part is added after a slash, giving for example "A
                ' ► B/code". When the formatter returns nothing, no slash is added.
                Dim codeFolio As String = Calendrier.FormaterCodeClassCompletTitre(Annee, Periode, Categorie, Session)
                If Not String.IsNullOrEmpty(codeFolio) Then
                    objTmp.TitreCodeClass &= "/" & codeFolio
                End If
            End If

            'localisation
            Dim objContenu As ContenuDetaille = New ContenuDetailleContexte().ObtenirContenuDetaillePar(objTmp.ID)
            Dim objContenant As Contenant = Nothing
            Dim objLocalisation As LocalisationDeBase = Nothing
            Dim locCtx As New LocalisationDeBaseContexte

            ' A detailed content record takes priority. When one exists, box and depot come from
            ' its container. Otherwise they come from the file's basic location.
            If objContenu IsNot Nothing Then
                objContenant = Contenant.GetContenantSimple(objContenu.IdContenant, Session)
                objTmp.PrintBox = objContenant.NoContenant
                objTmp.PrintDepot = objContenant.CodeDepot
            Else
                ' Fallback lookup by the file's ID. Box and depot are each set only when the
                ' location gives them, so either one may stay unset.
                objLocalisation = locCtx.ObtenirUneLocalisationDeBaseSelonDosPhys(objTmp.ID)

                If objLocalisation IsNot Nothing AndAlso Not String.IsNullOrEmpty(objLocalisation.Boite) Then
                    objTmp.PrintBox = objLocalisation.Boite
                End If

                ' A depot is looked up only when the location points to one (IdDepot above zero),
                ' and its code is used rather than its ID.
                If objLocalisation IsNot Nothing AndAlso objLocalisation.IdDepot > 0 Then
                    Dim objDepot As Depot = DepotContexte.ObtenirUnDepot(Session, objLocalisation.IdDepot)

                    If objDepot IsNot Nothing Then
                        objTmp.PrintDepot = objDepot.Code
                    End If
                End If
            End If
        Else
            ' Blank row: the listed fields are cleared so the report prints an empty line.
            ' DateOuverture is set to Date.MinValue instead of being left without a value.
            ' m_nbrEtiquette and m_nbrVC are not touched here, so they keep the previous row's
            ' values.
            objTmp.Convention = String.Empty
            objTmp.Titre = String.Empty
            objTmp.Volume = 0
            objTmp.DateOuverture = Date.MinValue
            objTmp.Etat = String.Empty
            objTmp.TypeExemplaire = String.Empty
            objTmp.CodeUnitAdmin = String.Empty
            objTmp.CodeClass = String.Empty
            objTmp.Support = String.Empty
            objTmp.NumeroSequence = String.Empty
            objTmp.UniteAdm_Description = String.Empty
            objTmp.AffVolume = String.Empty
            objTmp.Classeur = String.Empty
            objTmp.NoBoite = String.Empty
            objTmp.Depot = String.Empty
            objTmp.AnneeFinanciere = String.Empty
            objTmp.description = String.Empty
        End If

        ' This clears only the local copy. The caller's objReader is a separate variable, so its
        ' reader stays open and at the same row.
        dr = Nothing
        Return objTmp
    End Function

    ''' <summary>
    ''' Iconographic export row, with columns 0 to 9 in this order: convention, title, description,
    ''' opening date, closing date, admin unit code and description, cote, author and remarks.
    ''' Unlike the physical-file builder, it moves no dates and does no lookups.
    ''' </summary>
    Private Function CreateDossiersIconographiques(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, _
                                    ByRef objReader As OracleDataReader) As DossierPhysiqueReportEntity

        Dim objTmp As New DossierPhysiqueReportEntity
        Dim dr As OracleDataReader = objReader

        objTmp.OSession = oSession

        If Not dr.IsDBNull(0) Then objTmp.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(0))
        If Not dr.IsDBNull(1) Then objTmp.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(1))
        If Not dr.IsDBNull(2) Then objTmp.description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(2))
        ' Dates are copied as stored; the repetitive-year move applies only in the physical-file
        ' builder.
        If Not dr.IsDBNull(3) Then objTmp.DateOuverture = dr.GetDateTime(3)
        If Not dr.IsDBNull(4) Then objTmp.DateFermeture = dr.GetDateTime(4)

        If Not dr.IsDBNull(5) Then objTmp.CodeUnitAdmin = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(5))
        If Not dr.IsDBNull(6) Then objTmp.UniteAdm_Description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(6))
        If Not dr.IsDBNull(7) Then objTmp.Cote = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(7))
        If Not dr.IsDBNull(8) Then objTmp.Auteur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(8))
        If Not dr.IsDBNull(9) Then objTmp.Remarques = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(9))

        dr = Nothing
        Return objTmp
    End Function

    ''' <summary>
    ''' Deliberation and minutes export row. Columns 0 to 8 are text, and column 9 is the
    ''' deliberation date, the only date read.
    ''' </summary>
    Private Function CreateDossiersDeliberationProcesVerbauxFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, _
                                    ByRef objReader As OracleDataReader) As DossierPhysiqueReportEntity

        Dim objTmp As New DossierPhysiqueReportEntity
        Dim dr As OracleDataReader = objReader

        objTmp.OSession = oSession

        If Not dr.IsDBNull(0) Then objTmp.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(0))
        If Not dr.IsDBNull(1) Then objTmp.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(1))
        If Not dr.IsDBNull(2) Then objTmp.description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(2))
        If Not dr.IsDBNull(3) Then objTmp.CodeUnitAdmin = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(3))
        If Not dr.IsDBNull(4) Then objTmp.UniteAdm_Description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(4))
        If Not dr.IsDBNull(5) Then objTmp.Cote = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(5))
        If Not dr.IsDBNull(6) Then objTmp.Avis = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(6))
        If Not dr.IsDBNull(7) Then objTmp.Descripteur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(7))
        ' The property name Idendificateur is used as the entity spells it.
        If Not dr.IsDBNull(8) Then objTmp.Idendificateur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(8))
        If Not dr.IsDBNull(9) Then objTmp.DateDeliberation = dr.GetDateTime(9)

        dr = Nothing
        Return objTmp
    End Function

    ''' <summary>
    ''' Bibliographic reference row with four text columns: convention, title, author and AdrBiblio.
    ''' Null columns leave their properties unset.
    ''' </summary>
    Private Function CreateReferencesBibliographiquesFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, _
                                    ByRef objReader As OracleDataReader) As DossierPhysiqueReportEntity

        Dim objTmp As New DossierPhysiqueReportEntity
        Dim dr As OracleDataReader = objReader

        objTmp.OSession = oSession

        If Not dr.IsDBNull(0) Then objTmp.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(0))
        If Not dr.IsDBNull(1) Then objTmp.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(1))
        If Not dr.IsDBNull(2) Then objTmp.Auteur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(2))
        If Not dr.IsDBNull(3) Then objTmp.AdrBiblio = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(3))

        dr = Nothing
        Return objTmp
    End Function

    ''' <summary>
    ''' Catalog export row with five text columns. AnneeAcquisPubli is read as a string, not a
    ''' number, so the query must return it as text.
    ''' </summary>
    Private Function CreateDossiersCatalographiques(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, _
                                    ByRef objReader As OracleDataReader) As DossierPhysiqueReportEntity

        Dim objTmp As New DossierPhysiqueReportEntity
        Dim dr As OracleDataReader = objReader

        objTmp.OSession = oSession

        If Not dr.IsDBNull(0) Then objTmp.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(0))
        If Not dr.IsDBNull(1) Then objTmp.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(1))
        If Not dr.IsDBNull(2) Then objTmp.Auteur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(2))
        If Not dr.IsDBNull(3) Then objTmp.AnneeAcquisPubli = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(3))
        If Not dr.IsDBNull(4) Then objTmp.Cote = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(dr.GetString(4))

        ' As in the other builders, this clears only the local reference and leaves the caller's
        ' reader open.
        dr = Nothing
        Return objTmp
    End Function

#End Region

End Class
