' Builds in-memory report rows that list the retention delays of the rules in a set of
' collections, with one row for each copy of a rule that has a positive active delay ID.
' GetAllRulesFromCollection drives the work. For each collection it first calls
' GetRemarquesExemplaires to build an ordered list of that collection's remark texts with no
' duplicates. It then reloads each rule and fills a row for each qualifying copy, turning delay
' and support IDs into codes through the GED lookups and turning remark texts into numbered
' references into that list. ConcatSupportsCodes formats up to three support codes into one
' string, and Save and Delete refuse to run, so these rows never reach storage.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' One report row holds one copy of a retention rule: its support codes, its delay codes for the
''' active, semi-active and inactive phases, and a remark reference for each phase. It inherits
''' GEDEntite but overrides both persistence methods to throw.
''' </summary>
Public Class DelaisReglesReportEntity
	Inherits GEDEntite

#Region " Fields "

	''' <summary>
	''' Filled with the RegleID of the enclosing collection entry, not with the Id of the individual
	''' rule, so every row built for one collection carries the same value here.
	''' </summary>
	Private _RegleGenericID As Long
	Private _RegleCode As String
	''' <summary>
	''' Copy label written by GetAllRulesFromCollection: "P" for ExemplairePrimaire, "S" for
	''' ExemplaireSecondaire, "PN" for ExemplaireNumeriquePrimaire and "SN" for
	''' ExemplaireNumeriqueSecondaire.
	''' </summary>
	Private _RegleExemplaire As String
	''' <summary>
	''' Support codes joined with ", " by ConcatSupportsCodes, or an empty string when none of the
	''' copy's three support IDs is positive.
	''' </summary>
	Private _RegleSupportsActif As String
	''' <summary>
	''' Delay codes from DelaisConservation for the three phases. The active one is set on every row
	''' built here, because a row is only created when its active delay ID is positive. The
	''' semi-active and inactive ones stay Nothing when their ID is zero or negative.
	''' </summary>
	Private _RegleDelaisActif As String
	Private _RegleRemarqueActif As String
	''' <summary>
	''' Remark references of the form "R" plus the 1-based position of the remark text in the
	''' collection's list from GetRemarquesExemplaires. They stay Nothing when the copy has no
	''' remark for that phase or its text is not in the list.
	''' </summary>
	Private _RegleRefRemarqueActif As String
	Private _RegleDelaisSemiActif As String
	Private _RegleRemarqueSemiActif As String
	Private _RegleRefRemarqueSemiActif As String
	Private _RegleDelaisInactif As String
	Private _RegleRemarqueInactif As String
	Private _RegleRefRemarqueInactif As String

#End Region

#Region " Properties "

	Public Property RegleGenericID() As Long
		Get
			Return _RegleGenericID
		End Get
		Set(ByVal value As Long)
			_RegleGenericID = value
		End Set
	End Property

	Public Property RegleCode() As String
		Get
			Return _RegleCode
		End Get
		Set(ByVal value As String)
			_RegleCode = value
		End Set
	End Property

	Public Property RegleExemplaire() As String
		Get
			Return _RegleExemplaire
		End Get
		Set(ByVal value As String)
			_RegleExemplaire = value
		End Set
	End Property

	Public Property RegleSupportsActif() As String
		Get
			Return _RegleSupportsActif
		End Get
		Set(ByVal value As String)
			_RegleSupportsActif = value
		End Set
	End Property

	Public Property RegleDelaisActif() As String
		Get
			Return _RegleDelaisActif
		End Get
		Set(ByVal value As String)
			_RegleDelaisActif = value
		End Set
	End Property

	Public Property RegleRemarqueActif() As String
		Get
			Return _RegleRemarqueActif
		End Get
		Set(ByVal value As String)
			_RegleRemarqueActif = value
		End Set
	End Property

	Public Property RegleRefRemarqueActif() As String
		Get
			Return _RegleRefRemarqueActif
		End Get
		Set(ByVal value As String)
			_RegleRefRemarqueActif = value
		End Set
	End Property

	Public Property RegleDelaisSemiActif() As String
		Get
			Return _RegleDelaisSemiActif
		End Get
		Set(ByVal value As String)
			_RegleDelaisSemiActif = value
		End Set
	End Property

	Public Property RegleRemarqueSemiActif() As String
		Get
			Return _RegleRemarqueSemiActif
		End Get
		Set(ByVal value As String)
			_RegleRemarqueSemiActif = value
		End Set
	End Property

	Public Property RegleRefRemarqueSemiActif() As String
		Get
			Return _RegleRefRemarqueSemiActif
		End Get
		Set(ByVal value As String)
			_RegleRefRemarqueSemiActif = value
		End Set
	End Property

	Public Property RegleDelaisInactif() As String
		Get
			Return _RegleDelaisInactif
		End Get
		Set(ByVal value As String)
			_RegleDelaisInactif = value
		End Set
	End Property

	Public Property RegleRemarqueInactif() As String
		Get
			Return _RegleRemarqueInactif
		End Get
		Set(ByVal value As String)
			_RegleRemarqueInactif = value
		End Set
	End Property

	Public Property RegleRefRemarqueInactif() As String
		Get
			Return _RegleRefRemarqueInactif
		End Get
		Set(ByVal value As String)
			_RegleRefRemarqueInactif = value
		End Set
	End Property

#End Region

#Region " Fonctions Pulbiques "

	''' <summary>
	''' Returns rows in collection order, then rule order, then copy order P, S, PN, SN. An empty
	''' lstCollection gives an empty list, not Nothing. Each collection gets its own remark list, so
	''' numbering restarts at R1 for every collection. Each rule is fetched twice through the
	''' session: once inside GetRemarquesExemplaires and once in the loop below.
	''' </summary>
	Public Shared Function GetAllRulesFromCollection(ByVal objSession As DALSession, lstCollection As SortableBindingList(Of PlanCollectionRulersReportEntity)) As SortableBindingList(Of DelaisReglesReportEntity)
		Dim DelaisReglesReportEntities As New SortableBindingList(Of DelaisReglesReportEntity)

		' The remark list is built before any row of this collection, so the IndexOf lookups below
		' see every remark text of all the collection's rules.
		For Each _CollectionRule As PlanCollectionRulersReportEntity In lstCollection
			'-- On récupère la liste des remarques
			Dim lstRemarquesCodes = GetRemarquesExemplaires(_CollectionRule.LstRèglesConservations, objSession)
			'-- Pour toutes les règles de la collection
			For Each _Rule As PlanRulersReportEntity In _CollectionRule.LstRèglesConservations
				'-- On charge la règle
				Dim _RegleNew = GED.RegleConservation.GetRegleConservation(_Rule.RegleId, objSession)

				'-- Si le délai actif exemplaire primaire est renseigné
				If (_RegleNew.ExemplairePrimaire.IDDelaisActif > 0) Then
					'-- On créer son DelaisRegle
					Dim objNewDelaisRegle As New DelaisReglesReportEntity
					' This block and the three below it follow the same steps and differ only in
					' which copy of the rule they read and which label they write.
					objNewDelaisRegle.RegleGenericID = _CollectionRule.RegleID
					objNewDelaisRegle.RegleCode = _RegleNew.Code
					objNewDelaisRegle.RegleExemplaire = "P"
					' The three support IDs of the primary copy become one comma-separated string
					' of support codes.
					objNewDelaisRegle.RegleSupportsActif = ConcatSupportsCodes(objSession, _RegleNew.ExemplairePrimaire.IDSupportActif1, _RegleNew.ExemplairePrimaire.IDSupportActif2, _RegleNew.ExemplairePrimaire.IDSupportActif3)
					If (_RegleNew.ExemplairePrimaire.IDDelaisActif > 0) Then
						objNewDelaisRegle.RegleDelaisActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplairePrimaire.IDDelaisActif)).Code
					End If
					If (_RegleNew.ExemplairePrimaire.IDDelaisSemiActif > 0) Then
						objNewDelaisRegle.RegleDelaisSemiActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplairePrimaire.IDDelaisSemiActif)).Code
					End If
					If (_RegleNew.ExemplairePrimaire.IDDelaisInactif > 0) Then
						objNewDelaisRegle.RegleDelaisInactif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplairePrimaire.IDDelaisInactif)).Code
					End If
					' The empty check keeps a missing remark from being looked up. The list never
					' holds an empty entry, because GetRemarquesExemplaires skips empty text.
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplairePrimaire.RemarqueActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueActif) > -1 Then
							' IndexOf is an exact, case-sensitive match, and 1 is added to get a
							' 1-based number. For example, with list {"X", "Y", "Z"} and remark
							' "Z", IndexOf gives 2 and the reference becomes "R3".
							objNewDelaisRegle.RegleRefRemarqueActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplairePrimaire.RemarqueSemiActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueSemiActif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueSemiActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueSemiActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplairePrimaire.RemarqueInactif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueInactif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueInactif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueInactif))
						End If
					End If

					'-- On ajoute le délai règle
					DelaisReglesReportEntities.Add(objNewDelaisRegle)
				End If
				'-- Si le délai actif exemplaire secondaire est renseigné
				If (_RegleNew.ExemplaireSecondaire.IDDelaisActif > 0) Then
					'-- On créer son DelaisRegle
					Dim objNewDelaisRegle As New DelaisReglesReportEntity
					' Secondary copy: a row is only built when its own active delay ID is
					' positive, independent of whether the primary copy produced a row.
					objNewDelaisRegle.RegleGenericID = _CollectionRule.RegleID
					objNewDelaisRegle.RegleCode = _RegleNew.Code
					objNewDelaisRegle.RegleExemplaire = "S"
					objNewDelaisRegle.RegleSupportsActif = ConcatSupportsCodes(objSession, _RegleNew.ExemplaireSecondaire.IDSupportActif1, _RegleNew.ExemplaireSecondaire.IDSupportActif2, _RegleNew.ExemplaireSecondaire.IDSupportActif3)
					If (_RegleNew.ExemplaireSecondaire.IDDelaisActif > 0) Then
						objNewDelaisRegle.RegleDelaisActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireSecondaire.IDDelaisActif)).Code
					End If
					If (_RegleNew.ExemplaireSecondaire.IDDelaisSemiActif > 0) Then
						objNewDelaisRegle.RegleDelaisSemiActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireSecondaire.IDDelaisSemiActif)).Code
					End If
					If (_RegleNew.ExemplaireSecondaire.IDDelaisInactif > 0) Then
						objNewDelaisRegle.RegleDelaisInactif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireSecondaire.IDDelaisInactif)).Code
					End If
					' The secondary copy uses the same list as the primary, so a remark text
					' shared by both copies gets the same R number on both rows.
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireSecondaire.RemarqueActif)) Then
						If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireSecondaire.RemarqueActif)) Then
							If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueActif) > -1 Then
								objNewDelaisRegle.RegleRefRemarqueActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueActif))
							End If
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireSecondaire.RemarqueSemiActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueSemiActif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueSemiActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueSemiActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireSecondaire.RemarqueInactif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueInactif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueInactif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueInactif))
						End If
					End If

					'-- On ajoute le délai règle
					DelaisReglesReportEntities.Add(objNewDelaisRegle)
				End If
				'-- Si le délai actif exemplaire primaire numérique est renseigné
				If (_RegleNew.ExemplaireNumeriquePrimaire.IDDelaisActif > 0) Then
					'-- On créer son DelaisRegle
					Dim objNewDelaisRegle As New DelaisReglesReportEntity
					' Primary digital copy, labelled "PN", built the same way from
					' ExemplaireNumeriquePrimaire.
					objNewDelaisRegle.RegleGenericID = _CollectionRule.RegleID
					objNewDelaisRegle.RegleCode = _RegleNew.Code
					objNewDelaisRegle.RegleExemplaire = "PN"
					objNewDelaisRegle.RegleSupportsActif = ConcatSupportsCodes(objSession, _RegleNew.ExemplaireNumeriquePrimaire.IDSupportActif1, _RegleNew.ExemplaireNumeriquePrimaire.IDSupportActif2, _RegleNew.ExemplaireNumeriquePrimaire.IDSupportActif3)
					If (_RegleNew.ExemplaireNumeriquePrimaire.IDDelaisActif > 0) Then
						objNewDelaisRegle.RegleDelaisActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriquePrimaire.IDDelaisActif)).Code
					End If
					If (_RegleNew.ExemplaireNumeriquePrimaire.IDDelaisSemiActif > 0) Then
						objNewDelaisRegle.RegleDelaisSemiActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)).Code
					End If
					If (_RegleNew.ExemplaireNumeriquePrimaire.IDDelaisInactif > 0) Then
						objNewDelaisRegle.RegleDelaisInactif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriquePrimaire.IDDelaisInactif)).Code
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif) > -1 Then
							' Again the position in the shared list, so a digital copy whose
							' remark equals a paper copy's remark repeats that copy's reference.
							objNewDelaisRegle.RegleRefRemarqueActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueSemiActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueInactif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif))
						End If
					End If

					'-- On ajoute le délai règle
					DelaisReglesReportEntities.Add(objNewDelaisRegle)
				End If
				'-- Si le délai actif exemplaire secondaire numérique est renseigné
				If (_RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisActif > 0) Then
					'-- On créer son DelaisRegle
					Dim objNewDelaisRegle As New DelaisReglesReportEntity
					' Secondary digital copy, labelled "SN", the last of the four rows a single
					' rule can yield.
					objNewDelaisRegle.RegleGenericID = _CollectionRule.RegleID
					objNewDelaisRegle.RegleCode = _RegleNew.Code
					objNewDelaisRegle.RegleExemplaire = "SN"
					objNewDelaisRegle.RegleSupportsActif = ConcatSupportsCodes(objSession, _RegleNew.ExemplaireNumeriqueSecondaire.IDSupportActif1, _RegleNew.ExemplaireNumeriqueSecondaire.IDSupportActif2, _RegleNew.ExemplaireNumeriqueSecondaire.IDSupportActif3)
					If (_RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisActif > 0) Then
						objNewDelaisRegle.RegleDelaisActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisActif)).Code
					End If
					If (_RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif > 0) Then
						objNewDelaisRegle.RegleDelaisSemiActif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)).Code
					End If
					If (_RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisInactif > 0) Then
						objNewDelaisRegle.RegleDelaisInactif = (GED.DelaisConservation.GetDelaisConservation(objSession, _RegleNew.ExemplaireNumeriqueSecondaire.IDDelaisInactif)).Code
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueSemiActif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif))
						End If
					End If
					If Not (String.IsNullOrEmpty(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif)) Then
						If lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif) > -1 Then
							objNewDelaisRegle.RegleRefRemarqueInactif = "R" & CStr(1 + lstRemarquesCodes.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif))
						End If
					End If

					'-- On ajoute le délai règle
					DelaisReglesReportEntities.Add(objNewDelaisRegle)
				End If


			Next
		Next
		' Each rule adds from zero to four rows, so the count equals the number of copies with a
		' positive active delay ID across all collections.
		Return DelaisReglesReportEntities
	End Function

#End Region

#Region " Fonctions Privées "

	''' <summary>
	''' Collects the remark texts of every copy and phase of the given rules, keeping only the first
	''' occurrence of each. The order is rule order, then P, S, PN, SN, each in active, semi-active,
	''' inactive order. This order fixes the R numbers used by GetAllRulesFromCollection. Copies
	''' without an active delay still contribute their remarks, so the numbers shown on rows need
	''' not be consecutive.
	''' </summary>
	Private Shared Function GetRemarquesExemplaires(lstRules As SortableBindingList(Of PlanRulersReportEntity), ByVal objSession As DALSession) As List(Of String)
		Dim lstExemplairesOriginauxRemarques As New List(Of String)
		'-- On récupère toutes les remarques
		For Each _Rule As PlanRulersReportEntity In lstRules
			' Loads the full rule by Id. The caller loads the same rule again when it builds the
			' rows.
			Dim _RegleNew = GED.RegleConservation.GetRegleConservation(_Rule.RegleId, objSession)
			'--On alimente la liste des remarques
			If _RegleNew.ExemplairePrimaire.RemarqueActif <> String.Empty Then
				' Adding only when IndexOf returns -1 keeps the list free of duplicates and fixes
				' each text at its first position. For example, rules with remarks "A", "B", then
				' "A" give {"A", "B"}.
				If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueActif) = -1 Then
					lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplairePrimaire.RemarqueActif)

				End If
			End If
			If _RegleNew.ExemplairePrimaire.RemarqueSemiActif <> String.Empty Then
				If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueSemiActif) = -1 Then
					lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplairePrimaire.RemarqueSemiActif)

				End If
			End If
			If _RegleNew.ExemplairePrimaire.RemarqueInactif <> String.Empty Then
				If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplairePrimaire.RemarqueInactif) = -1 Then
					lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplairePrimaire.RemarqueInactif)
				End If
			End If
			If _RegleNew.ExemplaireSecondaire.RemarqueActif <> String.Empty Then
				' A secondary remark equal to the primary remark of the same phase was already
				' added above, so it is skipped here. The IndexOf test still catches a match with
				' any other entry.
				If _RegleNew.ExemplaireSecondaire.RemarqueActif <> _RegleNew.ExemplairePrimaire.RemarqueActif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueActif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireSecondaire.RemarqueActif)
					End If
				End If
			End If
			If _RegleNew.ExemplaireSecondaire.RemarqueSemiActif <> String.Empty Then
				If _RegleNew.ExemplaireSecondaire.RemarqueSemiActif <> _RegleNew.ExemplairePrimaire.RemarqueSemiActif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueSemiActif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireSecondaire.RemarqueSemiActif)
					End If
				End If
			End If
			If _RegleNew.ExemplaireSecondaire.RemarqueInactif <> String.Empty Then
				If _RegleNew.ExemplaireSecondaire.RemarqueInactif <> _RegleNew.ExemplairePrimaire.RemarqueInactif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireSecondaire.RemarqueInactif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireSecondaire.RemarqueInactif)
					End If
				End If
			End If
			'-- On alimente la liste des remarques EN
			If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif <> String.Empty Then
				' Digital primary remarks are compared directly only with the primary copy's
				' remark of the same phase. Matches with the secondary copy are left to the
				' IndexOf test.
				If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif <> _RegleNew.ExemplairePrimaire.RemarqueActif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif)
					End If
				End If
			End If
			If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif <> String.Empty Then
				If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif <> _RegleNew.ExemplairePrimaire.RemarqueSemiActif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif)

					End If
				End If
			End If
			If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif <> String.Empty Then
				If _RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif <> _RegleNew.ExemplairePrimaire.RemarqueInactif Then
					If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif) = -1 Then
						lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif)

					End If
				End If
			End If
			' Digital secondary remarks are compared with both the digital primary and the
			' secondary copy for the same phase before the IndexOf test.
			If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif <> String.Empty Then
				If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif <> _RegleNew.ExemplaireNumeriquePrimaire.RemarqueActif Then
					If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif <> String.Empty Then
						If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif <> _RegleNew.ExemplaireSecondaire.RemarqueActif Then
							If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif) = -1 Then
								lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueActif)
							End If
						End If
					End If
				End If
			End If
			If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif <> String.Empty Then

				If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif <> _RegleNew.ExemplaireNumeriquePrimaire.RemarqueSemiActif Then
					If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif <> String.Empty Then
						If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif <> _RegleNew.ExemplaireSecondaire.RemarqueSemiActif Then
							If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif) = -1 Then
								lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueSemiActif)
							End If
						End If
					End If
				End If
			End If
			If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif <> String.Empty Then

				If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif <> _RegleNew.ExemplaireNumeriquePrimaire.RemarqueInactif Then
					If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif <> String.Empty Then
						If _RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif <> _RegleNew.ExemplaireSecondaire.RemarqueInactif Then
							If lstExemplairesOriginauxRemarques.IndexOf(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif) = -1 Then
								lstExemplairesOriginauxRemarques.Add(_RegleNew.ExemplaireNumeriqueSecondaire.RemarqueInactif)
							End If
						End If
					End If
				End If
			End If
		Next
		' The list is empty when lstRules is empty or none of the rules' copies carries a remark.
		Return lstExemplairesOriginauxRemarques
	End Function

	''' <summary>
	''' Looks up each support whose ID is positive and appends its code. The first code goes in
	''' bare, and each later one gets ", " in front of it.
	''' </summary>
	Private Shared Function ConcatSupportsCodes(ByVal objSession As DALSession, idSupport1 As Long, idSupport2 As Long, idSupport3 As Long) As String
		Dim sbString As New System.Text.StringBuilder

		Dim supportTmp As Support = Nothing
		' An ID of zero or below means no support in that slot, so it is skipped without a lookup.
		If idSupport1 > 0 Then
			supportTmp = GED.Support.GetSupport(objSession, idSupport1)
			sbString.Append(supportTmp.Code)
		End If
		supportTmp = Nothing
		If idSupport2 > 0 Then
			supportTmp = GED.Support.GetSupport(objSession, idSupport2)
			' The separator is added in front of the code, so the result depends on which slots
			' are filled. For example, IDs (3, 0, 5) with codes "A" and "B" give "A, B", while (0,
			' 3, 5) gives ", A, B".
			sbString.Append(", " & supportTmp.Code)
		End If
		supportTmp = Nothing
		If idSupport3 > 0 Then
			supportTmp = GED.Support.GetSupport(objSession, idSupport3)
			sbString.Append(", " & supportTmp.Code)
		End If
		' When all three IDs are zero or negative, nothing is appended and an empty string is
		' returned.
		Return sbString.ToString

	End Function

#End Region

	''' <summary>
	''' A report row is read only: it is never stored nor deleted.
	''' </summary>
	Public Overrides Sub Save(ByVal objSession As DALSession)
		Throw New NotSupportedException()
	End Sub

	Public Overrides Sub Delete(ByVal objSession As DALSession)
		Throw New NotSupportedException()
	End Sub

End Class
