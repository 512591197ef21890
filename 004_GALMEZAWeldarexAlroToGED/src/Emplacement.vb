Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Location with its address and main contact. Every setter except Id marks the entity dirty,
''' which Save reads to decide whether an existing location needs an update.
''' </summary>
<Serializable()>
Public Class Emplacement
    Inherits GEDEntite
    Implements IDisposable


#Region " Variables membres "
    ' Id de l'emplacement
    Private m_uniteId As Long = 0

    ' Id de la Convention
    Private m_convention As Long
    ' Titre de l'emplacement
    Private m_titre As String = String.Empty
    ' Description de l'emplacement
    Private m_description As String = String.Empty
    ' Info sur l'adresse: rue
    Private m_adresse1 As String = String.Empty
    ' Info sur l'adresse
    Private m_adresse2 As String = String.Empty
    ' Info sur l'adresse
    Private m_ville As String = String.Empty
    ' Info sur l'adresse
    Private m_province As String = String.Empty
    ' Info sur l'adresse
    Private m_pays As String = String.Empty
    ' Info sur l'adresse
    Private m_codePostal As String = String.Empty
    ' Divers numero de telephone
    Private m_telephone As String = String.Empty
    'Telecopieur
    Private m_telecopieur As String = String.Empty
    ' Nom de la ressource principale
    Private m_ressNom As String = String.Empty
    ' Prenom de la ressource principale
    Private m_ressPrenom As String = String.Empty
    ' Courriel de la ressource principale
    Private m_ressCourriel As String = String.Empty
    ' poste
    Private m_poste As String = String.Empty

#End Region

#Region "Propriétés"
    ' titre de l'emplacement
    Public Property Titre() As String
        Get
            Return (Me.m_titre)
        End Get
        Set(ByVal Value As String)
            m_titre = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Id de la convention
    Public Property Convention() As Long
        Get
            Return m_convention
        End Get
        Set(ByVal Value As Long)
            m_convention = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return (Me.m_description)
        End Get
        Set(ByVal Value As String)
            m_description = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse: rue
    Public Property Adresse1() As String
        Get
            Return m_adresse1
        End Get
        Set(ByVal Value As String)
            m_adresse1 = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse
    Public Property Adresse2() As String
        Get
            Return m_adresse2
        End Get
        Set(ByVal Value As String)
            m_adresse2 = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse
    Public Property Ville() As String
        Get
            Return m_ville
        End Get
        Set(ByVal Value As String)
            m_ville = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse
    Public Property Province() As String
        Get
            Return m_province
        End Get
        Set(ByVal Value As String)
            m_province = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse
    Public Property Pays() As String
        Get
            Return m_pays
        End Get
        Set(ByVal Value As String)
            m_pays = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Info sur l'adresse
    Public Property CodePostal() As String
        Get
            Return m_codePostal
        End Get
        Set(ByVal Value As String)
            m_codePostal = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Divers numero de telephone
    Public Property Telephone() As String
        Get
            Return m_telephone
        End Get
        Set(ByVal Value As String)
            m_telephone = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' poste
    Public Property Poste() As String
        Get
            Return m_poste
        End Get
        Set(ByVal Value As String)
            m_poste = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Telecopieur
    Public Property Telecopieur() As String
        Get
            Return m_telecopieur
        End Get
        Set(ByVal Value As String)
            m_telecopieur = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Nom de la ressource principale
    Public Property RessourceNom() As String
        Get
            Return m_ressNom
        End Get
        Set(ByVal Value As String)
            m_ressNom = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Prenom de la ressource principale
    Public Property RessourcePrenom() As String
        Get
            Return m_ressPrenom
        End Get
        Set(ByVal Value As String)
            m_ressPrenom = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ' Courriel de la ressource principale
    Public Property RessourceCourriel() As String
        Get
            Return m_ressCourriel
        End Get
        Set(ByVal Value As String)
            m_ressCourriel = Value
            MyBase.MarkDirty(True)
        End Set
    End Property

    ''' <summary>
    ''' Setting Id does not mark the entity dirty. An Id of 0 means not yet persisted and makes
    ''' Save create instead of update.
    ''' </summary>
    Public Property Id() As Long
        Get
            ' Assigning to the property name sets the getter's return value.
            Id = m_uniteId
        End Get
        Set(ByVal Value As Long)
            m_uniteId = Value
        End Set
    End Property

#End Region

#Region "Constructeur"

    ' Constructeur sans paramètre
    Public Sub New()
        ' Fields keep their initial values (strings empty, Id and Convention 0), so saving a
        ' fresh instance goes through creation.
        Return
    End Sub

#End Region

#Region "Méthodes Héritées"

    ''' <summary>
    ''' Unlike Save, this opens no transaction itself and leaves the dirty flag unchanged.
    ''' </summary>
    Public Overrides Sub Delete(objSession As DALSession)
        Dim dalObj As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        dalObj.SupprimerUnEmplacement(Me)
    End Sub

    ' Persistance
    Public Overrides Sub Save(objSession As DALSession)
        ' The transaction is opened before the DAL is taken from the same session, so the
        ' create or the update runs after it begins.
        objSession.BeginTransaction()

        Try
        Dim DAO As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        ' Creation ignores the dirty flag. An existing location with no changes skips the
        ' update, but an empty transaction is still opened and committed.
        If Id = 0 Then  ' Nouvel emplacement
            DAO.CreerUnEmplacement(Me)
        Else
            If Me.IsDirty Then  ' Emplacement déjà persisté
                DAO.MettreAJourUnEmplacement(Me)
            End If
        End If

        ' If the create or update throws, this commit and the reset below are skipped, so the
        ' entity stays dirty and a later Save writes it again.
        objSession.CommitTransaction()
        Catch
            objSession.RollbackTransaction()
            Throw
        End Try
        ' Cleared only once the commit has returned, so a failed commit leaves the changes
        ' marked.
        Me.MarkDirty(False)

    End Sub

#End Region

#Region "Methodes statiques"

    ' Chercher un emplacement par son ID
    Public Shared Function ChercherEmplacement(objSession As DALSession, id As Long) As Emplacement
        ' Returns the DAL result as is; reads open no transaction here.
        Dim dalObj As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        Return dalObj.ObtenirUnEmplacement(id)
    End Function

    ' Chercher un emplacement par sa convention et son titre
    Public Shared Function ChercherEmplacementBy(objSession As DALSession, idConvention As Long, titre As String) As Emplacement
        Dim dalObj As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        Return dalObj.ObtenirUnEmplacementBy(idConvention, titre)
    End Function

    ' Chercher la liste de tous les emplacements
    Public Shared Function ChercherListeEmplacements(ByVal objSession As DALSession) As SortableBindingList(Of Emplacement)
        Dim dao As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        Dim listeEmplacements As SortableBindingList(Of Emplacement) = dao.GetListeEmplacements()

        Return (listeEmplacements)
    End Function

    ' Chercher la liste des emplacements d'une convention
    Public Shared Function ChercherListeEmplacements(ByVal idConvention As Long, ByVal objSession As DALSession) As SortableBindingList(Of Emplacement)
        ' Same lookup as the overload above, limited to one convention. The overloads differ
        ' only by argument count.
        Dim dao As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        Dim listeEmplacements As SortableBindingList(Of Emplacement) = dao.GetListeEmplacementsPar(idConvention)

        Return (listeEmplacements)
    End Function

    ' Chercher la liste des emplacements avec un filtre de recherche
    Public Shared Function ChercherListeEmplacements(ByVal objSession As DALSession, ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of Emplacement)
        Dim dao As IEmplacementDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Emplacement"), IEmplacementDAL)
        ' typeSearch and textSearch go to the DAL unchanged; how they filter is decided there.
        Dim listeEmplacements As SortableBindingList(Of Emplacement) = dao.GetListeEmplacementsPar(idConvention, typeSearch, textSearch)

        Return (listeEmplacements)
    End Function

#End Region

#Region "Implementation IDisposable"

    ' Pour détecter les appels redondants 
    Private disposedValue As Boolean = False

    ' Cette code est ajoutée par Visual Basic pour implémenter correctement le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Les membres IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        ' Only records that Dispose ran. The fields hold strings and numbers, so there is
        ' nothing to release, and repeated calls just set the flag again.
        Me.disposedValue = True
    End Sub

#End Region

End Class
