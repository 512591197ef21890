Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.ComponentModel
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Depot operations bound to one session and one current agreement. ConventionCourante must be
''' set before create, update, the by-agreement list and the search methods. Otherwise
''' m_convention is Nothing and .ID throws NullReferenceException.
''' </summary>
Public Class DepotContexte
    Implements IDisposable

    Private m_oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession
    Private m_idepot As DAL.IDepotDAL
    Private m_autoDetruit As Boolean = False
    Private m_convention As Convention

    ''' <summary>
    ''' Only this constructor opens a session and sets m_autoDetruit, so only here does Dispose
    ''' close the session.
    ''' </summary>
    Public Sub New()
        Dim dalFact As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance
        Dim oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession = dalFact.OpenSession()
        m_autoDetruit = True
        Dim idepotIn As DAL.IDepotDAL = CType(dalFact.GetDAL(oSession, "Depot"), GALMEZA.Weldarex.AlroTo.GED.DAL.IDepotDAL)
        Init(oSession, idepotIn)
    End Sub

    ''' <summary>
    ''' The session belongs to the caller, and Dispose leaves it open.
    ''' </summary>
    Public Sub New(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Init(oSession, CType(GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance.GetDAL(oSession, "Depot"), GALMEZA.Weldarex.AlroTo.GED.DAL.IDepotDAL))
    End Sub

    ''' <summary>
    ''' Replaces the session and DAL without disposing the previous session.
    ''' </summary>
    Public Sub Init(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idepot As DAL.IDepotDAL)
        m_oSession = oSession
        m_idepot = idepot
    End Sub

    '-----------------------------------------------------------------------------
    ' Obtenir un dépôt par id
    '
    ' Paramètres: id        Identificateur du dépôt à obtenir
    ' Retour:               Référence d'objet dépôt si trouvé, sinon Nothing
    '-----------------------------------------------------------------------------
    Public Function ObtenirUnDepot(ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Depot
        Return m_idepot.ObtenirUnDepot(id)
    End Function

    ''' <summary>
    ''' The temporary context uses the caller's session, so leaving it undisposed closes
    ''' nothing.
    ''' </summary>
    Public Shared Function ObtenirUnDepot(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal id As Long) As Depot
        Dim contexte As DepotContexte = New DepotContexte(oSession)

        Return contexte.ObtenirUnDepot(id)
    End Function

    Public Sub DeleteDepotId(ByVal unDepot As Depot)
        Dim d As Depot

        ' Re-reads by id and deletes the stored copy, not the object passed in. An unknown id
        ' does nothing.
        d = ObtenirUnDepot(unDepot.DepotId)


        If Not d Is Nothing Then
            m_idepot.SupprimerUnDepot(d)
        End If

    End Sub

    '-----------------------------------------------------------------------------
    ' Créer un nouveau depot
    '
    ' Paramètres: oDepot        Instance de la classe depot
    ' Retour:               
    '-----------------------------------------------------------------------------
    Public Sub CreerNouveauDepot(ByVal unDepot As Depot)
        ' The depot is always attached to the current agreement, whatever IdConvention it
        ' carried.
        unDepot.IdConvention = Me.m_convention.ID
        m_idepot.CreerUnDepot(unDepot)
    End Sub


    '-----------------------------------------------------------------------------
    ' Mettre à jour un objet depot
    '
    ' Paramètres: unDepot       Instance de la classe Depot
    ' Retour:               
    '-----------------------------------------------------------------------------
    Public Sub MettreAJourUnObjet(ByVal unDepot As Depot)
        Dim d As Depot

        ' Only a depot that already exists is updated, and an unknown id is ignored. The
        ' object passed in is written, not the re-read one, after its IdConvention is replaced
        ' by the current agreement's.
        d = ObtenirUnDepot(unDepot.DepotId)

        If Not d Is Nothing Then
            unDepot.IdConvention = Me.m_convention.ID

            m_idepot.MettreAJourUnDepot(unDepot)
        End If

    End Sub

    '-----------------------------------------------------------------------------
    ' Écriture de la convention courante
    '
    '   Attribut:           Objet de type convention
    '-----------------------------------------------------------------------------
    Public WriteOnly Property ConventionCourante() As GALMEZA.Weldarex.AlroTo.GED.Convention
        Set(ByVal value As GALMEZA.Weldarex.AlroTo.GED.Convention)
            m_convention = value
        End Set
    End Property

    '-----------------------------------------------------------------------------
    ' Obtenir la liste des depots associés à une convention en cours
    '
    '   Retour:              Référence d'objet SortableBindingList
    '-----------------------------------------------------------------------------
    Public Function ObtenirListeDepotParConvention() As SortableBindingList(Of Depot)
        Dim lists As SortableBindingList(Of Depot) = New SortableBindingList(Of Depot)
        ' Copied into a SortableBindingList so callers can sort it with SortList.
        Dim listDepot As List(Of Depot) = m_idepot.GetListeDepotPar(Me.m_convention.ID)

        For Each o As Depot In listDepot
            lists.Add(o)
        Next

        Return lists
    End Function

    '-----------------------------------------------------------------------------
    ' Obtenir la liste triée des depots associés à une convention en cours
    '
    ' Paramètres: propriété de tri, suivie éventuellement de DESC
    '
    ' Retour:       Référence d'objet SortableBindingList
    '-----------------------------------------------------------------------------
    Public Function ObtenirListeDepotParConventionSortPar(ByVal propriete As String) As SortableBindingList(Of Depot)
        Dim sortableBindingList As SortableBindingList(Of Depot) = ObtenirListeDepotParConvention()
        Dim tabsort() As String
        Dim sortColonne As String = "Code"
        Dim sortDirection As Integer = 0


        ' Format is "<property>[ DESC]", split on single spaces. "Description DESC" sorts on
        ' Description with direction 1. An empty string keeps "Code" with direction 0. With
        ' two spaces, as in "Code  DESC", the second element is empty and DESC is ignored.
        tabsort = propriete.Split(CType(" ", Char))

        If tabsort.Length > 0 Then
            If tabsort(0) <> String.Empty Then
                sortColonne = tabsort(0)
            End If
            If tabsort.Length > 1 AndAlso tabsort(1) = "DESC" Then
                sortDirection = 1
            End If
        End If

        sortableBindingList.SortList(sortColonne, sortDirection)
        Return sortableBindingList
    End Function

    '-----------------------------------------------------------------------------
    ' Gestion Multi Site : Dans l'administration des dépots, afficher la convention dans la liste déroulante
    '-----------------------------------------------------------------------------
    Public Function ObtenirListDepot() As SortableBindingList(Of Depot)
        Dim sortableBindingList As SortableBindingList(Of Depot) = New SortableBindingList(Of Depot)

        ' Not filtered by agreement, so this one works without ConventionCourante.
        Dim listDepot As List(Of Depot) = m_idepot.GetListeDepot()

        For Each oregle As Depot In listDepot
            sortableBindingList.Add(oregle)

        Next
        Return sortableBindingList
    End Function


    Public Function GetDepotListByCode(ByVal code As String, ByVal propriete As String) As SortableBindingList(Of Depot)

        Dim sortableBindingList As SortableBindingList(Of Depot) = New SortableBindingList(Of Depot)
        Dim oSortableBindingDepot As SortableBindingList(Of Depot)

        ' Restricted to the current agreement.
        oSortableBindingDepot = Me.m_idepot.FindDepotByCode(code, Integer.MaxValue, 0, 0, Me.m_convention.ID)

        For Each oDepot As Depot In oSortableBindingDepot
            sortableBindingList.Add(oDepot)
        Next

        ' An empty or Nothing propriete keeps the DAL order. Otherwise the first word names
        ' the sort property, and a second word, if present, is compared with "DESC" to choose
        ' the direction.
        If propriete <> "" Then
            Dim temp() As String = propriete.Split(New Char() {" "c})
            Dim idirection As Integer = 0
            If temp.Length > 1 Then
                idirection = CType(IIf(temp(1) = "DESC", 1, 0), Integer)
            End If
            sortableBindingList.SortList(temp(0), idirection)
        End If

        Return sortableBindingList
    End Function

    ''' <summary>
    '''  Permet de recuperer des dépôts à partir d'une description ou bien le debut d'une description
    ''' </summary>
    ''' <param name="description">description</param>
    ''' <param name="propriete">ordre d'affichage de la liste</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetDepotListByDescription(ByVal description As String, ByVal propriete As String) As SortableBindingList(Of Depot)
        Dim sortableBindingList As SortableBindingList(Of Depot) = New SortableBindingList(Of Depot)
        Dim oSortableBindingPattern As SortableBindingList(Of Depot)

        ' Restricted to the current agreement. propriete is parsed as in GetDepotListByCode.
        oSortableBindingPattern = Me.m_idepot.FindDepotByDescription(description, Integer.MaxValue, 0, 0, Me.m_convention.ID)
        For Each oexp As Depot In oSortableBindingPattern
            sortableBindingList.Add(oexp)
        Next

        If propriete <> "" Then
            Dim temp() As String = propriete.Split(New Char() {" "c})
            Dim idirection As Integer = 0
            If temp.Length > 1 Then
                idirection = CType(IIf(temp(1) = "DESC", 1, 0), Integer)
            End If
            sortableBindingList.SortList(temp(0), idirection)
        End If

        Return sortableBindingList
    End Function
    ''' <summary>
    '''  Permet de recuperer des dépôts à partir d'un emplacement ou bien le debut d'un emplacement
    ''' </summary>
    ''' <param name="emplacement">emplacement</param>
    ''' <param name="propriete">ordre d'affichage de la liste</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetDepotListByEmplacement(ByVal emplacement As String, ByVal propriete As String) As SortableBindingList(Of Depot)

        Dim sortableBindingList As SortableBindingList(Of Depot) = New SortableBindingList(Of Depot)
        Dim oSortableBindingPattern As SortableBindingList(Of Depot)


        ' Restricted to the current agreement. propriete is parsed as in GetDepotListByCode.
        oSortableBindingPattern = Me.m_idepot.FindDepotByEmplacement(emplacement, Integer.MaxValue, 0, 0, Me.m_convention.ID)


        For Each oexp As Depot In oSortableBindingPattern
            sortableBindingList.Add(oexp)
        Next


        If propriete <> "" Then
            Dim temp() As String = propriete.Split(New Char() {" "c})
            Dim idirection As Integer = 0
            If temp.Length > 1 Then
                idirection = CType(IIf(temp(1) = "DESC", 1, 0), Integer)
            End If
            sortableBindingList.SortList(temp(0), idirection)
        End If


        Return sortableBindingList
    End Function

    Public Function FindDepotByCodeExactly(ByVal code As String, ByVal idConvention As Long) As Depot
        ' The agreement is passed explicitly, so this works without ConventionCourante.
        Return m_idepot.FindDepotByCodeExactly(code, idConvention)
    End Function

#Region " TAE 15.06 "

    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Libérer la session si elle a été ouverte par cet objet.
            If m_autoDetruit Then m_oSession.Dispose()
        End If
        ' Set even when the session is not owned, so a second Dispose does nothing.
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
