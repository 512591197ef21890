' Fetches physical-file report rows from Oracle and turns them into DossierPhysiqueReportEntity
' objects for export and display. GetDossierPhysiqueExportExcel builds one text command on the
' session's connection and transaction, appends an optional ID filter and then an optional sort,
' and maps each row it reads through CreateDossierPhysiqueExportFromDataReader.
' CreateDossierPhysiqueFromDataReader maps the current row of an already-positioned reader and
' calls other lookups to resolve depot codes, retention delays, plan titles and the full
' classification code. The mapper also writes the instance fields m_nbrEtiquette and m_nbrVC, so
' those fields only reflect the last row mapped.
#Region "Imports"

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Constantes
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports System.ComponentModel
Imports System.Text
#End Region

''' <summary>
''' Implémente la classe de couche d'accès aux données.
''' </summary>
''' <remarks></remarks>
Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL


#Region "Constantes"

#End Region


#Region "Variables"

#End Region

#Region "Méthodes Publiques"

#Region "Rapport Dossier Physique"
    ''' <summary>
    ''' Returns every matching row for one convention, in the order chosen by tri. An empty idList
    ''' means no ID filter. A Nothing idList fails on .Count before the Try block, so that error is
    ''' not wrapped in a DALException.
    ''' </summary>
    Private Function GetDossierPhysiqueExportExcel(oSession As DALSession, idConvention As Long, idList As List(Of Long), tri As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueExportExcel
        Dim retour As New List(Of DossierPhysiqueReportEntity)
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        command.CommandType = Data.CommandType.Text
        ' The command uses the session's shared connection and joins its current transaction, so
        ' it sees uncommitted work from the same session.
        command.Connection = CType(Me.Session.Connection, OracleConnection)
        Me.Session.BindToTransaction(command)

        ' The WHERE filter and the ORDER BY clause are concatenated onto this base text, so the
        ' base query must accept a trailing AND condition.
        command.CommandText = SQLFETCHDOSSIERPHYSIQUEEXCEL

        ' Only the convention ID is bound as a parameter. The ID filter below is written into the
        ' SQL text as literals.
        OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)

        'Traitement de la liste côté .net
        If idList.Count > 0 Then
            ' Builds one parenthesised OR group. For IDs {5, 9} the appended text is " AND
            ' (OBJET.ID=5 OR OBJET.ID=9)". The first pass opens the group with " AND (" and later
            ' passes add " OR ".
            Dim builder As New StringBuilder()
            Dim Id As String

            For Each Id In idList
                If builder.Length > 0 Then
                    builder.Append(" OR ")
                Else
                    builder.Append(" AND (")
                End If

                builder.Append("OBJET.ID=" + Id.ToString)
            Next

            ' Closes the group. This only runs when at least one ID was appended, so the
            ' parenthesis always has a matching opener.
            builder.Append(")")

            ' The filter must be appended before the ORDER BY below, or the SQL would be invalid.
            command.CommandText += builder.ToString
        End If

        ' Each sort also orders by OBJET.ID as a tiebreaker, which keeps the row order stable. Any
        ' tri other than 1 to 4 appends no ORDER BY, so the row order is left to Oracle.
        Select Case tri
            Case 1
                command.CommandText += " ORDER BY OBJET.ID"
            Case 2
                command.CommandText += " ORDER BY OBJET.TITRE, OBJET.ID"
            Case 3
                command.CommandText += " ORDER BY CODECLASSIFICATION.CODE, OBJET.ID"
            Case 4
                command.CommandText += " ORDER BY SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, OBJET.ID"
        End Select

        Try
            reader = command.ExecuteReader()

            While reader.Read()
                ' The empty display strings, False and zeros mean every row is mapped as a data
                ' line with no volume, plan-title or repetitive-year options applied.
                retour.Add(CreateDossierPhysiqueExportFromDataReader(oSession, reader, "", "", "", "", False, 0, 0))
            End While
        Catch e As Exception
            ' Any failure while reading or mapping is logged with its original exception, then
            ' rethrown as a DALException that keeps the inner exception. No partial list is
            ' returned.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueExportExcel'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueExportExcel") + e.Message, e)
        Finally
            ' Cleanup runs on both success and failure, so the command and reader are released
            ' even when the DALException is thrown.
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

        Return retour
    End Function

    ''' <summary>
    ''' Maps the reader's current row into a new entity. The caller must already have called Read.
    ''' Every column named here must exist in the result set, because GetOrdinal fails on an unknown
    ''' name. The affichage and CntDe arguments only drive display fields. AnneeDossierRepetitif
    ''' shifts the opening and closing dates of repetitive files.
    ''' </summary>
    Private Function CreateDossierPhysiqueFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef objReader As OracleDataReader, ByVal affVolume As String, affTitrePlan As String,
                                                         affTitrePlanNiv1 As String, affTitrePlanNiv2 As String, EmptyLine As Boolean, CntDe As Integer, AnneeDossierRepetitif As Integer) As DossierPhysiqueReportEntity
        ' Fields whose column is DBNull keep the entity's default values. Strings are passed
        ' through BaseDAL.EncodeString before they are stored.
        Dim retour As New DossierPhysiqueReportEntity
        With objReader
            retour.OSession = oSession
            ' These locals default to 0 when their columns are null, and they are passed as 0 to
            ' the code formatter and the subdivision-title formatter.
            Dim sub1IdSubdivision As Long
            Dim sub2IdSubdivision As Long
            Dim sub3IdSubdivision As Long
            Dim conventionId As Long

            ' When EmptyLine is True, the row is not read at all. Only the session and a default
            ' DateOuverture are set, which gives a blank line.
            If EmptyLine = False Then
                If Not .IsDBNull(.GetOrdinal("CONVENTION_CODE")) Then
                    retour.Convention = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CONVENTION_CODE")))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_TITRE")) Then
                    retour.Titre = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJET_TITRE")))
                End If
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_VOLUME")) Then
                    retour.Volume = Convert.ToInt64(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_VOLUME")))
                End If
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_DATEOUVERTURE")) Then
                    retour.DateOuverture = .GetDateTime(.GetOrdinal("DOSSIERPHYSIQUE_DATEOUVERTURE"))
                End If
                ' For a file whose REPETITIF flag is "0", and only when a positive year is
                ' supplied, the date is moved to that year while month and day are kept. For
                ' example, opening year Y and AnneeDossierRepetitif = Y + 3 gives AddYears(3).
                ' DateTime.AddYears turns 29 February into 28 February in a non-leap target year.
                If retour.DateOuverture.HasValue AndAlso Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF")) Then
                    If GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF"))) = "0" AndAlso AnneeDossierRepetitif > 0 Then
                        retour.DateOuverture = retour.DateOuverture.Value.AddYears(AnneeDossierRepetitif - retour.DateOuverture.Value.Year)
                    End If
                End If
                ' The numeric state is compared with the EtatsCalendrier constants. A value that
                ' matches none of them leaves Etat unset.
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_ETAT")) Then
                    Dim Etat As Decimal
                    Etat = .GetDecimal(.GetOrdinal("CALENDRIER_ETAT"))
                    If Etat = EtatsCalendrier.ACTIF Then
                        retour.Etat = "Actif"
                    ElseIf Etat = EtatsCalendrier.SEMI_ACTIF Then
                        retour.Etat = "Semi-Actif"
                    ElseIf Etat = EtatsCalendrier.INACTIF Then
                        retour.Etat = "Inactif"
                    ElseIf Etat = EtatsCalendrier.DETRUIT Then
                        retour.Etat = "Détruit"
                    ElseIf Etat = EtatsCalendrier.VERSE Then
                        retour.Etat = "Versé"
                    End If
                End If
                ' Only the secondary and primary copy types get a letter. Any other value leaves
                ' TypeExemplaire unset.
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_EXEMPLAIRE")) Then
                    Dim Exemplaire As Decimal = .GetDecimal(.GetOrdinal("CALENDRIER_EXEMPLAIRE"))

                    If Exemplaire = ExemplaireTypes.SECONDAIRE Then
                        retour.TypeExemplaire = "S"
                    ElseIf Exemplaire = ExemplaireTypes.PRIMAIRE Then
                        retour.TypeExemplaire = "P"
                    End If
                End If

                If Not .IsDBNull(.GetOrdinal("UNITEADMINISTRATIVE_CODE")) Then
                    retour.CodeUnitAdmin = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("UNITEADMINISTRATIVE_CODE")))
                End If
                If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_CODE")) Then
                    retour.CodeClass = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CODECLASSIFICATION_CODE")))
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDREGLE")) Then
                    retour.Support = .GetInt64(.GetOrdinal("CALENDRIER_IDREGLE"))
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_NUMEROSEQUENCE")) Then
                    retour.NumeroSequence = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CALENDRIER_NUMEROSEQUENCE")))
                End If
                If Not .IsDBNull(.GetOrdinal("UNITEADMINISTRATIVE_DESCRIP")) Then
                    retour.UniteAdm_Description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("UNITEADMINISTRATIVE_DESCRIP")))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_CREELE")) Then
                    retour.DateCreation = .GetDateTime(.GetOrdinal("OBJET_CREELE"))
                End If
                ' The label count is stored on the instance, not on the entity. It is reset for
                ' each row and never left at 0: a null or zero count becomes 1.
                m_nbrEtiquette = 0
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_NBREETIQUETTE")) Then
                    m_nbrEtiquette = Convert.ToInt32(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_NBREETIQUETTE")))
                End If
                If m_nbrEtiquette = 0 Then
                    m_nbrEtiquette = 1
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATETRANSFERT")) Then
                    retour.DateTransfert = .GetDateTime(.GetOrdinal("CALENDRIER_DATETRANSFERT"))
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATEDISPOSITION")) Then
                    retour.DateDisposition = .GetDateTime(.GetOrdinal("CALENDRIER_DATEDISPOSITION"))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_ID")) Then
                    retour.ID = .GetInt64(.GetOrdinal("OBJET_ID"))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_CLASSEUR")) Then
                    retour.Classeur = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_CLASSEUR")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_BOITE")) Then
                    retour.NoBoite = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_BOITE")))
                End If
                If Not .IsDBNull(.GetOrdinal("DEPOT_CODE")) Then
                    retour.Depot = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DEPOT_CODE")))
                End If
                ' The three subdivision IDs and the convention ID must be read before the full
                ' code is formatted below, and they are reused later for the subdivision titles.
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDUNIFORME")) Then
                    sub1IdSubdivision = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDUNIFORME"))
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDNOMINATIVE")) Then
                    sub2IdSubdivision = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDNOMINATIVE"))
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDSUBDSPECIFIQUE")) Then
                    sub3IdSubdivision = .GetInt64(.GetOrdinal("CALENDRIER_IDSUBDSPECIFIQUE"))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_IDCONVENTION")) Then
                    conventionId = .GetInt64(.GetOrdinal("OBJET_IDCONVENTION"))
                End If
                ' The full classification code combines the class code, the three subdivision IDs,
                ' the convention and the sequence number, using the session's connection.
                ' CodeClass or NumeroSequence may still be Nothing here if their columns were
                ' null.
                retour.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(retour.CodeClass, sub1IdSubdivision, sub2IdSubdivision, sub3IdSubdivision, conventionId, retour.NumeroSequence, Me.Session)

                If Not .IsDBNull(.GetOrdinal("OBJET_IDPARENT")) Then
                    retour.IDParent = .GetInt64(.GetOrdinal("OBJET_IDPARENT"))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_MODIFIELE")) Then
                    retour.DateModification = .GetDateTime(.GetOrdinal("OBJET_MODIFIELE"))
                End If
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_ANNEEFINANC")) Then
                    retour.AnneeFinanciere = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_ANNEEFINANC")))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJET_DESCRIPTION")) Then
                    retour.description = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJET_DESCRIPTION")))
                End If
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_NBRECHEMISE")) Then
                    retour.NbrChemise = Convert.ToInt32(.GetDecimal(.GetOrdinal("DOSSIERPHYSIQUE_NBRECHEMISE")))
                End If
                If Not .IsDBNull(.GetOrdinal("CONTENANT_NOCONTENANT")) Then
                    retour.NoContenant = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CONTENANT_NOCONTENANT")))
                End If
                If Not .IsDBNull(.GetOrdinal("OBJETCONTENANT_DESCRIPTION")) Then
                    retour.DescriptionContenant = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("OBJETCONTENANT_DESCRIPTION")))
                End If
                If Not .IsDBNull(.GetOrdinal("REGLECONSERVATION_CODE")) Then
                    retour.CodeRegle = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("REGLECONSERVATION_CODE")))
                End If

                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_DESCRIPTION")) Then
                    retour.DescriptionLocalisation = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_DESCRIPTION")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_LOCAL")) Then
                    retour.Local = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_LOCAL")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_RANGEE")) Then
                    retour.Rangee = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_RANGEE")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_ETAGERE")) Then
                    retour.Etagere = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_ETAGERE")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_TABLETTE")) Then
                    retour.Tablette = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_TABLETTE")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_TIROIR")) Then
                    retour.Tiroir = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_TIROIR")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_MICROFILM")) Then
                    retour.Microfilm = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_MICROFILM")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_DISPOSITION")) Then
                    retour.DispositionLocalisation = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_DISPOSITION")))
                End If
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_REFERENCE")) Then
                    retour.ReferenceLocalisation = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONDEBASE_REFERENCE")))
                End If
                'Depot Volume
                If Not .IsDBNull(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")) AndAlso
               .GetInt64(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")) > 0 Then
                    ' The depot code from DEPOT_CODE is overridden by the first positive depot ID
                    ' found in this order: base location, then container, then extended location.
                    ' If the lookup for that ID returns Nothing, the DEPOT_CODE value is kept.
                    Dim Depot As GED.Depot = GED.DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("LOCALISATIONDEBASE_IDDEPOT")))
                    If Not Depot Is Nothing Then
                        retour.Depot = Depot.Code
                    End If
                    'Depot Chemise
                ElseIf Not .IsDBNull(.GetOrdinal("CONTENANT_IDDEPOT")) AndAlso
                   .GetInt64(.GetOrdinal("CONTENANT_IDDEPOT")) > 0 Then
                    Dim Depot As GED.Depot = GED.DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("CONTENANT_IDDEPOT")))
                    If Not Depot Is Nothing Then
                        retour.Depot = Depot.Code
                    End If

                ElseIf Not .IsDBNull(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")) AndAlso
                   .GetInt64(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")) > 0 Then
                    Dim Depot As GED.Depot = GED.DepotContexte.ObtenirUnDepot(oSession, .GetInt64(.GetOrdinal("LOCALISATIONETENDUE_IDDEPOT")))
                    If Not Depot Is Nothing Then
                        retour.Depot = Depot.Code
                    End If
                Else
                    ' When none of the three depot IDs is positive, the depot is cleared, even if
                    ' DEPOT_CODE had a value.
                    retour.Depot = String.Empty
                End If
                If Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_DATEFERMETURE")) Then
                    retour.DateFermeture = .GetDateTime(.GetOrdinal("DOSSIERPHYSIQUE_DATEFERMETURE"))
                End If
                ' The closing date gets the same repetitive-year shift as the opening date, under
                ' the same flag and year condition.
                If retour.DateFermeture.HasValue AndAlso Not .IsDBNull(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF")) Then
                    If GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("DOSSIERPHYSIQUE_REPETITIF"))) = "0" AndAlso AnneeDossierRepetitif > 0 Then
                        retour.DateFermeture = retour.DateFermeture.Value.AddYears(AnneeDossierRepetitif - retour.DateFermeture.Value.Year)
                    End If
                End If
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_DATEDESTRUCTION")) Then
                    retour.DateSuppression = .GetDateTime(.GetOrdinal("CALENDRIER_DATEDESTRUCTION"))
                End If
                ' Both retention delays come from separate lookups keyed on the calendar object
                ' ID. That means two extra calls per row whenever the ID is present.
                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDOBJET")) Then
                    retour.DelaisConservation = GetDelaisConservation(.GetInt64(.GetOrdinal("CALENDRIER_IDOBJET")), oSession)
                End If

                If Not .IsDBNull(.GetOrdinal("CALENDRIER_IDOBJET")) Then
                    retour.DelaiInactif = GetDelaiInactif(.GetInt64(.GetOrdinal("CALENDRIER_IDOBJET")), oSession)
                End If

                If Not .IsDBNull(.GetOrdinal("LOCALISATIONETENDUE_CODE")) Then
                    retour.AdresseConservation = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("LOCALISATIONETENDUE_CODE")))
                End If

                ' The display fields are reset for each row. m_nbrVC, another instance field,
                ' defaults to 1 unit.
                retour.AffVolume = "1"
                retour.AffichageVolume = String.Empty
                retour.AffichageNbrChemiseDe = String.Empty
                retour.AffichageNbrChemiseA = String.Empty
                m_nbrVC = 1

                ' Volume takes priority over folders. For example, Volume 4 shows "4" with the
                ' caller's affVolume flag. With Volume 0, NbrChemise 3 and CntDe 2, the range
                ' shows "2" to "3" and m_nbrVC becomes 3. If both values are 1 or less, the
                ' display fields stay empty and the count stays 1.
                If retour.Volume > 1 Then
                    retour.AffichageVolume = retour.Volume
                    retour.AffVolume = affVolume
                Else
                    If retour.NbrChemise > 1 Then
                        m_nbrVC = retour.NbrChemise
                        retour.AffichageNbrChemiseDe = CntDe.ToString
                        retour.AffichageNbrChemiseA = retour.NbrChemise.ToString
                    End If
                End If

                ' Plan titles are built only when the caller passes "1". Any other value leaves
                ' TitreCodeClass and CodeClassIDParent unset.
                If affTitrePlan = "1" Then
                    If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_TITRE")) Then
                        retour.TitreCodeClass = GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CODECLASSIFICATION_TITRE")))
                    End If

                    If Not .IsDBNull(.GetOrdinal("CODECLASSIFICATION_IDPARENT")) Then
                        retour.CodeClassIDParent = .GetInt64(.GetOrdinal("CODECLASSIFICATION_IDPARENT"))
                    End If
                    ' Either level flag triggers the parent lookup, but only affTitrePlanNiv1 is
                    ' passed on to it. If CODECLASSIFICATION_IDPARENT was null, the lookup gets
                    ' the entity's default parent ID.
                    If affTitrePlanNiv1 = "1" Or affTitrePlanNiv2 = "1" Then
                        Dim TitreCodeClass = GetTitresPlan(retour.CodeClassIDParent, affTitrePlanNiv1)
                        If Not String.IsNullOrEmpty(TitreCodeClass) Then
                            retour.TitreCodeClass = TitreCodeClass + " ► " + retour.TitreCodeClass
                        End If
                    End If
                    ' Subdivision titles are appended after the plan titles. For example, a parent
                    ' title "A", an own title "B" and subdivision titles "C" produce "A ► B/C".
                    Dim TitreSubdiv = Calendrier.FormaterCodeClassCompletTitre(sub1IdSubdivision, sub2IdSubdivision, sub3IdSubdivision, Me.Session)
                    If Not String.IsNullOrEmpty(TitreSubdiv) Then
                        retour.TitreCodeClass += "/" + TitreSubdiv
                    End If
                End If
            Else
                ' A blank line gets the default DateTime as its opening date. Other dates stay at
                ' their entity defaults.
                retour.DateOuverture = New DateTime
            End If
        End With

        Return retour
    End Function

#End Region

#End Region

End Class
