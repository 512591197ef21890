Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text
Imports System.DirectoryServices

''' <summary>
''' Entité du domaine (domain entity). [BO]
''' Represente une convention en terme de gestion des données persistantes.
''' Elle gère les actions de sauvegarde et la logique notamment les contraintes métier associées à  la GED.
''' </summary>
Public Class Convention
    Inherits GEDObjet

#Region "Attributes & Properties"

    'Nombre de version max d'un document
    Private m_nbVersionMax As Int32 = 0
    Public Property nbVersionMax As Int32
        Get
            Return m_nbVersionMax
        End Get
        Set(ByVal value As Int32)
            ' Assigning the current value leaves the dirty state untouched. Only nbVersionMax
            ' and Code call MarkDirty; the other properties assign without it.
            If (value <> m_nbVersionMax) Then
                m_nbVersionMax = value
                MarkDirty(True)
            End If
        End Set
    End Property

    Private m_params As DAL.Parametres = Nothing
    Public Property Params As Parametres
        Get
            ' Parameters are loaded once, on first read, with the ID held at that moment. The
            ' session is opened and disposed here, and a later ID change does not reload them.
            If m_params Is Nothing Then
                Dim oSession As DALSession = DALFactory.OpenSession
                Using oSession
                    m_params = DAL.Parametres.GetParameters(oSession, Me.ID)
                End Using
            End If
            Return m_params
        End Get
        Set(ByVal value As Parametres)
            m_params = value
        End Set
    End Property

    Private m_code As String = String.Empty
    Public Property Code As String
        Get
            Return m_code
        End Get
        Set(ByVal value As String)
            ' The incoming value is compared before trimming, so assigning "AB " over "AB"
            ' marks the object dirty although the stored code stays "AB". Nothing is accepted
            ' only while the code is empty; otherwise Trim throws.
            If value <> m_code Then
                m_code = value.Trim
                MarkDirty(True)
            End If
        End Set
    End Property

    Private m_dossierId As Long = 0
    Public Property DossierId As Long
        Get
            Return m_dossierId
        End Get
        Set(ByVal value As Long)
            m_dossierId = value
        End Set
    End Property

    Private m_conserverHistConsultation As String = "0"
    Public Property ConserverHistConsultation As String
        Get
            Return m_conserverHistConsultation
        End Get
        Set(ByVal value As String)
            m_conserverHistConsultation = value
        End Set
    End Property

    Private m_delaiSuppr As Integer = 0
    Public Property DelaiSuppr As Integer
        Get
            Return m_delaiSuppr
        End Get
        Set(ByVal value As Integer)
            m_delaiSuppr = value
        End Set
    End Property

    Private m_typeDelaiSuppr As Integer = 1
    Public Property TypeDelaiSuppr As Integer
        Get
            Return m_typeDelaiSuppr
        End Get
        Set(ByVal value As Integer)
            m_typeDelaiSuppr = value
        End Set
    End Property


    Public ReadOnly Property CodeFormat As String
        Get
            Dim strBuilder As New StringBuilder
            strBuilder.Append(m_code)

            ' The title is tested after trimming but appended as stored. Code "C01" with title
            ' "Paie" gives "C01 - Paie", and a blank title gives just "C01".
            If Not String.IsNullOrEmpty(Me.Titre.Trim) Then
                strBuilder.Append(" - " + Me.Titre)
            End If
            Return strBuilder.ToString
        End Get
    End Property

    Private m_logoConvention As String = String.Empty
    Public Property LogoConvention As String
        Get
            Return m_logoConvention
        End Get
        Set(ByVal value As String)
            m_logoConvention = value
        End Set
    End Property

    Private m_manageDuplicate As String = "0"
    Public Property ManageDuplicate As String
        Get
            Return m_manageDuplicate
        End Get
        Set(ByVal value As String)
            m_manageDuplicate = value
        End Set
    End Property

    Private m_allownorulefolderaddin As String = "0"
    Public Property AllowNoRuleFolderAddin As String
        Get
            Return m_allownorulefolderaddin
        End Get
        Set(ByVal value As String)
            m_allownorulefolderaddin = value
        End Set
    End Property
#End Region

    Public Sub New()
        Type = GEDObjetTypes.Convention
        NumeroIcone = "convention"
    End Sub

#Region "Methodes"

    ''' <summary>
    ''' Sauvegarde une convention. Cette méthode gère la logique d'insertion / ou de mise à jour.
    ''' Si ID > 0, une Update est fait, sinon une Insert est fait
    ''' </summary>
    ''' <param name="session">Session à utiliser pour la base de données</param>
    Public Overrides Sub Save(ByVal session As DALSession)
        ' Any ID of zero or below counts as new and is inserted. The event is logged on the
        ' same session with the ID as it stands once the DAL call returns.
        If (ID > 0) Then
            Update(session)
        Else
            Insert(session)
        End If
    End Sub

    ''' <summary>
    ''' Insertion dans la base de données
    ''' </summary>
    ''' <param name="session">Session</param>
    Private Sub Insert(ByVal session As DALSession)
        'Insertion dans la BD
        CreateDalConvention(session).SaveConvention(Me)
        'Logger l'événement
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Ajouter, ID, GEDEntiteTypes.GEDObjet, Titre, session)
    End Sub

    Private Sub Update(ByVal session As DALSession)

        CreateDalConvention(session).UpdateConvention(Me)

        'Logger l'événement
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Modifier, ID, GEDEntiteTypes.GEDObjet, Titre, session)
    End Sub


    ''' <summary>
    ''' Supprimer la convention
    ''' </summary>
    ''' <param name="session">Session en cours pour la BD</param>
    Public Overrides Sub Delete(ByVal session As DALSession)
        ' The event is logged after the row is deleted, using the ID and Titre still held in
        ' memory.
        CreateDalConvention(session).DeleteConvention(ID)

        'Logger l'événement
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, ID, GEDEntiteTypes.GEDObjet, Titre, session)

    End Sub

#End Region

#Region "Methode shared"

    ''' <summary>
    ''' Chercher et retourner une convention en spécifiant l'identifiant
    ''' </summary>
    ''' <param name="id">Identifiant de la convention</param>
    ''' <param name="objSession">Session active de la base de données</param>
    ''' <returns>Convention trouvé</returns>
    Public Shared Function GetConvention(id As Long, objSession As DALSession) As Convention
        Return CreateDalConvention(objSession).FetchConvention(id)
    End Function

    Public Shared Function ObtenirConventionList(oSession As DALSession) As ConventionsList
        Return CreateDalConvention(oSession).FetchConventionList()
    End Function

    ''' <summary>
    ''' Retourne une liste vide de conventions pour le report.
    ''' </summary>
    ''' <param name="oSession">La session active</param>
    Public Shared Function GetPrintConventionList(oSession As DALSession) As SortableBindingList(Of Convention)
        ' Always returns a new empty list; the session is not used.
        Return New SortableBindingList(Of Convention)()
    End Function

    Private Shared Function CreateDalConvention(session As DALSession) As IConventionDAL
        ' DirectCast throws InvalidCastException if the DAL registered as "Convention" does
        ' not implement IConventionDAL.
        Return DirectCast(DALFactory.GetDAL(session, "Convention"), IConventionDAL)
    End Function

    ''' <summary>
    ''' Filtrer la liste des répertoires cachés en créant un autre objet.
    ''' </summary>
    ''' <param name="convList">La liste à filtrer</param>
    Public Shared Function FilterHiddenRepositories(convList As ConventionsList) As ConventionsList
        Dim visibleRepositories As ConventionsList = New ConventionsList()
        ' Entries are lowercased and split on commas, so a setting of "ABC, def" hides the
        ' codes ABC and DEF whatever their case. Surrounding spaces are removed below.
        Dim hiddenRepositoriesValues() As String = Parametres.HiddenRepositories.ToLower().Split(","c)
        Dim hiddenRepoList As List(Of String) = New List(Of String)()

        For Each value As String In hiddenRepositoriesValues

            ' Ajouter à la liste seulement si valeur n'est pas null ou vide
            If Not String.IsNullOrEmpty(value) Then
                hiddenRepoList.Add(value.Trim())
            End If
        Next

        ' The result holds the conventions that are not hidden. The input list is left
        ' unchanged, and both lists share the same Convention objects.
        For Each conv As Convention In convList

            ' Copier de la liste originale seulement les conventions non cachées
            If hiddenRepoList.IndexOf(conv.Code.ToLower) = -1 Then
                visibleRepositories.Add(conv)
            End If
        Next

        Return visibleRepositories
    End Function

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Params is disposed before the base object data, then finalization is suppressed.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Params IsNot Nothing Then
            Params.Dispose()
        End If

        DisposeGEDObject()

        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

#Region "Liste"

''' <summary>
''' Named list type returned by the fetch and by the hidden-repository filter.
''' </summary>
Public Class ConventionsList
    Inherits Commun.SortableBindingList(Of Convention)
End Class

#End Region
