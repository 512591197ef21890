Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' A user group and its rights flags, read and written through the DAL registered under
''' "Groupe".
''' </summary>
Public Class Groupe
    Inherits GEDEntite

    ''' <summary>
    ''' Only GetGroup replaces this list. GetGroupSimple and GetGroupeSimple leave whatever the
    ''' fetched instance holds, which is an empty list for a newly constructed group.
    ''' </summary>
    Private m_listUsersInGroup As New Generic.List(Of String)
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    Public Property Id As Long
    Public Property Description As String
    Public Property Nom As String
    Public Property EstPermanent As Boolean
    Public Property CanExtractionArchiving As Boolean
    Public Property IsExpDest As Boolean
    Public Property IsTasksGrantRead As Boolean
    Public Property IsTasksGrantAdd As Boolean
    Public Property IsTasksGrantModify As Boolean
    Public Property IsTasksGrantDelete As Boolean
    Public Property IsStateActiveGrant As Boolean
    Public Property IsStateSemiActiveGrant As Boolean
    Public Property IsStateInactiveGrant As Boolean
    Public Property WhenChangedAD As Date
    ''' <summary>
    ''' Defaults to NothingType, so IsAdministrator stays False until a type is assigned.
    ''' </summary>
    Public Property TypeOfUser As Commun.Enums.UserType = Commun.Enums.UserType.None
    ''' <summary>
    ''' Spécifie le nom du dossier partagé configuré pour un usager simplifié dans MaGED
    ''' </summary>
    ''' <value>Nom du dossier</value>
    ''' <returns>Nom du dossier</returns>
    ''' <remarks>Propriété spécifique au type d'usagé SIMPLIFIÉ</remarks>
    Public Property SharedFolderName As String = String.Empty
    ''' <summary>
    ''' Spécifie la confidentialité par défaut configurée pour un usager simplifié dans MaGED
    ''' </summary>
    ''' <value>ID de la confidentialité</value>
    ''' <returns>ID de la confidentialité</returns>
    ''' <remarks>Propriété spécifique au type d'usagé SIMPLIFIÉ</remarks>
    Public Property DefaultConfidentiality As Long
    ''' <summary>
    ''' Permet d'ajouter une convention à la sécurité d'un groupe simplifié qui contient tous ses dépôts
    ''' </summary>
    ''' <value>True or False</value>
    ''' <returns>True or False</returns>
    ''' <remarks>Propriété spécifique au type d'usagé SIMPLIFIÉ</remarks>
    Public Property AdminAllRepository As Boolean
    ''' <summary>
    ''' Permet de déterminer si ce groupe peut se connecter à l'espace usager simplifié
    ''' </summary>
    Public Property ConnectToAlroToSimplified As Boolean
    Public Property SyncWithAzureAD As Boolean = False
    Public Property AzureADGroupID As String = String.Empty
    Public Property SyncSecurityAzureAD As Boolean = False

    ''' <summary>
    ''' True only for UserType.Administrator. Every other type, including NothingType, gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsAdministrator As Boolean
        Get
            If TypeOfUser = Commun.Enums.UserType.Administrator Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the field itself, not a copy, so a caller that adds or removes names changes
    ''' this group's list.
    ''' </summary>
    Public ReadOnly Property UsersList As Generic.List(Of String)
        Get
            Return m_listUsersInGroup
        End Get
    End Property
    ' --------------------------------- 
    ' > GetIDAL
    ' --------------------------------- 
#Region "GetIDAL"
    ''' <summary>
    ''' CType throws InvalidCastException if the object the factory returns for "Groupe" does
    ''' not implement IGroupeDAL.
    ''' </summary>
    Public Shared Function GetIDAL(ByVal objSession As DALSession) As IGroupeDAL
        Return CType(DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL)
    End Function
#End Region

    Public Shared Function GetGroup(ByVal NomGroupe As String, ByVal objSession As DALSession) As Groupe
        Dim group As Groupe = GetIDAL(objSession).Fetch(NomGroupe)
        ' Members are looked up by the fetched group's Nom, not by the argument. If Fetch
        ' returns Nothing, this line throws NullReferenceException.
        group.m_listUsersInGroup = GetIDAL(objSession).FetchUserListInGroupe(group.Nom)
        Return group
    End Function

    ''' <summary>
    ''' Va chercher un groupe par ID ou nom
    ''' </summary>
    ''' <param name="NomGroupe">ID ou nom du groupe</param>
    ''' <param name="objSession">Session active</param>
    ''' <returns>Objet de type Groupe</returns>
    ''' <remarks>Modifié pour MGED.SIMPLIFIÉ 2019-06-21</remarks>
    Public Shared Function GetGroupSimple(ByVal NomGroupe As String, ByVal objSession As DALSession) As Groupe
        ' The argument goes to Fetch unchanged, and the member list is not loaded.
        Return GetIDAL(objSession).Fetch(NomGroupe)
    End Function

    ''' <summary>
    '''     Retourne un groupe selon son identifiant
    ''' </summary>
    ''' <param name="idGroupe">Identifiant du groupe </param>
    ''' <param name="objSession">Objet de session</param>
    ''' <returns>Un groupe </returns>
    ''' <remarks>Ajouté pour MGED.SIMPLIFIÉ 2019-07-06</remarks>
    Public Shared Function GetGroupeSimple(ByVal idGroupe As Long, ByVal objSession As DALSession) As Groupe
        ' Uses the Long overload of Fetch, and the member list is not loaded.
        Return GetIDAL(objSession).Fetch(idGroupe)
    End Function

    ' --------------------------------- 
    ' > FetchList
    ' --------------------------------- 

#Region "FetchList"
    ''' <summary>
    ''' Retourne une liste de Groupe
    ''' </summary>
    ''' <returns>Un objet de type GroupeList</returns>
    Public Shared Function FetchGroupList() As GroupeList

        ' Opens its own session, so it does not depend on any session the caller holds.
        Dim session As DALSession = DALFactory.OpenSession
        Dim list As GroupeList = Nothing

        Try
            Dim groupDAL As IGroupeDAL = CType(DALFactory.GetDAL(session, "Groupe"), IGroupeDAL)
            list = groupDAL.FetchGroupList()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la méthode 'FetchGroupList'", ex)
            ' Throw without an argument rethrows the same exception with its stack trace,
            ' after logging it.
            Throw
        Finally
            session.Dispose()
        End Try

        Return list
    End Function
#End Region


    ''' <summary>
    ''' Récupérer une liste de groupes
    ''' </summary>
    ''' <returns>Liste de groupes </returns>
    ''' <remarks>Ajouté pour MGED.SIMPLIFIÉ 2019-06-24</remarks>
    Public Shared Function FetchGroupList(ByVal objSession As DALSession) As SortableBindingList(Of Groupe)

        ' Copies the groups into a new list in the order the DAL returned them.
        Dim list As New SortableBindingList(Of Groupe)
        Dim fetchedlist As GroupeList = FetchGroupList()
        For Each objGroupe As Groupe In fetchedlist
            list.Add(objGroupe)
        Next

        Return list
    End Function

    ' --------------------------------- 
    ' > Delete
    ' --------------------------------- 
#Region "Delete"
    Public Overrides Sub Delete(ByVal objSession As DALSession)

    End Sub
#End Region

    ' --------------------------------- 
    ' > Save
    ' --------------------------------- 
#Region "Save"

    Public Overloads Sub Save(ByVal objSession As DALSession, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean)
        Dim groupDAL As IGroupeDAL = CType(DALFactory.GetDAL(objSession, "Groupe"), IGroupeDAL)

        ' An Id of 0 marks a group not yet stored, so it is inserted. Any other Id updates the
        ' stored row.
        If (Id = 0 OrElse Me.Id = 0) Then ' Nouvel Objet 
            groupDAL.Inserer(Me, objProfileUserHistoUtils, verificationSecuriteEtat, verificationSecuriteTache)
        Else ' Objet existant
            groupDAL.Update(Me, objProfileUserHistoUtils, verificationSecuriteEtat, verificationSecuriteTache)
        End If
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
    End Sub
#End Region

End Class
