Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
''' <summary>
''' Opens and owns its own database session. All lookups and deletes made through this object use
''' that session until Dispose.
''' </summary>
Public Class ContenuSommaireContexte : Implements IDisposable
  Private m_oSession As DALSession
  Private m_iContenuSommaire As GED.DAL.IContenuSommaireDAL
  Private m_convention As Convention
  Private m_usagerCourant As AlrotoPrincipal



#Region "Accesseurs et Mutateurs"
  Public Property Convention() As Convention
    Get
      Return m_convention
    End Get
    Set(ByVal value As Convention)
      m_convention = value
    End Set
  End Property
  Public Property UsagerCourant() As AlrotoPrincipal
    Get
      Return m_usagerCourant
    End Get
    Set(ByVal value As AlrotoPrincipal)
      m_usagerCourant = value
    End Set
  End Property
#End Region

#Region "Constructeur"
  Public Sub New()
    'on initialise la connection.
    Dim oFactory As DALFactory = Commun.DAL.DALFactory.GetInstance()
    ' The session opened here is released only by Dispose.
    m_oSession = oFactory.OpenSession()
    m_iContenuSommaire = GED.ContenuSommaire.GetIDAL(m_oSession)
  End Sub
#End Region

#Region "Methodes publiques"
  ''' --<summary>
  ''' Obtenir les sommaires associés à un contenant
  ''' </summary>
  ''' <param name="idContenant">Identifiant unique du contenant</param>
  ''' <returns>Une liste générique de type sommaire</returns>
  Public Function ObtenirListeSommaireParContenant(ByVal idContenant As Long, ByVal load As Boolean) As Commun.SortableBindingList(Of ContenuSommaire)
    Dim securiteUnitAdminListRead As New List(Of Long)
    Dim securiteConfidentialListId As New List(Of Integer)
    Dim securiteUnitAdminList As New List(Of Long)
    ' Without a current user, empty security lists are passed to the query instead of Nothing.
    If m_usagerCourant IsNot Nothing Then
      securiteUnitAdminListRead = m_usagerCourant.SecurUnitAdmGrantReadList
      securiteConfidentialListId = m_usagerCourant.ConfidentialityLevelList
      securiteUnitAdminList = m_usagerCourant.SecurityUnitAdmList
    End If
    Dim oReturn As Commun.SortableBindingList(Of ContenuSommaire) = m_iContenuSommaire.GetListeContenuSommaireParContenant(idContenant, securiteUnitAdminListRead, securiteConfidentialListId, securiteUnitAdminList)
    ' With load set, each item gets its own LoadReferences call, so each one causes its own set of
    ' lookups.
    If load Then
      For Each objSommaire As ContenuSommaire In oReturn
        objSommaire.LoadReferences(m_oSession)
      Next
    End If
    Return oReturn
  End Function

  Public Function ObtenirListeSommaireParContenant(ByVal idContenant As Long) As Commun.SortableBindingList(Of ContenuSommaire)
    Return ObtenirListeSommaireParContenant(idContenant, False)
  End Function

  ''' --<summary>
  ''' Obtenir un objet sommaire de contenu
  ''' </summary>
  ''' <param name="id">Identifiant unique de l'objet sommaire de contenu</param>
  ''' <returns>Objet sommaire</returns>
  Public Function ObtenirUnContenuSommaire(ByVal id As Long) As ContenuSommaire
    ' References are always loaded here. Nothing is returned unchanged when no record is found.
    Dim oReturn As ContenuSommaire = m_iContenuSommaire.ObtenirUnContenuSommaire(id, True)
    If Not (oReturn Is Nothing) Then
      oReturn.LoadReferences(m_oSession)
    End If
    Return oReturn
  End Function

  ''' --<summary>
  ''' Désassocier un contenant d'un contenu sommaire (pour supprimer un élément du sommaire)
  ''' </summary>
  Public Sub DesassocierContenantAContenuSommaire(ByVal idContenuSommaire As Long)
    ' Deleting goes through ContenuSommaire.Delete, so an active circulation still blocks it.
    Dim oContenuSommaire As ContenuSommaire = Me.ObtenirUnContenuSommaire(idContenuSommaire)
    If oContenuSommaire IsNot Nothing Then
      oContenuSommaire.Delete(m_oSession)
    End If
  End Sub
#End Region

#Region "Methodes publiques"
  ''' --<summary>
  ''' Chercher les codes de classification
  ''' </summary>
  ''' <returns>Liste des codes de classification</returns>
  Public Function ChercherCodeClassifications() As CodeClassificationList
    Dim oDal As GED.DAL.ICodeClassificationDAL
    oDal = AlroTo.Commun.GEDEntite.DALFactory.GetDAL(Me.m_oSession, "CodeClassification")
    ' Requires Convention to be set, and the list is filtered by that convention.
    ' ChercherSeriesDeDossiers and ChercherRegles have the same requirement.
    Return oDal.FetchCodeClassificationList(Me.m_convention.ID)
  End Function

  ''' --<summary>
  ''' Chercher les série de dossiers
  ''' </summary>
  ''' <returns>Liste des série de dossiers</returns>
  Public Function ChercherSeriesDeDossiers() As SortableBindingList(Of SerieDeDossiers)
    Dim oCont As New SerieDeDossiersContexte(Me.m_oSession)
    Return oCont.ObtenirUneSerieDeDossiersList(Me.m_convention.ID)
  End Function

  ''' --<summary>
  ''' Chercher les supports
  ''' </summary>
  ''' <returns>Liste de Supports</returns>
  Public Function ChercherSupports() As SupportList
    Dim oSupportDal As GED.DAL.ISupportDAL
    oSupportDal = AlroTo.Commun.GEDEntite.DALFactory.GetDAL(Me.m_oSession, "Support")
    ' Supports are not filtered by convention.
    Return oSupportDal.FetchSupportList()
  End Function

  ''' --<summary>
  ''' Chercher la liste des règles
  ''' </summary>
  ''' <returns>Liste de règles</returns>
  Public Function ChercherRegles() As RegleConservationList
    Dim oRegleDal As GED.DAL.IRegleConservationDAL
    oRegleDal = AlroTo.Commun.GEDEntite.DALFactory.GetDAL(Me.m_oSession, "regleConservation")
    Return oRegleDal.GetListeRegleConservationByCriteria(Me.m_convention.ID, GED.RegleConservationList.Critere.Convention)
  End Function
#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean = False ' Pour détecter les appels redondants

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' The disposing flag is not checked, and the session is closed at most once.
    If Not Me.disposedValue Then
      Me.m_oSession.Dispose()
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
