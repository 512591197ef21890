' Copies a physical folder into a new one dated a year later. CloneDossierPhys clones the folder
' and gives the copy a sequence number when numbering is enabled. It moves the open and close
' dates and the financial year forward by one, clears the retention dates and state, and saves the
' copy. Four flags then decide whether it also copies the metadata, the non-automatic references,
' the contained physical documents (with their own metadata and references) and the base location
' and detailed contents. The new folder's ID is returned.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Interfaces.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Objects
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Namespace Objects
    Public Class PhysicalFolderFacade
        Implements IPhysicalFolderFacade

#Region "Fonctions publiques"

        Public Function CloneDossierPhys(ByVal copyMetadata As Boolean,
                                         ByVal copyReference As Boolean,
                                         ByVal copyLocalisation As Boolean,
                                         ByVal copyDocPhys As Boolean,
                                         ByVal dosPhys As DossierPhysique,
                                         ByVal objSession As DALSession,
                                         ByVal params As Parametres) As Long Implements IPhysicalFolderFacade.CloneDossierPhys
            ' lstInstMeta starts as Nothing and is saved later only if Clone has filled it, which
            ' happens after the copy has been saved and has an ID.
            Dim lstInstMeta As InstanceMetadonneeList = Nothing
            Dim DosPhysCopie As New DossierPhysique
            DosPhysCopie = dosPhys.Clone(objSession, lstInstMeta)
            DosPhysCopie.IdConvention = dosPhys.IdConvention

            ' Each subdivision ID stays -1 unless the copy's calendar holds a positive value.
            ' These three values, together with the classification code, key the next-sequence
            ' lookup.
            Dim idSubDivUni = CLng(-1)
            Dim idSubDivNom = CLng(-1)
            Dim idSubDivSpec = CLng(-1)
            If (DosPhysCopie.CalendrierConservation.IDSubdivisionNominative > 0) Then
                idSubDivNom = DosPhysCopie.CalendrierConservation.IDSubdivisionNominative
            End If
            If (DosPhysCopie.CalendrierConservation.IDSubdivisionSpecifique > 0) Then
                idSubDivSpec = DosPhysCopie.CalendrierConservation.IDSubdivisionSpecifique
            End If
            If (DosPhysCopie.CalendrierConservation.IDSubdivisionUniforme > 0) Then
                idSubDivUni = DosPhysCopie.CalendrierConservation.IDSubdivisionUniforme
            End If
            Dim calDal = GEDEntite.DALFactory.GetDAL(Of ICalendrierDAL)(objSession, "Calendrier")
            ' Numbering applies only when params enables sequence numbers for physical folders.
            ' Otherwise the copy keeps the NumeroSequence it has after Clone.
            If params.IsActivationNoSeqDossierPhysique Then
                Dim RepCourantCopie As GEDObjet = ObjetSysteme.GetObjet(DosPhysCopie.IDParent, objSession)
                ' A copy placed in a physical folder (volume) reuses the volume's sequence number when the volume
                ' has one. Otherwise it takes the next number for its classification code and
                ' subdivisions.
                If RepCourantCopie.Type = GEDObjetTypes.DossierPhysique Then
                    If (Not RepCourantCopie.CalendrierConservation Is Nothing AndAlso
                    Not String.IsNullOrEmpty(RepCourantCopie.CalendrierConservation.NumeroSequence)) Then
                        DosPhysCopie.CalendrierConservation.NumeroSequence = RepCourantCopie.CalendrierConservation.NumeroSequence
                    Else
                        DosPhysCopie.CalendrierConservation.NumeroSequence = calDal.GetNextNumeroSequence(DosPhysCopie.CalendrierConservation.CalendrierCodeClassification.ID, idSubDivUni, idSubDivNom, idSubDivSpec, params.MasqueSequence, params.OpNoSequenceGlobal)
                    End If
                Else
                    DosPhysCopie.CalendrierConservation.NumeroSequence = calDal.GetNextNumeroSequence(DosPhysCopie.CalendrierConservation.CalendrierCodeClassification.ID, idSubDivUni, idSubDivNom, idSubDivSpec, params.MasqueSequence, params.OpNoSequenceGlobal)
                End If
            End If

            ' Both dates and the financial year are cleared first, so a blank value in the source
            ' stays blank. AddYears(1) keeps the month and day, except that 29 February becomes 28
            ' February.
            DosPhysCopie.DateOuverture = Date.MinValue
            DosPhysCopie.DateFermeture = Date.MinValue
            DosPhysCopie.AnneeFinanciere = String.Empty
            If Not dosPhys.DateOuverture = Date.MinValue Then
                DosPhysCopie.DateOuverture = dosPhys.DateOuverture.AddYears(1)
            End If
            If Not dosPhys.DateFermeture = Date.MinValue Then
                DosPhysCopie.DateFermeture = dosPhys.DateFermeture.AddYears(1)
            End If
            If (Not String.IsNullOrEmpty(dosPhys.AnneeFinanciere)) Then
                If dosPhys.AnneeFinanciere.Trim <> String.Empty Then
                    Dim sNewAF As New StringBuilder
                    Dim sAF As String = dosPhys.AnneeFinanciere
                    ' A financial year without a dash leaves the copy with an empty one. Otherwise
                    ' each side is incremented as an integer: "0000-2001" gives "0000-2002". A
                    ' blank start becomes "0000", and a start of "0000" is kept. A blank end
                    ' becomes empty, and an end of "0000" or "9999" is kept. Non-numeric sides
                    ' make Integer.Parse throw FormatException.
                    Dim iCarIndex As Integer = sAF.IndexOf("-")
                    If iCarIndex > -1 Then
                        'pour la partie avant le tiret
                        Dim sAF1 As String = sAF.Substring(0, iCarIndex)
                        If String.IsNullOrEmpty(sAF1.Trim) Then
                            sAF1 = "0000"
                        ElseIf sAF1 <> "0000" Then
                            ' Integer.Parse drops leading zeros, so "0099" becomes "100".
                            sAF1 = (Integer.Parse(sAF1) + 1).ToString
                        End If
                        sNewAF.Append(sAF1 & "-")

                        'pour la partie après le tiret
                        Dim sAF2 As String = sAF.Substring(iCarIndex + 1, sAF.Length - (iCarIndex + 1))
                        If String.IsNullOrEmpty(sAF2.Trim) Then
                            sAF2 = String.Empty
                        ElseIf sAF2 <> "0000" AndAlso sAF2 <> "9999" Then
                            sAF2 = (Integer.Parse(sAF2) + 1).ToString
                        End If
                        sNewAF.Append(sAF2)

                        DosPhysCopie.AnneeFinanciere = sNewAF.ToString
                    End If
                End If
            End If
            ' Retention dates and state are reset before CompleterInfoCalendrier recomputes the
            ' calendar for the copy and its convention. The save comes last so the copy has an ID
            ' for the steps that follow.
            DosPhysCopie.CalendrierConservation.DateTransfert = Date.MinValue
            DosPhysCopie.CalendrierConservation.DateDisposition = Date.MinValue
            DosPhysCopie.CalendrierConservation.DateDestruction = Date.MinValue
            DosPhysCopie.CalendrierConservation.Etat = EtatsCalendrier.Aucun
            DosPhysCopie.CalendrierConservation = DosPhysCopie.CalendrierConservation.CompleterInfoCalendrier(DosPhysCopie, DosPhysCopie.IdConvention, objSession)
            DosPhysCopie.Save(objSession)

            ' The copied metadata is attached to the copy's ID and its creation event, and only
            ' when the flag is set and the list is non-empty.
            If copyMetadata AndAlso Not lstInstMeta Is Nothing AndAlso lstInstMeta.Count > 0 Then
                lstInstMeta.SaveListAsMetadataSet(objSession, DosPhysCopie.ID, DosPhysCopie.IdCreatedEvent)
            End If
            ' References are read in both directions, and automatic ones are skipped. Whichever
            ' end pointed at the source is moved to the copy, and the loaded reference is inserted
            ' again with its ID zeroed.
            If copyReference Then
                Dim lstObjRef As New ObjetRefList
                lstObjRef = ObjetRef.GetObjetRefBiDirection(objSession, dosPhys.ID)
                If lstObjRef.Count > 0 Then
                    For Each objRef In lstObjRef
                        If objRef.TypeRef = ObjetRefTypes.AutomaticObjectRef Then
                            Continue For
                        Else
                            If objRef.IdObjet1 = dosPhys.ID Then
                                objRef.IdObjet1 = DosPhysCopie.ID
                            Else
                                objRef.IdObjet2 = DosPhysCopie.ID
                            End If
                            objRef.IdObjetRef = 0
                            ObjetRef.InsertObjetRef(objSession, objRef)
                        End If
                    Next
                End If
            End If
            ' Each physical document is cloned into the new folder and saved, and then gets its
            ' metadata and references handled as for the folder.
            If copyDocPhys Then
                Dim lstDocPhys As New SortableBindingList(Of DocumentPhysique)
                lstDocPhys = dosPhys.GetContenuDossierPhysiqueListe(objSession)
                If lstDocPhys.Count > 0 Then
                    'copie des documents physiques
                    Dim docClone As DocumentPhysique = Nothing
                    Dim lstInstMetaDocPhys As InstanceMetadonneeList = Nothing
                    For Each docPhys In lstDocPhys
                        ' The variable is reset for every document so that one document's metadata
                        ' is never saved against another.
                        lstInstMetaDocPhys = Nothing
                        docClone = docPhys.Clone(objSession, DosPhysCopie.ID, lstInstMetaDocPhys)
                        docClone.IdConvention = docPhys.IdConvention
                        docClone.Save(objSession)

                        If copyMetadata AndAlso Not lstInstMetaDocPhys Is Nothing AndAlso lstInstMetaDocPhys.Count > 0 Then
                            lstInstMetaDocPhys.SaveListAsMetadataSet(objSession, docClone.ID, docClone.IdCreatedEvent)
                        End If

                        If copyReference Then
                            Dim lstRef As New ObjetRefList
                            lstRef = ObjetRef.GetObjetRefBiDirection(objSession, docPhys.ID)
                            If lstRef.Count > 0 Then
                                For Each ref In lstRef
                                    If ref.TypeRef = ObjetRefTypes.AutomaticObjectRef Then
                                        Continue For
                                    Else
                                        If ref.IdObjet1 = docPhys.ID Then
                                            ref.IdObjet1 = docClone.ID
                                        Else
                                            ref.IdObjet2 = docClone.ID
                                        End If
                                        ref.IdObjetRef = 0
                                        ObjetRef.InsertObjetRef(objSession, ref)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
            ' Both location records are looked up by the source folder ID through contexts that
            ' take no session. Each is then given a zero ID, pointed at the copy and saved in
            ' objSession. A record that is not found is skipped.
            If copyLocalisation Then
                Dim cxtLoc = New LocalisationDeBaseContexte()
                Dim locBase = cxtLoc.ObtenirUneLocalisationDeBaseSelonDosPhys(dosPhys.ID)
                If Not locBase Is Nothing Then
                    locBase.IdLocalisationDeBase = 0
                    locBase.IdDossierPhysique = DosPhysCopie.ID
                    locBase.Save(objSession)
                End If

                Dim cxtLocDet = New ContenuDetailleContexte()
                Dim locDet = cxtLocDet.ObtenirContenuDetaillePar(dosPhys.ID)
                If Not locDet Is Nothing Then
                    locDet.IdContenuDetaille = 0
                    locDet.IdDossPhysique = DosPhysCopie.ID
                    locDet.Save(objSession)
                End If
            End If

            Return DosPhysCopie.ID
        End Function

#End Region

    End Class
End Namespace
