' Builds report entities for physical files and their tasks from SqlDataReader rows, and derives
' retention-period strings from a file's conservation calendar. Every reader takes columns by
' ordinal index, so each depends on the exact column order of the query that feeds it. The
' reminder-notice reader maps one task row per call and returns Nothing for masked rows. The
' transfer-slip reader maps one file row and runs a further lookup per row through
' GetNbrDossiersPhysiques for box counts and date bounds. It then loads the conservation calendar
' and, for specific rules, builds a retention string from GetDelaisConservation, which replaces
' each empty period code through GetDelaiCodeEmpty.
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Business.Cache
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades



Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

#Region "Helper"

    ''' <summary>
    ''' Maps the current row (columns 0 to 34) to a reminder entity. Rows whose mask flag is set
    ''' yield Nothing, so callers must skip Nothing results. The reader must already be positioned
    ''' on a row; this method never calls Read.
    ''' </summary>
    Private Function CreateAvisRelanceFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal typeObjet As Integer, ByVal usagerDeA As String, taskNumberActivate As Boolean) As DossierPhysiqueReportEntity
        Dim aviRelance As DossierPhysiqueReportEntity
        Dim uniteAdmDe As String = String.Empty
        Dim uniteAdmA As String = String.Empty
        'Nouveaux champs
        Dim numGroupeTasks As Long = 0
        ' Defaults to False, so a null mask column keeps the row.
        Dim sigMasque As Boolean
        With objReader
            aviRelance = New DossierPhysiqueReportEntity
            aviRelance.OSession = oSession
            aviRelance.TypeObjet = typeObjet
            aviRelance.UsagerDeA = usagerDeA
            If Not .IsDBNull(0) Then aviRelance.IdConvention = .GetInt64(0)
            If Not .IsDBNull(1) Then aviRelance.Convention = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then aviRelance.TitreObjet = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then aviRelance.IdDocumentPhysique = .GetInt64(3)
            If Not .IsDBNull(4) Then aviRelance.CodeUnitAdmin = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then aviRelance.UniteAdm_Description = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then aviRelance.IdTache = .GetInt64(6)
            ' The rank and level columns come back as decimals and are narrowed to Int32; a value
            ' outside the Int32 range would throw here.
            If Not .IsDBNull(7) Then aviRelance.RangTache = Convert.ToInt32(.GetDecimal(7))
            If Not .IsDBNull(8) Then aviRelance.IdTypeTache = .GetInt64(8)
            If Not .IsDBNull(9) Then aviRelance.IdAuteur = .GetInt64(9)
            If Not .IsDBNull(10) Then aviRelance.DateTransmission = .GetDateTime(10)
            'Nouveaux champs d'échéance
            If Not .IsDBNull(12) Then
                aviRelance.DateEcheanceRef = .GetDateTime(12)
                aviRelance.DateReport = .GetDateTime(12)
            ElseIf Not .IsDBNull(11) Then
                aviRelance.DateEcheanceRef = .GetDateTime(11)
            End If
            If Not .IsDBNull(13) Then aviRelance.DateCompletee = .GetDateTime(13)
            If Not .IsDBNull(14) Then aviRelance.RemarquesTache = EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then aviRelance.TypeTache = EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then aviRelance.TitreMeta = EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then aviRelance.ValeurMeta = EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then aviRelance.NomDe = EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then aviRelance.PrenomDe = EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then aviRelance.FonctionDe = EncodeString(.GetString(20))

            ' Columns 21 and 22 are the two parts of the sender's administrative unit. Each is
            ' reset to empty when null so that no value carries over into the combined label.
            If Not .IsDBNull(21) Then
                uniteAdmDe = EncodeString(.GetString(21))
            Else
                uniteAdmDe = String.Empty
            End If
            If Not .IsDBNull(22) Then
                uniteAdmA = EncodeString(.GetString(22))
            Else
                uniteAdmA = String.Empty
            End If

            ' The combined "part - part" label is set only when both parts are non-empty. If
            ' either part is missing, UAUsagerDe keeps its default.
            If Not String.IsNullOrEmpty(uniteAdmDe) And Not String.IsNullOrEmpty(uniteAdmA) Then
                aviRelance.UAUsagerDe = uniteAdmDe & " - " & uniteAdmA
            End If

            If Not .IsDBNull(23) Then aviRelance.NomA = EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then aviRelance.PrenomA = EncodeString(.GetString(24))
            If Not .IsDBNull(25) Then aviRelance.FonctionA = EncodeString(.GetString(25))

            ' The same two locals are reused for the recipient's unit (columns 26 and 27). That is
            ' why both branches reassign them explicitly rather than relying on the sender values.
            If Not .IsDBNull(26) Then
                uniteAdmDe = EncodeString(.GetString(26))
            Else
                uniteAdmDe = String.Empty
            End If
            If Not .IsDBNull(27) Then
                uniteAdmA = EncodeString(.GetString(27))
            Else
                uniteAdmA = String.Empty
            End If

            If Not String.IsNullOrEmpty(uniteAdmDe) And Not String.IsNullOrEmpty(uniteAdmA) Then
                aviRelance.UAUsagerA = uniteAdmDe & " - " & uniteAdmA
            End If

            If Not .IsDBNull(28) Then aviRelance.IdTacheParent = .GetInt64(28)
            If Not .IsDBNull(29) Then aviRelance.TitreTache = EncodeString(.GetString(29))

            If Not .IsDBNull(30) Then aviRelance.LLevel = Convert.ToInt32(.GetDecimal(30))
            ' Level 3 rows sort under their parent task's id, and all other levels sort under
            ' their own id. For example, a level-3 row with IdTache 40 and IdTacheParent 12 gets
            ' IdTacheTri 12.
            If aviRelance.LLevel = 3 Then 'Si c'est un sous tache, on assigne l'id de la tache parent
                aviRelance.IdTacheTri = aviRelance.IdTacheParent
            Else
                aviRelance.IdTacheTri = aviRelance.IdTache
            End If
            'Nouveaux champs
            If Not .IsDBNull(31) Then aviRelance.IdTachePrinc = .GetInt64(31)
            If Not .IsDBNull(32) Then aviRelance.GroupTaskNumber = .GetInt64(32)
            If Not .IsDBNull(33) Then numGroupeTasks = .GetInt64(33)
            ' The mask column holds a character flag that MssqlCommun.SetBooleanFromChar turns
            ' into a Boolean.
            If Not .IsDBNull(34) Then sigMasque = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(34)))


            ' A task with no parent (IdTacheParent 0) is numbered with the group count from column
            ' 33; a subtask uses its own rank. For example, a top-level task with column 33 = 5
            ' gets TaskNumber 5.
            If aviRelance.IdTacheParent = 0 Then
                aviRelance.TaskNumber = numGroupeTasks
            Else
                aviRelance.TaskNumber = aviRelance.RangTache
            End If
            aviRelance.TaskNumberActivate = taskNumberActivate

            ' These two fields are always reset to empty strings, whatever the row contains.
            aviRelance.NomAuteur = String.Empty
            aviRelance.SyGIDSC = String.Empty

            ' The entity is fully built before being discarded, so masked rows still read every
            ' column but return Nothing.
            If sigMasque = True Then
                aviRelance = Nothing
            End If


        End With

        Return aviRelance

    End Function

    ''' <summary>
    ''' Maps one row (columns 0 to 19) to a transfer-slip entity. Along the way it runs a count
    ''' lookup for the file's box, derives a date range from the settings, and loads the
    ''' conservation calendar. This means each row triggers further database work through the
    ''' session.
    ''' </summary>
    Private Function CreateBordereauTransfertCDSAFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, ByVal etat() As String, idUniteAdm As Long, ByVal params As Parametres) As DossierPhysiqueReportEntity
        Dim dossierphysique As DossierPhysiqueReportEntity
        Dim numSequence As Long
        Dim conserv_active As Long
        Dim conserv_semiAct As Long
        ' Starts as an empty list and is replaced by the result of GetNbrDossiersPhysiques before
        ' element 0 is read below.
        Dim listDossierPhysique As New List(Of DossierPhysiqueReportEntity)
        With objReader
            dossierphysique = New DossierPhysiqueReportEntity
            dossierphysique.OSession = oSession
            If Not .IsDBNull(0) Then dossierphysique.Convention = EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then dossierphysique.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then dossierphysique.IdDossierPhysique = .GetInt64(2)
            If Not .IsDBNull(3) Then dossierphysique.TitreObjet = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then
                ' The description is kept only when it differs from the title, so an identical
                ' text is not shown twice.
                If EncodeString(.GetString(4)) <> dossierphysique.TitreObjet Then
                    dossierphysique.Description = EncodeString(.GetString(4))
                End If
            End If
            If Not .IsDBNull(5) Then dossierphysique.DateOuverture = .GetDateTime(5)
            If Not .IsDBNull(6) Then dossierphysique.DateFermeture = .GetDateTime(6)
            If Not .IsDBNull(7) Then
                Dim decEtat As Decimal = .GetDecimal(7)
                ' The state column is a decimal code mapped to a French label. Codes outside 0 to
                ' 4 leave Etat unset.
                Select Case decEtat
                    Case 0
                        dossierphysique.Etat = "Actif"
                    Case 1
                        dossierphysique.Etat = "Semi-Actif"
                    Case 2
                        dossierphysique.Etat = "Inactif"
                    Case 3
                        dossierphysique.Etat = "Détruit"
                    Case 4
                        dossierphysique.Etat = "Versé"
                End Select
            End If
            If Not .IsDBNull(8) Then dossierphysique.IdRegle = .GetInt64(8)
            If Not .IsDBNull(9) Then dossierphysique.CodeRegle = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then dossierphysique.NumeroSequence = EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then dossierphysique.CodeClass = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then dossierphysique.TitreCodeClass = EncodeString(.GetString(12))
            'Unite administrative
            If Not .IsDBNull(13) Then dossierphysique.CodeUnitAdmin = EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then dossierphysique.UniteAdm_Description = EncodeString(.GetString(14))
            ' With a box number, counts are looked up for that box within the convention, state
            ' filter and unit. With no box, the label becomes "N/A" and the lookup passes Nothing
            ' as the box.
            If Not .IsDBNull(15) Then
                dossierphysique.NoBoite = EncodeString(.GetString(15))
                listDossierPhysique = Me.GetNbrDossiersPhysiques(oSession, dossierphysique.IdConvention, dossierphysique.NoBoite, etat, idUniteAdm)
            ElseIf dossierphysique.NoBoite = Nothing Then
                dossierphysique.NoBoite = "N/A"
                listDossierPhysique = Me.GetNbrDossiersPhysiques(oSession, dossierphysique.IdConvention, Nothing, etat, idUniteAdm)
            End If
            ' Only the first element of the lookup result is used. Its date bounds are copied only
            ' when the count is positive and the dates have values.
            dossierphysique.NbrDossiersPhysiques = listDossierPhysique(0).NbrDossiersPhysiques
            If dossierphysique.NbrDossiersPhysiques > 0 Then
                If listDossierPhysique(0).DateMinOuverture.HasValue Then dossierphysique.DateMinOuverture = listDossierPhysique(0).DateMinOuverture
                If listDossierPhysique(0).DateMaxFermeture.HasValue Then dossierphysique.DateMaxFermeture = listDossierPhysique(0).DateMaxFermeture
            End If

            If Not .IsDBNull(16) Then dossierphysique.AnneeFinanciere = EncodeString(.GetString(16))
            dossierphysique.Params = params

            ' The settings choose where the DateDe/DateA range comes from. For the opening-date
            ' and closing-date modes, the range runs from opening to closing, or collapses to the
            ' opening date when there is no closing date or it equals DateTime.MinValue.
            If dossierphysique.Params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateOuverture Or dossierphysique.Params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture Then
                dossierphysique.DateDe = dossierphysique.DateOuverture
                If dossierphysique.DateFermeture.HasValue AndAlso dossierphysique.DateFermeture > DateTime.MinValue Then
                    dossierphysique.DateA = dossierphysique.DateFermeture
                Else
                    dossierphysique.DateA = dossierphysique.DateOuverture
                End If
            ElseIf dossierphysique.Params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.AnneFinanciere Then
                If Not String.IsNullOrEmpty(dossierphysique.AnneeFinanciere) Then
                    ' A 9-character financial year spans two years. For example, "2019-2020" gives
                    ' DateDe 1 January 2019 and DateA 1 January 2020.
                    If dossierphysique.AnneeFinanciere.Length = 9 Then
                        dossierphysique.DateDe = Convert.ToDateTime(String.Concat("01/01/", Left(dossierphysique.AnneeFinanciere, 4)))
                        dossierphysique.DateA = Convert.ToDateTime(String.Concat("01/01/", Right(dossierphysique.AnneeFinanciere, 4)))
                    ElseIf dossierphysique.AnneeFinanciere.Length = 5 Then
                        If Left(dossierphysique.AnneeFinanciere, 1) = "-" Then
                            dossierphysique.DateDe = Convert.ToDateTime(String.Concat("01/01/", Right(dossierphysique.AnneeFinanciere, 4)))
                            dossierphysique.DateA = Convert.ToDateTime(String.Concat("01/01/", Right(dossierphysique.AnneeFinanciere, 4)))
                        Else
                            dossierphysique.DateDe = Convert.ToDateTime(String.Concat("01/01/", Left(dossierphysique.AnneeFinanciere, 4)))
                            dossierphysique.DateA = Convert.ToDateTime(String.Concat("01/01/", Left(dossierphysique.AnneeFinanciere, 4)))
                        End If
                    End If
                End If
            End If
            ' The sequence number and the two conservation values stay 0 when null, and
            ' FormaterCodeClassComplet formats them together with the class code.
            If Not .IsDBNull(17) Then numSequence = .GetInt64(17)
            If Not .IsDBNull(18) Then conserv_active = .GetInt64(18)
            If Not .IsDBNull(19) Then conserv_semiAct = .GetInt64(19)

            ' The code formatting gets MyBase.Session, while the calendar lookup on the next line
            ' uses the entity's own OSession.
            dossierphysique.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(dossierphysique.CodeClass, numSequence, conserv_active, conserv_semiAct, dossierphysique.IdConvention,
                                                                                            dossierphysique.NumeroSequence, MyBase.Session)

            dossierphysique.CalendrierConservation = Calendrier.GetCalendrier(dossierphysique.IdDossierPhysique, dossierphysique.OSession)

            ' The retention string is built only for an existing file whose calendar rule is
            ' flagged as specific. GetDelaisConservation fetches the calendar again by id.
            If (CLng(dossierphysique.IdDossierPhysique) > 0) AndAlso (dossierphysique.CalendrierConservation.CalendrierRegleConservation.Specifique = True) Then
                dossierphysique.DelaisConservation = GetDelaisConservation(dossierphysique.IdDossierPhysique, oSession)
            End If

        End With

        Return dossierphysique
    End Function

    ''' <summary>
    ''' Maps an aggregate row holding a count and the earliest opening and latest closing dates. The
    ''' count column must be a 32-bit integer.
    ''' </summary>
    Private Function CreateNbrDossiersPhysiquesFromDataReader(oSession As DALSession, ByRef objReader As SqlClient.SqlDataReader) As DossierPhysiqueReportEntity
        Dim dossierphysique As DossierPhysiqueReportEntity
        With objReader
            dossierphysique = New DossierPhysiqueReportEntity
            dossierphysique.OSession = oSession
            ' Both dates start at DateTime.MinValue and are read only when the count is positive.
            ' A zero count therefore keeps MinValue, even if the date columns are not null.
            dossierphysique.DateMinOuverture = DateTime.MinValue
            dossierphysique.DateMaxFermeture = DateTime.MinValue
            If Not .IsDBNull(0) Then dossierphysique.NbrDossiersPhysiques = .GetInt32(0)
            If dossierphysique.NbrDossiersPhysiques > 0 Then
                If Not .IsDBNull(1) Then dossierphysique.DateMinOuverture = .GetDateTime(1)
                If Not .IsDBNull(2) Then dossierphysique.DateMaxFermeture = .GetDateTime(2)
            End If
        End With
        Return dossierphysique
    End Function


    ''' <summary>
    ''' Builds a hyphen-joined string of the active, semi-active and inactive period codes for a
    ''' calendar, using the primary copy's rule when the calendar's copy type is primary and the
    ''' secondary copy's rule otherwise. A zero period id or a period that is not found is skipped.
    ''' Returns an empty string when no calendar is found.
    ''' </summary>
    Private Function GetDelaisConservation(id As Long, OSession As DALSession) As String

        Dim delaisconser As String = String.Empty
        Dim delaiconservation As DelaisConservation
        Dim calendrierClass As Calendrier
        calendrierClass = Calendrier.GetCalendrier(id, OSession)

        If calendrierClass IsNot Nothing Then
            If calendrierClass.TypeExemplaire = ExemplaireTypes.primaire Then

                ' delais code active
                If calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
                    If delaiconservation IsNot Nothing Then
                        ' An empty code is replaced by GetDelaiCodeEmpty and written back into the
                        ' period object's Code before it is appended.
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaiconservation.Code.ToString
                    End If
                End If
                'delais code semiactive
                If calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If
                'delais code Inactive
                If calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If

            Else

                ' delais code active
                If calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
                    If delaiconservation IsNot Nothing Then
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaiconservation.Code.ToString
                    End If
                End If
                'delais code semiactive
                If calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If
                'delais code Inactive
                If calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If

            End If


        End If
        ' The result is returned through the function name rather than a Return statement.
        GetDelaisConservation = delaisconser
        delaiconservation = Nothing
        calendrierClass = Nothing

    End Function

    ''' <summary>
    ''' Returns only the inactive period's code for the calendar, taken from the primary or
    ''' secondary copy's rule according to the copy type. It returns an empty string when there is
    ''' no calendar, no inactive period id, or no matching period.
    ''' </summary>
    Private Function GetDelaiInactif(ByVal id As Long, ByVal OSession As DALSession) As String


        Dim delaisconser As String = String.Empty
        Dim delaiconservation As DelaisConservation
        Dim calendrierClass As Calendrier
        calendrierClass = Calendrier.GetCalendrier(id, OSession)
        If calendrierClass IsNot Nothing Then

            If calendrierClass.TypeExemplaire = ExemplaireTypes.primaire Then

                'delais code Inactive
                If calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        ' As in GetDelaisConservation, an empty code is replaced with a
                        ' placeholder and written back to the period object.
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If

            Else
                'delais code Inactive
                If calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                    delaiconservation = DelaisConservation.GetDelaisConservation(OSession, calendrierClass.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    If delaiconservation IsNot Nothing Then
                        If delaisconser <> String.Empty Then
                            delaisconser = delaisconser + "-"
                        End If
                        delaiconservation.Code = GetDelaiCodeEmpty(delaiconservation.Code, delaiconservation.TypeDelais)
                        delaisconser = delaisconser + delaiconservation.Code.ToString
                    End If
                End If

            End If

        End If
        GetDelaiInactif = delaisconser
        delaiconservation = Nothing
        calendrierClass = Nothing

    End Function

    ''' <summary>
    ''' Returns the code unchanged when it is non-empty. Otherwise it gives a fixed code for three
    ''' period types. Because VB string equality treats Nothing as equal to String.Empty, a Nothing
    ''' code is also replaced. Any other type with an empty code returns the input as is.
    ''' </summary>
    Public Function GetDelaiCodeEmpty(ByVal code As String, ByVal type As DelaisType) As String
        Dim codeNotEmpty As String = code
        If code = String.Empty Then
            Select Case type
                Case DelaisType.VERIFICATION
                    codeNotEmpty = "777"
                Case DelaisType.VIGUEUR
                    codeNotEmpty = "888"
                Case DelaisType.MISEAJOUR
                    codeNotEmpty = "999"
            End Select
        End If
        Return codeNotEmpty
    End Function

#End Region

End Class
