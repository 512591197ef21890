Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Classe Contenant pour la gestion de Contenant
''' </summary>
''' <remarks>Le contenant est une Boite, une serie, un dossier ou une piece.
''' Le contenu d'un contenant peut être des dossiers, articles ou documents.
''' </remarks>
Public Class ContenantContexte
    Implements IDisposable
    Private m_oSession As DALSession
    Private m_iDAL As IContenantDAL
    Private m_convention As Convention
    Private m_usagerCourant As AlrotoPrincipal
    Private m_autoDetruction As Boolean = False
    Private m_DateReelleModifMode As String = String.Empty
    ''' <summary>
    ''' Constructeur par défaut 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Dim session As DALSession
        session = DALFactory.GetInstance().OpenSession()
        ' Set only when this instance opened the session itself. Dispose closes the session
        ' only in that case, so a session passed to the other constructor stays the caller's
        ' to close.
        m_autoDetruction = True
        Init(session)
    End Sub
    ''' <summary>
    ''' Constructeur par défaut 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal oSession As DALSession)
        Init(oSession)

    End Sub

    ''' <summary>
    ''' Both constructors come here, so the DAL always works on the same session that this
    ''' context saves and loads with.
    ''' </summary>
    Sub Init(ByVal oSession As DALSession)
        m_oSession = oSession
        m_iDAL = Contenant.GetDAL(m_oSession)
    End Sub

    ''' <summary>
    '''   Convention courante 
    ''' </summary>
    ''' <value>Représente la convention courante.</value>
    ''' <remarks>
    ''' </remarks>
    Public Property Convention() As Convention
        Get
            Return m_convention
        End Get
        Set(ByVal value As Convention)
            m_convention = value
        End Set
    End Property

    ''' <summary>
    '''   Usager courant
    ''' </summary>
    ''' <value>Représente l'usager courant.</value>
    ''' <remarks>
    ''' </remarks>
    Public Property UsagerCourant() As AlrotoPrincipal
        Get
            Return m_usagerCourant
        End Get
        Set(ByVal value As AlrotoPrincipal)
            m_usagerCourant = value
        End Set
    End Property

    Public Property DateReelleModifMode() As String
        Set(ByVal value As String)
            m_DateReelleModifMode = value
        End Set
        Get
            Return m_DateReelleModifMode
        End Get
    End Property

    ''' <summary>
    ''' Méthode permettant de mettre à jour les informations d'un contenant.
    ''' </summary>
    ''' <param name="objet">Contenant à mettre à jour</param>
    ''' <remarks></remarks>
    Public Sub MettreAJour(ByVal objet As Contenant)

        ' Convention must be set before this call. The container's own convention id is always
        ' overwritten with the current one.
        objet.IdConvention = m_convention.ID

        ' References are loaded before saving when not already loaded, so Save works on a
        ' fully loaded container.
        If Not objet.IsReferenceLoaded Then
            objet.Load(m_oSession)
        End If

        ' This is an exact, case-sensitive match. In this mode the real date is stamped with
        ' the local time and an event is logged in the same session before the save.
        If (DateReelleModifMode = "WITHNODETAILED") Then
            objet.DateReelle = Now
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.DateReelleModif, objet.ID, GEDEntiteTypes.GEDObjet, objet.NoContenant, m_oSession)
        End If

        objet.Save(m_oSession)

    End Sub

    ''' <summary>
    ''' Méthode permettant de récupérer les informations d'un contenant
    ''' </summary>
    ''' <param name="id">Idenfiant du Contenant</param>
    ''' <returns>Retourne un Contenant</returns>
    ''' <param name="load">Chargement en mémoire du Contenant</param>
    ''' <remarks></remarks>
    Public Function ObtenirUnContenant(ByVal id As Long, Optional ByVal load As Boolean = True) As Contenant
        Dim objet As Contenant
        objet = m_iDAL.ObtenirUnContenant(id, True)
        ' Nothing is returned as is when no container matches the id.
        If (Not objet Is Nothing) Then
            If (load) Then
                objet.Load(m_oSession)
                ' A read can write. When loading finds that the extreme dates changed, the
                ' container is saved with UpdateModifieLe turned off.
                If objet.EstDateExtremeModifiee() Then
                    objet.UpdateModifieLe = False
                    objet.Save(m_oSession)
                End If
            End If
        End If

        Return objet
    End Function

    ''' <summary>
    ''' Méthode permettant de récupérer la liste des Contenants
    ''' pour une Convention 
    ''' </summary>
    ''' <returns>Retourne une liste de contenants</returns>
    ''' <remarks></remarks>
    Public Function ObtenirListeContenant() As SortableBindingList(Of Contenant)
        ' With no current user, these stay empty lists rather than Nothing, so the DAL always
        ' receives list instances for the security filters.
        Dim securUnitAdmGrantReadList As List(Of Long) = New List(Of Long)
        Dim confidentialityLevelList As List(Of Integer) = New List(Of Integer)
        Dim securityUnitAdmList As List(Of Long) = New List(Of Long)

        If Not UsagerCourant Is Nothing Then
            securUnitAdmGrantReadList = UsagerCourant.SecurUnitAdmGrantReadList
            confidentialityLevelList = UsagerCourant.ConfidentialityLevelList
            securityUnitAdmList = UsagerCourant.SecurityUnitAdmList
        End If
        ' Convention must be set before this call.
        Return m_iDAL.GetListeContenantPar(m_convention.ID, securUnitAdmGrantReadList, confidentialityLevelList, securityUnitAdmList)
    End Function

    Public Function ObtenirListeContenantByExpediteur(ByVal idExpediteur As Long) As SortableBindingList(Of Contenant)
        Return m_iDAL.ObtenirListeContenantParExpediteur(idExpediteur)
    End Function

    Public Function FindContainersBy(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String,
                                    ByVal idConvention As Long, ByVal contentType As String,
                                    ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer),
                                    ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant)
        Return m_iDAL.FindContainersBy(typeSearch, textSearch, idConvention, contentType, securUnitAdmGrantReadList,
                                       confidentialityLevelList, securUnitAdmList)
    End Function

    Public Function FindContainersByDeposit(ByVal objSession As DALSession, ByVal textSearch As String,
                                    ByVal idConvention As Long, ByVal contentType As String,
                                    ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer),
                                    ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant)
        Return m_iDAL.FindContainersByDeposit(textSearch, idConvention, contentType, securUnitAdmGrantReadList,
                                       confidentialityLevelList, securUnitAdmList)
    End Function

    Public Function FindContainersByNumber(ByVal idConvention As Long, ByVal containerType As String, ByVal containerNumber As String) As Contenant
        Return m_iDAL.FindContainersByNumber(idConvention, containerType, containerNumber)
    End Function

    ''' <summary>
    ''' Méthode permettant de récupérer la valeur du sequenceur
    ''' </summary>
    ''' <returns>La valeur du séquenceur</returns>
    ''' <remarks></remarks>
    Public Function ObtenirSequenceur() As Long
        Return m_iDAL.ObtenirSequenceur()
    End Function

    Public Function ObtenirSequenceurMax() As Long
        Return m_iDAL.ObtenirSequenceurMax()
    End Function

    ''' <summary>
    ''' Méthode permettant de récupérer la liste des Contenants
    ''' pour une Convention avec le même type(Détaillé ou non)
    ''' </summary>
    ''' <returns>Retourne une liste de contenants</returns>
    ''' <remarks></remarks>
    Public Function ObtenirListeContenantType(ByVal TypeContenu As Integer) As SortableBindingList(Of Contenant)
        ' Convention must be set before this call.
        Return m_iDAL.ObtenirListeContenantType(m_convention.ID, TypeContenu)
    End Function

    ''' <summary>
    ''' Méthode permettant de supprimer un contenant dans le ged
    ''' </summary>
    ''' <param name="objet">Contenant à supprimer</param>
    ''' <remarks></remarks>
    Public Sub Supprimer(ByVal objet As Contenant)
        ' A detailed container is deleted with DestroyChildren turned off. Other content types
        ' keep whatever DestroyChildren value the object already carries.
        If (objet.TypeContenuCourant = Contenant.TYPECONTENU.DETAILLE) Then
            objet.DestroyChildren = False
        End If
        objet.Delete(m_oSession)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposedValue check makes a second Dispose do nothing, so an owned session is
        ' closed at most once.
        If Not Me.disposedValue Then
            If (m_autoDetruction) Then
                m_oSession.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' Ce code est ajouté par Visual Basic pour bien implémenter le type mis au rebut.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de l'étape de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
