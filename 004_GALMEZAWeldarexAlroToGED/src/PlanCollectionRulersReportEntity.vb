' Groups retention-rule report rows into report entries, one per standalone rule or one per
' recueil rule that gathers every rule pointing at it, and builds display text from the grouped
' rules. GetDataReport fetches the rule rows through PlanRulersReportEntity.GetDataRulersReport
' and sorts them by RegleCode. It then wraps each rule whose IdRegleRecueil is 0 on its own entry,
' or appends it to the entry of its recueil rule, creating that entry from RecueilConservation and
' RecueilConservationRegles the first time it is needed. The read-only properties
' RegleTypeDocument, RegleRemarquesConcatForm and GrpUnAdmTitre rebuild their text from
' LstRèglesConservations on every read, so that list must be set before they are read. An entry
' can be neither saved nor deleted.
#Region "Imports"

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text
Imports System.Linq
Imports System.ComponentModel

#End Region

''' <summary>
''' rapport plan de classification
''' </summary>
Public Class PlanCollectionRulersReportEntity
    Inherits GEDEntite



#Region "Attributes"

    ' Champs hérite de PlanRulersReportEntity
    Public Property GrpUnAdmDescription As String = String.Empty
    Public Property RegleDescripteur As String = String.Empty

    ''' <summary>
    ''' IdConvention is a Long, so it reads 0 until assigned; GetDataReport does not fill it.
    ''' </summary>
    Public Property IdConvention As Long
    Public Property Convention As String = String.Empty

    Public Property PlanCode As String = String.Empty
    Public Property PlanTitre As String = String.Empty

    Public Property PlanRemarque As String = String.Empty
    Public Property PlanDescripteur As String = String.Empty

    ''' <summary>
    ''' Nullable so that a rule with no approval date stays Nothing rather than falling back to
    ''' Date.MinValue.
    ''' </summary>
    Public Property RegleDateApprobation As Date? = Nothing

    Public Property CodesClassification As String = String.Empty
    Public Property CodesClassificationTitre As String = String.Empty
    Public Property CodesClassificationRemarque As String = String.Empty

    Public Property CodeRecueil As String = String.Empty

    ' plan de classification avec ou sans les délais
    Public Property DelaisCodePrincipalActif As String = String.Empty
    Public Property DelaisCodePrincipalSemiActif As String = String.Empty
    Public Property DelaisCodePrincipalInactif As String = String.Empty
    Public Property DelaisCodeSecondaireActif As String = String.Empty
    Public Property DelaisCodeSecondaireSemiActif As String = String.Empty
    Public Property DelaisCodeSecondaireInactif As String = String.Empty

    ' calendrier de conservation avec ou sans les délais
    Public Property DelaisCodePrincipalNumActif As String = String.Empty
    Public Property DelaisCodePrincipalNumSemiActif As String = String.Empty
    Public Property DelaisCodePrincipalNumInactif As String = String.Empty
    Public Property DelaisCodeSecondaireNumActif As String = String.Empty
    Public Property DelaisCodeSecondaireNumSemiActif As String = String.Empty
    Public Property DelaisCodeSecondaireNumInactif As String = String.Empty


    ''' <summary>
    ''' Has no initializer and stays Nothing until assigned. GetDataReport always assigns it a new
    ''' list holding at least one rule, and the computed properties below iterate it without a null
    ''' check.
    ''' </summary>
    Public Property LstRèglesConservations As SortableBindingList(Of PlanRulersReportEntity)

    ''' <summary>
    ''' Code de la règle
    ''' </summary>
    Public Property NoRegle As String = String.Empty
    ''' <summary>
    ''' For entries built by GetDataReport this is the rule's own id when the rule stands alone, or
    ''' the id of the RecueilConservationRegles row when it is a collection entry. The grouping
    ''' lookup in GetDataReport compares this value with IdRegleRecueil.
    ''' </summary>
    Public Property RegleID As Long
    Public Property RegleNo As String = String.Empty

    ''' <summary>
    ''' Stays 0 for standalone entries and is set only on collection entries. GetDataReport uses the
    ''' non-zero value to tell the two kinds apart when it looks for an existing group.
    ''' </summary>
    Public Property RecueilID As Long

    ''' <summary>
    ''' Titre de la règle
    ''' </summary>
    Public Property RegleTitre As String = String.Empty
    ''' <summary>
    ''' Recueil de la règle
    ''' </summary>
    Public Property RegleRecueil As String = String.Empty
    ''' <summary>
    ''' Titre du recuiel de la règle
    ''' </summary>
    Public Property RegleTiteRegleRecueil As String = String.Empty
    ''' <summary>
    ''' Numéro de la règle dans le recueil
    ''' </summary>
    Public Property RegleNoRegleRecueil As String = String.Empty
    ''' <summary>
    ''' Titre du recueil
    ''' </summary>
    Public Property RecueilTitre As String = String.Empty
    ''' <summary>
    ''' Numéro du calendrier de conservation
    ''' </summary>
    Public Property RegleNumCalender As String = String.Empty

    ''' <summary>
    ''' Code complet de la règle
    ''' </summary>
    ''' <remarks>ne pas utiliser cette colonne pour le tri seulement avec code </remarks>
    Public Property RegleCode As String = String.Empty
    ''' <summary>
    ''' The flags below are copied as strings from the first rule placed in the entry; rules added
    ''' to the group later do not change them.
    ''' </summary>
    Public Property RegleIsEssentiel As String = String.Empty
    Public Property RegleIsConfidentiel As String = String.Empty
    Public Property RegleFLR As String = String.Empty

    Public Property RegleRemarqueGenerale As String = String.Empty

    Public Property RegleRemarquePrincipalActif As String = String.Empty
    Public Property RegleRemarquePrincipalSemiActif As String = String.Empty
    Public Property RegleRemarquePrincipalInactif As String = String.Empty
    Public Property RegleRemarqueSecondaireActif As String = String.Empty
    Public Property RegleRemarqueSecondaireSemiActif As String = String.Empty
    Public Property RegleRemarqueSecondaireInactif As String = String.Empty

    Public Property RegleRemarque As String = String.Empty

    Public Property RegleBanqueDonnee As String = String.Empty
    Public Property RegleSystemeInfo As String = String.Empty

    Public Property RegleNoAnnexe As String = String.Empty

    ' Délais de la règle pour le plan de class principal et secondaire les 3 périodes de vie

    Public Property SupportCodePrincipalNumActif1 As String = String.Empty
    ''' <summary>
    ''' Three support-code slots per life period (1 to 3), kept as separate string properties so
    ''' that a report can bind each slot to its own column.
    ''' </summary>
    Public Property SupportCodePrincipalNumActif2 As String = String.Empty
    Public Property SupportCodePrincipalNumActif3 As String = String.Empty
    Public Property SupportCodePrincipalNumSemiActif1 As String = String.Empty
    Public Property SupportCodePrincipalNumSemiActif2 As String = String.Empty
    Public Property SupportCodePrincipalNumSemiActif3 As String = String.Empty
    Public Property SupportCodePrincipalNumInactif1 As String = String.Empty
    Public Property SupportCodePrincipalNumInactif2 As String = String.Empty
    Public Property SupportCodePrincipalNumInactif3 As String = String.Empty

    ' Délais de la règle pour le plan de class principal et secondaire les 3 périodes de vie

    Public Property SupportCodePrincipalActif1 As String = String.Empty
    Public Property SupportCodePrincipalActif2 As String = String.Empty
    Public Property SupportCodePrincipalActif3 As String = String.Empty

    Public Property SupportCodeSecondaireActif1 As String = String.Empty
    Public Property SupportCodeSecondaireActif2 As String = String.Empty
    Public Property SupportCodeSecondaireActif3 As String = String.Empty

    Public Property SupportCodePrincipalSemiActif1 As String = String.Empty
    Public Property SupportCodePrincipalSemiActif2 As String = String.Empty
    Public Property SupportCodePrincipalSemiActif3 As String = String.Empty

    Public Property SupportCodeSecondaireSemiActif1 As String = String.Empty
    Public Property SupportCodeSecondaireSemiActif2 As String = String.Empty
    Public Property SupportCodeSecondaireSemiActif3 As String = String.Empty

    Public Property SupportCodePrincipalInactif1 As String = String.Empty
    Public Property SupportCodePrincipalInactif2 As String = String.Empty
    Public Property SupportCodePrincipalInactif3 As String = String.Empty

    Public Property SupportCodeSecondaireInactif1 As String = String.Empty
    Public Property SupportCodeSecondaireInactif2 As String = String.Empty
    Public Property SupportCodeSecondaireInactif3 As String = String.Empty

    ' faire selon le type de durée le delais C F
    Public Property DelaisTypePrincipalActif As DelaisType = Nothing
    Public Property DelaisTypePrincipalSemiActif As DelaisType = Nothing
    Public Property DelaisTypePrincipalInactif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireActif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireSemiActif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireInactif As DelaisType = Nothing

    ' calandrier

    Public Property RegleRemarquePrincipalNumActif As String = String.Empty
    Public Property RegleRemarquePrincipalNumSemiActif As String = String.Empty
    Public Property RegleRemarquePrincipalNumInactif As String = String.Empty
    Public Property RegleRemarqueSecondaireNumActif As String = String.Empty
    Public Property RegleRemarqueSecondaireNumSemiActif As String = String.Empty
    Public Property RegleRemarqueSecondaireNumInactif As String = String.Empty


    Public Property SupportCodeSecondaireNumActif1 As String = String.Empty
    Public Property SupportCodeSecondaireNumActif2 As String = String.Empty
    Public Property SupportCodeSecondaireNumActif3 As String = String.Empty

    Public Property SupportCodeSecondaireNumSemiActif1 As String = String.Empty
    Public Property SupportCodeSecondaireNumSemiActif2 As String = String.Empty
    Public Property SupportCodeSecondaireNumSemiActif3 As String = String.Empty

    Public Property SupportCodeSecondaireNumInactif1 As String = String.Empty
    Public Property SupportCodeSecondaireNumInactif2 As String = String.Empty
    Public Property SupportCodeSecondaireNumInactif3 As String = String.Empty

    ' faire selon le type de durée le delais C F
    Public Property DelaisTypePrincipalNumActif As DelaisType = Nothing
    Public Property DelaisTypePrincipalNumSemiActif As DelaisType = Nothing
    Public Property DelaisTypePrincipalNumInactif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireNumActif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireNumSemiActif As DelaisType = Nothing
    Public Property DelaisTypeSecondaireNumInactif As DelaisType = Nothing

    ' pour avoir les types de documents, rempli une fois.
    Public ReadOnly Property RegleTypeDocument() As String
        Get
            ' Rebuilt on every read; nothing is cached between calls.
            Dim info As New System.Text.StringBuilder
            ' A single rule shows only its type-document text, with no code or title header.
            If Me.LstRèglesConservations.Count = 1 Then
                info.Append(Me.LstRèglesConservations(0).RegleTypeDocument)
            Else
                ' Reached with zero or several rules. With zero, the loop does not run and the
                ' result is an empty string.
                For Each d As PlanRulersReportEntity In Me.LstRèglesConservations
                    ' Puts an extra newline between blocks, leaving one blank line between rules.
                    ' For example, rules 01 "A" (types T1) and 02 "B" (types T2) give "01-A",
                    ' "T1", "", "02-B", "T2", with a trailing newline.
                    If info.Length > 0 Then
                        info.Append(vbNewLine)
                    End If
                    info.Append(d.RegleCode & "-" & d.RegleTitre)
                    info.Append(vbNewLine)
                    info.Append(d.RegleTypeDocument)
                    info.Append(vbNewLine)
                Next
            End If
            ' The multi-rule text ends with a newline, because each block closes with vbNewLine.
            Return info.ToString
        End Get
    End Property


    ' concatenation des remarques séparée par un saut de ligne
    Public ReadOnly Property RegleRemarquesConcatForm() As String
        Get
            ' Builds a numbered list of distinct remarks from every grouped rule, read in the
            ' fixed order principal, secondary, calendar principal, calendar secondary, and Actif,
            ' SemiActif, Inactif within each.
            Dim info As New System.Text.StringBuilder
            Dim i As Long = 0
            ' Holds the distinct remarks in first-seen order. The IndexOf check on each Add keeps
            ' a remark shared by several rules or periods from appearing twice.
            Dim lstRem As New List(Of String)
            ' remarque unique

            For Each d As PlanRulersReportEntity In Me.LstRèglesConservations
                ' remarque principale générales
                If d.RegleRemarquePrincipalActif <> String.Empty Then
                    ' The principal remarks of the three periods are taken whenever they are
                    ' non-empty and not already listed.
                    If lstRem.IndexOf(d.RegleRemarquePrincipalActif) = -1 Then
                        lstRem.Add(d.RegleRemarquePrincipalActif)
                    End If
                End If
                If d.RegleRemarquePrincipalSemiActif <> String.Empty Then
                    If lstRem.IndexOf(d.RegleRemarquePrincipalSemiActif) = -1 Then
                        lstRem.Add(d.RegleRemarquePrincipalSemiActif)
                    End If
                End If
                If d.RegleRemarquePrincipalInactif <> String.Empty Then
                    If lstRem.IndexOf(d.RegleRemarquePrincipalInactif) = -1 Then
                        lstRem.Add(d.RegleRemarquePrincipalInactif)
                    End If
                End If

                ' remarque secondaire par période de vue
                If d.RegleRemarqueSecondaireActif <> String.Empty Then
                    ' A secondary remark is skipped when it equals the principal remark of the
                    ' same period, so that a rule repeating its principal remark adds nothing new.
                    If d.RegleRemarqueSecondaireActif <> d.RegleRemarquePrincipalActif Then
                        If lstRem.IndexOf(d.RegleRemarqueSecondaireActif) = -1 Then
                            lstRem.Add(d.RegleRemarqueSecondaireActif)
                        End If
                    End If
                End If
                If d.RegleRemarqueSecondaireSemiActif <> String.Empty Then
                    If d.RegleRemarqueSecondaireSemiActif <> d.RegleRemarquePrincipalSemiActif Then
                        If lstRem.IndexOf(d.RegleRemarqueSecondaireSemiActif) = -1 Then
                            lstRem.Add(d.RegleRemarqueSecondaireSemiActif)
                        End If
                    End If
                End If
                If d.RegleRemarqueSecondaireInactif <> String.Empty Then
                    If d.RegleRemarqueSecondaireInactif <> d.RegleRemarquePrincipalInactif Then
                        If lstRem.IndexOf(d.RegleRemarqueSecondaireInactif) = -1 Then
                            lstRem.Add(d.RegleRemarqueSecondaireInactif)
                        End If
                    End If
                End If

                ' remarque principale du calendrier par période
                If d.RegleRemarquePrincipalNumActif <> String.Empty Then
                    ' A calendar principal remark is compared with the classification-plan
                    ' principal remark of the same period, not with the other calendar remarks.
                    If d.RegleRemarquePrincipalNumActif <> d.RegleRemarquePrincipalActif Then
                        If lstRem.IndexOf(d.RegleRemarquePrincipalNumActif) = -1 Then
                            lstRem.Add(d.RegleRemarquePrincipalNumActif)
                        End If
                    End If
                End If
                If d.RegleRemarquePrincipalNumSemiActif <> String.Empty Then
                    If d.RegleRemarquePrincipalNumSemiActif <> d.RegleRemarquePrincipalSemiActif Then
                        If lstRem.IndexOf(d.RegleRemarquePrincipalNumSemiActif) = -1 Then
                            lstRem.Add(d.RegleRemarquePrincipalNumSemiActif)
                        End If
                    End If
                End If
                If d.RegleRemarquePrincipalNumInactif <> String.Empty Then
                    If d.RegleRemarquePrincipalNumInactif <> d.RegleRemarquePrincipalInactif Then
                        If lstRem.IndexOf(d.RegleRemarquePrincipalNumInactif) = -1 Then
                            lstRem.Add(d.RegleRemarquePrincipalNumInactif)
                        End If
                    End If
                End If

                ' remarque secondaire du calendrier par période
                If d.RegleRemarqueSecondaireNumActif <> String.Empty Then
                    ' A calendar secondary remark must differ from both the calendar principal
                    ' remark and the plan secondary remark of the same period before the distinct
                    ' check is reached.
                    If d.RegleRemarqueSecondaireNumActif <> d.RegleRemarquePrincipalNumActif Then
                        If d.RegleRemarqueSecondaireNumActif <> String.Empty Then
                            If d.RegleRemarqueSecondaireNumActif <> d.RegleRemarqueSecondaireActif Then
                                If lstRem.IndexOf(d.RegleRemarqueSecondaireNumActif) = -1 Then
                                    lstRem.Add(d.RegleRemarqueSecondaireNumActif)
                                End If
                            End If
                        End If
                    End If
                End If
                If d.RegleRemarqueSecondaireNumSemiActif <> String.Empty Then
                    If d.RegleRemarqueSecondaireNumSemiActif <> d.RegleRemarquePrincipalNumSemiActif Then
                        If d.RegleRemarqueSecondaireNumSemiActif <> String.Empty Then
                            If d.RegleRemarqueSecondaireNumSemiActif <> d.RegleRemarqueSecondaireSemiActif Then
                                If lstRem.IndexOf(d.RegleRemarqueSecondaireNumSemiActif) = -1 Then
                                    lstRem.Add(d.RegleRemarqueSecondaireNumSemiActif)
                                End If
                            End If
                        End If
                    End If
                End If
                If d.RegleRemarqueSecondaireNumInactif <> String.Empty Then
                    If d.RegleRemarqueSecondaireNumInactif <> d.RegleRemarquePrincipalNumInactif Then
                        If d.RegleRemarqueSecondaireNumInactif <> String.Empty Then
                            If d.RegleRemarqueSecondaireNumInactif <> d.RegleRemarqueSecondaireInactif Then
                                If lstRem.IndexOf(d.RegleRemarqueSecondaireNumInactif) = -1 Then
                                    lstRem.Add(d.RegleRemarqueSecondaireNumInactif)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Numbers the remarks from 1 in list order. For example, PrincipalActif "X",
            ' SecondaireActif "X" and PrincipalNumActif "Y" produce "R1 : X" and "R2 : Y".
            For Each uneRemarque As String In lstRem
                i += 1
                ' The counter is local, so numbering restarts at R1 on each read and follows the
                ' order of LstRèglesConservations.
                info.Append("R" & i & " : ")
                info.Append(uneRemarque)
                info.AppendLine()
            Next

            ' Each remark line ends with AppendLine, so a non-empty result ends with a newline,
            ' and no remarks give an empty string.
            Return info.ToString
        End Get
    End Property

    ' pour regrouper le code et titre
    Public ReadOnly Property GrpUnAdmTitre() As String
        Get
            ' Builds the administrative-unit label from the distinct GrpUnAdmTitre values of the
            ' grouped rules, kept in the order they are first met.
            Dim info As New System.Text.StringBuilder
            Dim lst As New List(Of String)
            Dim grp As String = String.Empty
            For Each d As PlanRulersReportEntity In Me.LstRèglesConservations
                ' IndexOf treats two titles as the same only when the strings are equal, so titles
                ' that differ in case or spacing are listed separately.
                If lst.IndexOf(d.GrpUnAdmTitre) = -1 Then
                    lst.Add(d.GrpUnAdmTitre)
                End If
            Next
            ' With one distinct title the result is that title alone, even when several rules
            ' share it; with no rules it stays empty.
            If lst.Count = 1 Then
                info.Append(lst(0))
            ElseIf lst.Count > 1 Then
                For Each g As String In lst
                    Dim lstCode As New List(Of String)
                    ' Collects the codes of every rule carrying title g. The list has at least one
                    ' item, because g was taken from these same rules.
                    For Each d As PlanRulersReportEntity In Me.LstRèglesConservations
                        If d.GrpUnAdmTitre = g Then
                            lstCode.Add(d.RegleCode)
                        End If
                    Next
                    ' A title shared by several rules is shown without codes; a title held by a
                    ' single rule is followed by that rule's code. For example, rules 01 and 02
                    ' under "X" and rule 03 under "Y" give "X; Y 03".
                    If lstCode.Count > 1 Then
                        If info.Length > 0 Then
                            info.Append("; ")
                        End If
                        info.Append(g)
                    ElseIf lstCode.Count = 1 Then
                        If info.Length > 0 Then
                            info.Append("; ")
                        End If
                        ' The "; " separator is written only between titles, so the result neither
                        ' starts nor ends with it.
                        info.Append(g & " " & lstCode(0))
                    End If
                Next

            End If
            ' Empty when LstRèglesConservations holds no rules.
            Return info.ToString
        End Get
    End Property

    ''' <summary>
    ''' Remarques concaténées par code et séparées par	; 
    ''' </summary>
    Public Property RegleRemarquesConcat() As String
        Get
            ' A plain stored value; nothing in this class computes it, so whoever fills the entry
            ' must set it.
            Return _RegleRemarquesConcat
        End Get
        Set(ByVal Value As String)
            _RegleRemarquesConcat = Value
        End Set
    End Property
    ' Remarques concaténées par code et séparées par	; seulement remarques différentes

    Private _RegleRemarquesConcat As String
    ' Codes de Supports concaténés de la règle pour le plan de classification pour chaque période de vie principal et secondaire séparés par ;
    Private _SupportsCodesPrincipal As String
    ''' <summary>
    ''' The four Supports fields have no initializer and stay Nothing, not String.Empty, until set.
    ''' </summary>
    Private _SupportsCodesSecondaire As String
    'Codes de Supports concaténés de la règle pour le calendrier de conservation pour chaque période de vie principal et secondaire séparés par ;
    Private _SupportsCodesPrincipalNum As String
    Private _SupportsCodesSecondaireNum As String

    ''' <summary>
    ''' Plain accessors over the backing fields above, with no validation or formatting.
    ''' </summary>
    Public Property SupportsCodesPrincipal() As String
        Get
            Return _SupportsCodesPrincipal
        End Get
        Set(ByVal Value As String)
            _SupportsCodesPrincipal = Value
        End Set
    End Property

    Public Property SupportsCodesSecondaire() As String
        Get
            Return _SupportsCodesSecondaire
        End Get
        Set(ByVal Value As String)
            _SupportsCodesSecondaire = Value
        End Set
    End Property

    Public Property SupportsCodesPrincipalNum() As String
        Get
            Return _SupportsCodesPrincipalNum
        End Get
        Set(ByVal Value As String)
            _SupportsCodesPrincipalNum = Value
        End Set
    End Property

    Public Property SupportsCodesSecondaireNum() As String
        Get
            Return _SupportsCodesSecondaireNum
        End Get
        Set(ByVal Value As String)
            _SupportsCodesSecondaireNum = Value
        End Set
    End Property

    ' Pour le Plan de Classification
    ' Remarques principales par période de vie pour le plan de classification
    Private _RefRemPrincipalActif As String = String.Empty
    ''' <summary>
    ''' The RefRem fields start as String.Empty, so a caller can compare them with String.Empty
    ''' without a Nothing check.
    ''' </summary>
    Private _RefRemPrincipalSemiActif As String = String.Empty
    Private _RefRemPrincipalInactif As String = String.Empty
    ' Remarques additionnelles par période pour le plan de classification
    Private _RefRemSecondaireActif As String = String.Empty
    Private _RefRemSecondaireSemiActif As String = String.Empty
    Private _RefRemSecondaireInactif As String = String.Empty

    ' Pour le Calendrier de conservation
    ' Remarques principales par période de vie pour le calendrier de conservation
    Private _RefRemPrincipalNumActif As String = String.Empty
    Private _RefRemPrincipalNumSemiActif As String = String.Empty
    Private _RefRemPrincipalNumInactif As String = String.Empty
    ' Remarques additionnelles par période pour le calendrier de conservation
    Private _RefRemSecondaireNumActif As String = String.Empty
    Private _RefRemSecondaireNumSemiActif As String = String.Empty
    Private _RefRemSecondaireNumInactif As String = String.Empty

    ''' <summary>
    ''' Plain accessors for the twelve RefRem fields, covering plan and calendar, principal and
    ''' secondary, and the three periods each.
    ''' </summary>
    Public Property RefRemPrincipalActif() As String
        Get
            Return _RefRemPrincipalActif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalActif = Value
        End Set
    End Property

    Public Property RefRemPrincipalSemiActif() As String
        Get
            Return _RefRemPrincipalSemiActif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalSemiActif = Value
        End Set
    End Property

    Public Property RefRemPrincipalInactif() As String
        Get
            Return _RefRemPrincipalInactif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalInactif = Value
        End Set
    End Property

    Public Property RefRemSecondaireActif() As String
        Get
            Return _RefRemSecondaireActif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireActif = Value
        End Set
    End Property

    Public Property RefRemSecondaireSemiActif() As String
        Get
            Return _RefRemSecondaireSemiActif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireSemiActif = Value
        End Set
    End Property

    Public Property RefRemSecondaireInactif() As String
        Get
            Return _RefRemSecondaireInactif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireInactif = Value
        End Set
    End Property


    Public Property RefRemPrincipalNumActif() As String
        Get
            Return _RefRemPrincipalNumActif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalNumActif = Value
        End Set
    End Property

    Public Property RefRemPrincipalNumSemiActif() As String
        Get
            Return _RefRemPrincipalNumSemiActif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalNumSemiActif = Value
        End Set
    End Property

    Public Property RefRemPrincipalNumInactif() As String
        Get
            Return _RefRemPrincipalNumInactif
        End Get
        Set(ByVal Value As String)
            _RefRemPrincipalNumInactif = Value
        End Set
    End Property

    Public Property RefRemSecondaireNumActif() As String
        Get
            Return _RefRemSecondaireNumActif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireNumActif = Value
        End Set
    End Property

    Public Property RefRemSecondaireNumSemiActif() As String
        Get
            Return _RefRemSecondaireNumSemiActif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireNumSemiActif = Value
        End Set
    End Property

    Public Property RefRemSecondaireNumInactif() As String
        Get
            Return _RefRemSecondaireNumInactif
        End Get
        Set(ByVal Value As String)
            _RefRemSecondaireNumInactif = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the report entries for one convention. deCode and aCode bound the rule range passed
    ''' to the rule query. The list is sorted by RegleCode before and after grouping, so the rules
    ''' inside each entry and the entries themselves both come out in code order.
    ''' </summary>
    Public Shared Function GetDataReport(ByVal IDConvention As Long, ByVal objSession As DALSession, ByVal typeReport As Char, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean) As SortableBindingList(Of PlanCollectionRulersReportEntity)
        Dim lst As New SortableBindingList(Of PlanCollectionRulersReportEntity)

        Dim lstRule As SortableBindingList(Of PlanRulersReportEntity)
        ' The rule query gets fixed arguments "F", True, True and Nothing; IDConvention,
        ' objSession, deCode, aCode, Remarque and processusActivite are passed through as
        ' received.
        lstRule = PlanRulersReportEntity.GetDataRulersReport(IDConvention, objSession, Convert.ToChar("F"), deCode, aCode, True, True, Nothing, Remarque, processusActivite)
        ' Sorting before grouping makes each collection's LstRèglesConservations fill in ascending
        ' RegleCode order, because rules are appended as the loop meets them.
        lstRule.SortList("RegleCode", ListSortDirection.Ascending)

        For Each ruler As PlanRulersReportEntity In lstRule
            ' A rule with IdRegleRecueil 0 gets its own entry. RecueilID is left at 0 so that the
            ' grouping lookup below never attaches other rules to it.
            If ruler.IdRegleRecueil = 0 Then
                ' la règle de conservation n'est pas associé à un recueil
                Dim obj As New PlanCollectionRulersReportEntity
                ' A standalone entry reuses the rule's title, recueil, id, number and code, so it
                ' sorts by the rule's own code.
                obj.RegleTitre = ruler.RegleTitre
                obj.RegleRecueil = ruler.RegleRecueil
                obj.RegleID = ruler.RegleId
                obj.RegleNoRegleRecueil = ruler.RegleNoRegleRecueil
                obj.RegleCode = ruler.RegleCode
                ' A standalone entry's list always holds exactly this one rule, so
                ' RegleTypeDocument shows only the rule's type text for it.
                obj.LstRèglesConservations = New SortableBindingList(Of PlanRulersReportEntity)
                obj.LstRèglesConservations.Add(ruler)

                ' These descriptive fields are the same in both branches. In a collection they
                ' come from the first rule that created the entry and are not refreshed when later
                ' rules join.
                obj.RegleNumCalender = ruler.RegleNumCalender
                obj.CodesClassificationTitre = ruler.CodesClassificationTitre
                obj.CodesClassification = ruler.CodesClassification
                obj.CodesClassificationRemarque = ruler.CodesClassificationRemarque
                obj.RegleIsEssentiel = ruler.RegleIsEssentiel
                obj.RegleIsConfidentiel = ruler.RegleIsConfidentiel
                obj.RegleFLR = ruler.RegleFLR
                obj.RegleRemarqueGenerale = ruler.RegleRemarqueGenerale
                lst.Add(obj)
            Else
                ' la règle de conservation est associé à un recueil 
                Dim bTrouver As Boolean = False
                ' An existing collection entry (RecueilID not 0) is matched by comparing its
                ' RegleID with the rule's IdRegleRecueil. The first match wins, and the scan is
                ' linear over the entries built so far.
                For Each unCollection As PlanCollectionRulersReportEntity In lst
                    If unCollection.RecueilID <> 0 AndAlso unCollection.RegleID = ruler.IdRegleRecueil Then
                        ' association avec un recueil
                        unCollection.LstRèglesConservations.Add(ruler)
                        ' Only the first matching entry receives the rule. A rule can therefore
                        ' belong to one entry at most, and no new entry is created for it.
                        bTrouver = True
                        Exit For
                    End If
                Next
                ' This is the first rule seen for this recueil rule, so the recueil and the
                ' recueil rule are each fetched once per group rather than once per rule.
                If bTrouver = False Then
                    ' Pas trouvé alors créer
                    ' la règle de conservation est associé à un recueil 
                    Dim unRecueil As RecueilConservation = AlroTo.GED.RecueilConservation.FetchRecueilConservation(objSession, ruler.IdRecueil)
                    ' Later rules find this entry only if unRecueilRegles.Id equals the
                    ' IdRegleRecueil it was fetched with; otherwise each such rule would open
                    ' another entry.
                    Dim unRecueilRegles As RecueilConservationRegles = AlroTo.GED.RecueilConservationRegles.FetchRecueilConservationRegles(objSession, ruler.IdRegleRecueil)

                    Dim obj As New PlanCollectionRulersReportEntity
                    ' A non-zero RecueilID marks the entry as a collection, and that is what the
                    ' lookup above tests.
                    obj.RecueilID = unRecueil.Id
                    obj.RegleTitre = unRecueilRegles.Titre
                    obj.RegleRecueil = unRecueil.NoRecueil
                    obj.RegleID = unRecueilRegles.Id
                    obj.RegleNoRegleRecueil = unRecueilRegles.NoRegle
                    ' A collection entry's RegleCode is the recueil rule number, not the code of
                    ' any grouped rule, so the final sort places it by that number among the
                    ' standalone codes.
                    obj.RegleCode = obj.RegleNoRegleRecueil
                    obj.LstRèglesConservations = New SortableBindingList(Of PlanRulersReportEntity)
                    obj.LstRèglesConservations.Add(ruler)

                    ' For example, rules 02 and 03 both with IdRegleRecueil 7 give one entry whose
                    ' list is [02, 03] and whose fields below are copied from rule 02.
                    obj.RegleNumCalender = ruler.RegleNumCalender
                    obj.CodesClassificationTitre = ruler.CodesClassificationTitre
                    obj.CodesClassification = ruler.CodesClassification
                    obj.CodesClassificationRemarque = ruler.CodesClassificationRemarque
                    obj.RegleIsEssentiel = ruler.RegleIsEssentiel
                    obj.RegleIsConfidentiel = ruler.RegleIsConfidentiel
                    obj.RegleFLR = ruler.RegleFLR
                    obj.RegleRemarqueGenerale = ruler.RegleRemarqueGenerale

                    ' The entry is added at once, so the next rule with the same IdRegleRecueil
                    ' finds it in the lookup above.
                    lst.Add(obj)
                End If

            End If
        Next

        ' Sorts the entries by RegleCode. Standalone entries sort by their rule's code and
        ' collection entries by their recueil rule number, so the two kinds are mixed in one
        ' order.
        lst.SortList("RegleCode", ListSortDirection.Ascending)
        Return lst
    End Function


    ''' <summary>
    ''' Has an empty body: calling it does nothing and returns nothing.
    ''' </summary>
    Public Shared Sub GetDelaisConservation()

    End Sub


    ' Data Access Layer
    Private Shared Function GetDAL(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As IPlanCollectionRulersReportEntity
        ' Resolves the data layer by the fixed key "PlanCollectionRulersReportEntity". If the
        ' factory returns an object that does not implement IPlanCollectionRulersReportEntity,
        ' CType throws InvalidCastException.
        Return CType(DALFactory.GetDAL(session, "PlanCollectionRulersReportEntity"), IPlanCollectionRulersReportEntity)
    End Function

    ''' <summary>
    ''' A report row is read only: it is never stored nor deleted.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' Throwing rather than returning silently makes any generic GEDEntite persistence path
        ' fail at once when it is given a report entry.
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Deletion is refused the same way as Save, so report entries built by GetDataReport exist
    ''' only in memory.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Throw New NotSupportedException()
    End Sub

End Class
