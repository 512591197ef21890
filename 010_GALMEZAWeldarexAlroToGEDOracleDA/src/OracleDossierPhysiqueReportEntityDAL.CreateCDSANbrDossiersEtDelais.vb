' Builds physical-folder report entities from Oracle reader rows and works out the retention-delay
' strings shown with them. CreateBordereauTransfertCDSAFromDataReader maps one row and asks
' GetNbrDossiersPhysiques for the folder count and date range of the same convention and box. It
' then picks the DateDe/DateA range from the configured parameter and loads calendar data through
' Calendrier. CreateNbrDossiersPhysiquesFromDataReader maps a count row with its minimum opening
' and maximum closing dates. GetDelaisConservation and GetDelaiInactif read the conservation rule
' of a folder's calendar and join period codes, with GetDelaiCodeEmpty standing in for empty
' codes; GetStringUnitAdmGrantRead builds an SQL filter fragment from unit ids.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL

#Region "Internal Functions"


    ''' <summary>
    ''' Maps only the current row, so the caller must already have called Read. Columns are read by
    ''' position 0 to 19, so the select list feeding this reader must keep that order. A null column
    ''' leaves the matching property at its default.
    ''' </summary>
    Private Function CreateBordereauTransfertCDSAFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal etat() As String,
                                                                ByVal idUniteAdm As Long, ByVal params As Parametres) As DossierPhysiqueReportEntity
        Dim oDossierPhysiqueReportEntity As New DossierPhysiqueReportEntity
        Dim lstOfDossierPhysiqueReportEntity As New List(Of DossierPhysiqueReportEntity)
        ' These stay 0 when columns 17 to 19 are null, and are passed to FormaterCodeClassComplet
        ' as 0.
        Dim sp1 As Long, sp2 As Long, sp6 As Long

        ' Obtenir des références pour des raisons de lisibilité
        With objReader

            oDossierPhysiqueReportEntity.OSession = oSession
            If Not .IsDBNull(0) Then

                oDossierPhysiqueReportEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                oDossierPhysiqueReportEntity.IdConvention = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                oDossierPhysiqueReportEntity.IdDossierPhysique = .GetInt64(2)
            End If

            If Not .IsDBNull(3) Then
                oDossierPhysiqueReportEntity.TitreObjet = BaseDAL.EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                ' The encoded description is kept only when it differs from the encoded title, so
                ' a description equal to the title leaves Description unset.
                If BaseDAL.EncodeString(.GetString(4)) <> oDossierPhysiqueReportEntity.TitreObjet Then
                    oDossierPhysiqueReportEntity.Description = BaseDAL.EncodeString(.GetString(4))
                End If
            End If

            If Not .IsDBNull(5) Then
                oDossierPhysiqueReportEntity.DateOuverture = .GetDateTime(5)

            End If

            If Not .IsDBNull(6) Then
                oDossierPhysiqueReportEntity.DateFermeture = .GetDateTime(6)

            End If

            If Not .IsDBNull(7) Then
                ' The numeric state maps to a label; any value outside 0 to 4 leaves Etat unset.
                Select Case .GetDecimal(7)
                    Case Is = 0
                        oDossierPhysiqueReportEntity.Etat = "Actif"
                    Case Is = 1
                        oDossierPhysiqueReportEntity.Etat = "Semi-Actif"
                    Case Is = 2
                        oDossierPhysiqueReportEntity.Etat = "Inactif"
                    Case Is = 3
                        oDossierPhysiqueReportEntity.Etat = "Détruit"
                    Case Is = 4
                        oDossierPhysiqueReportEntity.Etat = "Versé"

                End Select
            End If

            If Not .IsDBNull(8) Then
                oDossierPhysiqueReportEntity.IDRegle = .GetInt64(8)
            End If
            If Not .IsDBNull(9) Then
                oDossierPhysiqueReportEntity.CodeRegle = BaseDAL.EncodeString(.GetString(9))
            End If

            ' Ajout n° Sequence 
            If Not .IsDBNull(10) Then
                oDossierPhysiqueReportEntity.NumeroSequence = BaseDAL.EncodeString(.GetString(10))
            End If

            ' Ajout code classification

            If Not .IsDBNull(11) Then
                oDossierPhysiqueReportEntity.CodeClass = BaseDAL.EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                oDossierPhysiqueReportEntity.TitreCodeClass = BaseDAL.EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                oDossierPhysiqueReportEntity.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(13))
            End If

            If Not .IsDBNull(14) Then
                oDossierPhysiqueReportEntity.UniteAdm_Description = BaseDAL.EncodeString(.GetString(14))
            End If

            ' With a box number, the count covers this convention and box. Without one, NoBoite
            ' becomes "N/A" and the count is requested with a Nothing box. The test on NoBoite
            ' reads the entity created above, not the reader.
            If Not .IsDBNull(15) Then
                oDossierPhysiqueReportEntity.NoBoite = BaseDAL.EncodeString(.GetString(15))
                lstOfDossierPhysiqueReportEntity = GetNbrDossiersPhysiques(oSession, oDossierPhysiqueReportEntity.IdConvention, oDossierPhysiqueReportEntity.NoBoite, etat, idUniteAdm)
            Else
                If oDossierPhysiqueReportEntity.NoBoite = Nothing Then
                    oDossierPhysiqueReportEntity.NoBoite = "N/A"
                    'Recupereration du nombre de dossiers où le numero boite = NULL
                    lstOfDossierPhysiqueReportEntity = GetNbrDossiersPhysiques(oSession, oDossierPhysiqueReportEntity.IdConvention, Nothing, etat, idUniteAdm)
                End If
            End If

            ' The count comes from the first entry of the returned list. Its dates are copied only
            ' when the count is positive and they are not Nothing; otherwise they keep their
            ' defaults.
            oDossierPhysiqueReportEntity.NbrDossiersPhysiques = lstOfDossierPhysiqueReportEntity(0).NbrDossiersPhysiques
            If oDossierPhysiqueReportEntity.NbrDossiersPhysiques > 0 Then

                If lstOfDossierPhysiqueReportEntity(0).DateMinOuverture IsNot Nothing Then
                    oDossierPhysiqueReportEntity.DateMinOuverture = lstOfDossierPhysiqueReportEntity(0).DateMinOuverture
                End If

                If lstOfDossierPhysiqueReportEntity(0).DateMaxFermeture IsNot Nothing Then
                    oDossierPhysiqueReportEntity.DateMaxFermeture = lstOfDossierPhysiqueReportEntity(0).DateMaxFermeture
                End If
            End If

            If Not .IsDBNull(16) Then
                oDossierPhysiqueReportEntity.AnneeFinanciere = BaseDAL.EncodeString(.GetString(16))
            End If


            oDossierPhysiqueReportEntity.params = params
            ' Opening/closing mode: DateDe is the opening date. DateA is the closing date when it
            ' is set and later than Date.MinValue, else the opening date again, so a folder
            ' without a closing date gets a one-date range.
            If oDossierPhysiqueReportEntity.params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture Or oDossierPhysiqueReportEntity.params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateOuverture Then
                oDossierPhysiqueReportEntity.DateDe = oDossierPhysiqueReportEntity.DateOuverture
                If oDossierPhysiqueReportEntity.DateFermeture IsNot Nothing AndAlso oDossierPhysiqueReportEntity.DateFermeture > Date.MinValue Then
                    oDossierPhysiqueReportEntity.DateA = oDossierPhysiqueReportEntity.DateFermeture
                Else
                    oDossierPhysiqueReportEntity.DateA = oDossierPhysiqueReportEntity.DateOuverture
                End If
            ElseIf oDossierPhysiqueReportEntity.params.CalCalDatPhySAI = parametresdateValidationDossierPhysique.AnneFinanciere Then
                ' Financial-year mode reads AnneeFinanciere by length. With nine characters, the
                ' first four give DateDe and the last four give DateA, each as 1 January of that
                ' year. With five characters starting with "-", the last four feed both dates; any
                ' other five characters use the first four for both. Other lengths, or an empty
                ' value, leave DateDe and DateA unset. Day and month are both 01, so the parse
                ' gives the same result whichever order the culture reads them in.
                If oDossierPhysiqueReportEntity.AnneeFinanciere <> "" Then

                    If oDossierPhysiqueReportEntity.AnneeFinanciere.Length = 9 Then
                        oDossierPhysiqueReportEntity.DateDe = Convert.ToDateTime("01/01/" + Left(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                        oDossierPhysiqueReportEntity.DateA = Convert.ToDateTime("01/01/" + Right(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                    ElseIf oDossierPhysiqueReportEntity.AnneeFinanciere.Length = 5 Then
                        If Left(oDossierPhysiqueReportEntity.AnneeFinanciere, 1) = "-" Then
                            oDossierPhysiqueReportEntity.DateDe = Convert.ToDateTime("01/01/" + Right(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                            oDossierPhysiqueReportEntity.DateA = Convert.ToDateTime("01/01/" + Right(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                        Else
                            oDossierPhysiqueReportEntity.DateDe = Convert.ToDateTime("01/01/" + Left(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                            oDossierPhysiqueReportEntity.DateA = Convert.ToDateTime("01/01/" + Left(oDossierPhysiqueReportEntity.AnneeFinanciere, 4))
                        End If

                    End If
                End If
            End If

            If Not .IsDBNull(17) Then
                sp1 = .GetInt64(17)
            End If

            If Not .IsDBNull(18) Then
                sp2 = .GetInt64(18)
            End If

            If Not .IsDBNull(19) Then
                sp6 = .GetInt64(19)
            End If

            ' This call passes the class's Session property, while the calls below use the
            ' oSession argument.
            oDossierPhysiqueReportEntity.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(oDossierPhysiqueReportEntity.CodeClass,
                                                                                                          sp1, sp2, sp6, oDossierPhysiqueReportEntity.IdConvention, oDossierPhysiqueReportEntity.NumeroSequence, Session)

            ' The calendar is loaded by folder id. DelaisConservation is filled only when that id
            ' is positive and the calendar's conservation rule is marked Specifique.
            oDossierPhysiqueReportEntity.CalendrierConservation = Calendrier.GetCalendrier(oDossierPhysiqueReportEntity.IdDossierPhysique, oDossierPhysiqueReportEntity.OSession)

            If oDossierPhysiqueReportEntity.IDDossierPhysique > 0 Then
                If oDossierPhysiqueReportEntity.CalendrierConservation.CalendrierRegleConservation.Specifique Then
                    oDossierPhysiqueReportEntity.DelaisConservation = Me.GetDelaisConservation(oDossierPhysiqueReportEntity.IDDossierPhysique, oSession)
                End If
            End If

        End With


        Return oDossierPhysiqueReportEntity

    End Function

    ''' <summary>
    ''' Creates a DossierPhysiqueReportEntity instance from the contents of the current
    ''' IDataReader record.
    ''' </summary>
    ''' <param name="objReader">A reference to an instance of IDataReader from which the data will be
    ''' copied to the DossierPhysiqueReportEntity instance.</param>
    ''' <returns>An instance of DossierPhysiqueReportEntity</returns>
    Private Function CreateNbrDossiersPhysiquesFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As DossierPhysiqueReportEntity
        ' The count arrives as a decimal and becomes a Long through its text form. Both dates
        ' start at Date.MinValue and are read only when the count is positive, so an empty group
        ' reports Date.MinValue rather than Nothing.
        Dim oDossierPhysiqueReportEntity As New DossierPhysiqueReportEntity

        ' Obtenir des références pour des raisons de lisibilité
        With objReader

            oDossierPhysiqueReportEntity.OSession = oSession

            oDossierPhysiqueReportEntity.DateMinOuverture = Date.MinValue
            oDossierPhysiqueReportEntity.DateMaxFermeture = Date.MinValue

            If Not .IsDBNull(0) Then
                oDossierPhysiqueReportEntity.NbrDossiersPhysiques = Long.Parse(.GetDecimal(0).ToString)
            End If

            If oDossierPhysiqueReportEntity.NbrDossiersPhysiques > 0 Then

                If Not .IsDBNull(1) Then
                    oDossierPhysiqueReportEntity.DateMinOuverture = .GetDateTime(1)
                End If

                If Not .IsDBNull(2) Then
                    oDossierPhysiqueReportEntity.DateMaxFermeture = .GetDateTime(2)
                End If
            End If

        End With


        Return oDossierPhysiqueReportEntity

    End Function

#Region "GEDSQL"

    ''' <summary>
    ''' Get a String that represent sql filter for unit administrationGrandRead
    ''' </summary>
    ''' <param name="securUnitAdmGrantReadList">list of unit administration grand read</param>
    ''' <param name="objectName">the objectName table name for the column UNITEADMIN</param>
    ''' <returns>Filter for sql select</returns>
    ''' <remarks></remarks>
    Private Function GetStringUnitAdmGrantRead(ByVal securUnitAdmGrantReadList As List(Of Long), ByVal objectName As String) As String
        ' For ids 5 and 8 with objectName "T.UNITEADMIN", the result is " AND (T.UNITEADMIN IS
        ' NULL OR T.UNITEADMIN=5 OR T.UNITEADMIN=8)". An empty list returns an empty string, which
        ' adds no filter. Ids are Long, so only digits reach the SQL text.
        Dim result As String = String.Empty
        If securUnitAdmGrantReadList.Count > 0 Then
            Dim sb As New StringBuilder
            sb.Append(" AND (" & objectName & " IS NULL")
            For Each id As Long In securUnitAdmGrantReadList
                sb.Append(" OR " & objectName & "=" & id.ToString)
            Next
            sb.Append(")")
            result = sb.ToString
        End If
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Returns the active, semi-active and inactive delay codes of the folder's calendar, in that
    ''' order and joined by "-". Codes come from the primary copy when TypeExemplaire is PRIMAIRE
    ''' and from the secondary copy otherwise. A period whose id is 0, or whose delay is not found,
    ''' is skipped, and the dash is added only after an earlier code. For example, active "2",
    ''' semi-active empty of type reglementaire and inactive "D" give "2-888-D". A missing calendar
    ''' gives an empty string.
    ''' </summary>
    Private Function GetDelaisConservation(ByVal id As Long, ByVal OSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As String
        Dim dv As DelaisConservation
        Dim delaiscon As String = String.Empty
        Dim oCalendrier As Calendrier = Calendrier.GetCalendrier(id, OSession)

        If oCalendrier IsNot Nothing Then
            If oCalendrier.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then

                If oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif)
                    If dv IsNot Nothing Then
                        ' The substituted code is written back onto dv.Code before use.
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = dv.Code.ToString
                    End If
                End If

                'Partie CodeDelais 
                If oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisSemiActif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"
                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If
                End If

                If oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"
                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If
                End If

            Else
                ' Any type other than PRIMAIRE lands here, and the same three periods are read
                ' from ExemplaireSecondaire.
                If oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif)
                    If dv IsNot Nothing Then
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = dv.Code.ToString
                    End If
                End If

                If oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisSemiActif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"

                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If

                End If


                If oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"
                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If
                End If
            End If
        End If
        Return delaiscon
    End Function

    ''' <summary>
    ''' Reads only the inactive period of the copy chosen as in GetDelaisConservation. delaiscon is
    ''' still empty when tested, so no dash is ever added. The result is one code, or empty when the
    ''' calendar, id or delay is missing.
    ''' </summary>
    Private Function GetDelaiInactif(ByVal id As Long, ByVal OSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As String
        Dim dv As DelaisConservation
        Dim delaiscon As String = String.Empty
        Dim oCalendrier As Calendrier = Calendrier.GetCalendrier(id, OSession)

        If oCalendrier IsNot Nothing Then
            If oCalendrier.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then

                If oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisInactif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"
                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If
                End If

            Else

                If oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif <> 0 Then
                    dv = DelaisConservation.GetDelaisConservation(OSession, oCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisInactif)
                    If dv IsNot Nothing Then
                        If delaiscon <> String.Empty Then
                            delaiscon = delaiscon & "-"
                        End If
                        dv.Code = GetDelaiCodeEmpty(dv.Code, dv.TypeDelais)
                        delaiscon = delaiscon & dv.Code.ToString
                    End If
                End If
            End If
        End If
        Return delaiscon
    End Function

    ''' <summary>
    ''' Puts a fixed code per delay type in place of an empty code: "777" for definitif, "999" for
    ''' local, "888" for reglementaire. Other types keep the empty value, and a non-empty code is
    ''' returned unchanged. Under VB string comparison, a Nothing code also equals String.Empty
    ''' here.
    ''' </summary>
    Function GetDelaiCodeEmpty(ByVal code As String, ByVal type As DelaisType) As String
        Dim cd As String = code
        If code = String.Empty Then
            Select Case type
                Case DelaisType.definitif : cd = "777"
                Case DelaisType.local : cd = "999"
                Case DelaisType.reglementaire : cd = "888"
            End Select
        End If
        Return cd
    End Function

#End Region
End Class
