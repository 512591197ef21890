Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
''' <summary>
''' Contexte de type de contenant : sert à créer, retourner et supprimer des types de contenant.
''' </summary>
''' <remarks></remarks>
Public Class TypeDeContenantContexte
    Implements IDisposable

#Region "Variables membres"
    ''' <summary>
    ''' True only when this context opened the session itself; Dispose then closes it. A session
    ''' passed to the constructor is left for the caller to close.
    ''' </summary>
    Private m_autoDetruit As Boolean = False
    Private m_objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession = Nothing
    Private m_dal As ITypeDeContenantDAL = Nothing
    Private m_convention As Convention
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Constructeur par défaut.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The context owns this session and closes it on Dispose.
        Dim objSession As DALSession = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance().OpenSession()
        m_autoDetruit = True
        Init(objSession)
    End Sub

    ''' <summary>
    ''' Constructeur prenant une session.
    ''' </summary>
    ''' <param name="oSession"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Init(oSession)
    End Sub

    ''' <summary>
    ''' Calling Init again swaps the session and DAL without disposing the previous session or
    ''' changing m_autoDetruit.
    ''' </summary>
    Public Sub Init(ByVal oSession As DALSession)
        m_objSession = oSession
        m_dal = TypeDeContenant.GetIDAL(m_objSession)
    End Sub

#End Region
    ''' <summary>
    ''' Obtenir/Initier la convention
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Convention As Convention
        Get
            Return m_convention
        End Get
        Set(ByVal value As Convention)
            m_convention = value
        End Set
    End Property
    ''' <summary>
    ''' Obtenir une Liste des types de contenant
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirTypeDeContenantListe() As SortableBindingList(Of TypeDeContenant)
        Return Me.ObtenirTypeDeContenantListe("")
    End Function

    Public Function ObtenirTypeDeContenantListe(ByVal SortExpression As String) As SortableBindingList(Of TypeDeContenant)
        Dim liste As List(Of TypeDeContenant)
        Dim listeResultat As SortableBindingList(Of TypeDeContenant)

        listeResultat = New SortableBindingList(Of TypeDeContenant)
        ' Convention must be set before listing, creating or updating, since its ID is read here.
        liste = m_dal.ObtenirListeTypeDeContenantPar(m_convention.ID)
        For Each oContenant As TypeDeContenant In liste
            listeResultat.Add(oContenant)
        Next

        ' SortExpression is "Field" or "Field DESC". Example: "Code DESC" sorts by Code with
        ' direction 1, descending; "Code" or "Code ASC" uses 0, ascending. Only an exact,
        ' upper-case "DESC" gives descending; tokens after the second are ignored.
        If SortExpression <> "" Then
            Dim parties As String() = SortExpression.Split(" "c)
            Dim sortDirection As Integer = 0
            If parties.Length > 1 Then
                sortDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            listeResultat.SortList(parties(0), sortDirection)
        End If

        Return listeResultat
    End Function

    ''' <summary>
    ''' Obtenir un type de contenant via son ID
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirTypeDeContenant(ByVal id As Long) As TypeDeContenant
        Return m_dal.ObtenirTypeDeContenant(id)
    End Function

    ''' <summary>
    ''' Mettre à jour un type de contenant
    ''' </summary>
    ''' <param name="objet"></param>
    ''' <remarks></remarks>
    Public Sub MettreAJour(ByVal objet As TypeDeContenant)
        ' The context's convention overwrites the object's IdConvention, so updates and creations
        ' always go to this convention.
        objet.IdConvention = m_convention.ID
        m_dal.MettreAJourUnTypeDeContenant(objet)
    End Sub

    ''' <summary>
    ''' Créer un type de contenant
    ''' </summary>
    ''' <param name="objet"></param>
    ''' <remarks></remarks>
    Public Sub Creer(ByVal objet As TypeDeContenant)
        objet.IdConvention = Me.m_convention.ID
        m_dal.CreerUnTypeDeContenant(objet)
    End Sub


    Public Sub Supprimer(ByVal id As Long)
        m_dal.SupprimerUnTypeDeContenant(id)
    End Sub

    Public Sub SupprimerUnObjet(ByVal objet As TypeDeContenant)
        Me.Supprimer(objet.Id)
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' disposedValue makes a second Dispose a no-op, so an owned session is closed at most once.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If Me.m_autoDetruit Then
                Me.m_objSession.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
