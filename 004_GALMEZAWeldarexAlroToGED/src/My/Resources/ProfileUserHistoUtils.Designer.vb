Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ProfileUserHistoUtils
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ProfileUserHistoUtils", GetType(ProfileUserHistoUtils).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AjoutUnitAdm() As String
            Get
                Return ResourceManager.GetString("AjoutUnitAdm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BrancheLDAP() As String
            Get
                Return ResourceManager.GetString("BrancheLDAP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Commentaire() As String
            Get
                Return ResourceManager.GetString("Commentaire", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CourrielFonction() As String
            Get
                Return ResourceManager.GetString("CourrielFonction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DomainPathAD() As String
            Get
                Return ResourceManager.GetString("DomainPathAD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EstApprouve() As String
            Get
                Return ResourceManager.GetString("EstApprouve", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EstPermanent() As String
            Get
                Return ResourceManager.GetString("EstPermanent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EtatActif() As String
            Get
                Return ResourceManager.GetString("EtatActif", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EtatInactif() As String
            Get
                Return ResourceManager.GetString("EtatInactif", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EtatSemiActif() As String
            Get
                Return ResourceManager.GetString("EtatSemiActif", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExtractionArchivage() As String
            Get
                Return ResourceManager.GetString("ExtractionArchivage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FonctionAjout() As String
            Get
                Return ResourceManager.GetString("FonctionAjout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IdConfidentialite() As String
            Get
                Return ResourceManager.GetString("IdConfidentialite", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IDUniteAdministrativeFonction() As String
            Get
                Return ResourceManager.GetString("IDUniteAdministrativeFonction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InactiveDate() As String
            Get
                Return ResourceManager.GetString("InactiveDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IsSystemUser() As String
            Get
                Return ResourceManager.GetString("IsSystemUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Langue() As String
            Get
                Return ResourceManager.GetString("Langue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListeUsagerAjouter() As String
            Get
                Return ResourceManager.GetString("ListeUsagerAjouter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListeUsagerEnlever() As String
            Get
                Return ResourceManager.GetString("ListeUsagerEnlever", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuNonSelectionnee() As String
            Get
                Return ResourceManager.GetString("MenuNonSelectionnee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuSelectionnee() As String
            Get
                Return ResourceManager.GetString("MenuSelectionnee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NiveauConfidentialite() As String
            Get
                Return ResourceManager.GetString("NiveauConfidentialite", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Nom() As String
            Get
                Return ResourceManager.GetString("Nom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NomComplet() As String
            Get
                Return ResourceManager.GetString("NomComplet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoSynchroSecurGrp() As String
            Get
                Return ResourceManager.GetString("NoSynchroSecurGrp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Poste() As String
            Get
                Return ResourceManager.GetString("Poste", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Prenom() As String
            Get
                Return ResourceManager.GetString("Prenom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectionNon() As String
            Get
                Return ResourceManager.GetString("SelectionNon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectionOui() As String
            Get
                Return ResourceManager.GetString("SelectionOui", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedFolderName() As String
            Get
                Return ResourceManager.GetString("SharedFolderName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SuppressionUnitAdm() As String
            Get
                Return ResourceManager.GetString("SuppressionUnitAdm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TacheAjout() As String
            Get
                Return ResourceManager.GetString("TacheAjout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TacheExpediteurDestinateur() As String
            Get
                Return ResourceManager.GetString("TacheExpediteurDestinateur", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TacheLecture() As String
            Get
                Return ResourceManager.GetString("TacheLecture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TacheModification() As String
            Get
                Return ResourceManager.GetString("TacheModification", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TacheSuppression() As String
            Get
                Return ResourceManager.GetString("TacheSuppression", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Telephone() As String
            Get
                Return ResourceManager.GetString("Telephone", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitreFonctionModif() As String
            Get
                Return ResourceManager.GetString("TitreFonctionModif", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitreFonctionSuppression() As String
            Get
                Return ResourceManager.GetString("TitreFonctionSuppression", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitreMendataireAjout() As String
            Get
                Return ResourceManager.GetString("TitreMendataireAjout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TitreMendataireSupp() As String
            Get
                Return ResourceManager.GetString("TitreMendataireSupp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TypeOfUser() As String
            Get
                Return ResourceManager.GetString("TypeOfUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitAdmAutorisationAjout() As String
            Get
                Return ResourceManager.GetString("UnitAdmAutorisationAjout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitAdmAutorisationLecture() As String
            Get
                Return ResourceManager.GetString("UnitAdmAutorisationLecture", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitAdmAutorisationModification() As String
            Get
                Return ResourceManager.GetString("UnitAdmAutorisationModification", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitAdmAutorisationSuppression() As String
            Get
                Return ResourceManager.GetString("UnitAdmAutorisationSuppression", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitAdmDefaut() As String
            Get
                Return ResourceManager.GetString("UnitAdmDefaut", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserTypeAdministrator() As String
            Get
                Return ResourceManager.GetString("UserTypeAdministrator", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserTypeNone() As String
            Get
                Return ResourceManager.GetString("UserTypeNone", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserTypeStandard() As String
            Get
                Return ResourceManager.GetString("UserTypeStandard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserTypeViewingOnly() As String
            Get
                Return ResourceManager.GetString("UserTypeViewingOnly", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Administrateur de tous les dépôts.
        '''</summary>
        Friend Shared ReadOnly Property AdminAllRepository() As String
            Get
                Return ResourceManager.GetString("AdminAllRepository", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Connexion à AlroTo Interface Simplifiée.
        '''</summary>
        Friend Shared ReadOnly Property ConnectAlroToSimplified() As String
            Get
                Return ResourceManager.GetString("ConnectAlroToSimplified", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Autorisé.
        '''</summary>
        Friend Shared ReadOnly Property ConvAutoriser() As String
            Get
                Return ResourceManager.GetString("ConvAutoriser", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Administrateur.
        '''</summary>
        Friend Shared ReadOnly Property ConvAutoriserAdmin() As String
            Get
                Return ResourceManager.GetString("ConvAutoriserAdmin", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Mot de passe du compte Google.
        '''</summary>
        Friend Shared ReadOnly Property GoogleAccountPassword() As String
            Get
                Return ResourceManager.GetString("GoogleAccountPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Nom d&apos;usager du compte Google.
        '''</summary>
        Friend Shared ReadOnly Property GoogleAccountUserName() As String
            Get
                Return ResourceManager.GetString("GoogleAccountUserName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Mode d&apos;authentification IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPAuthenticateMode() As String
            Get
                Return ResourceManager.GetString("IMAPAuthenticateMode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Mot de passe IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPPassword() As String
            Get
                Return ResourceManager.GetString("IMAPPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Port IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPPort() As String
            Get
                Return ResourceManager.GetString("IMAPPort", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Serveur IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPServer() As String
            Get
                Return ResourceManager.GetString("IMAPServer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SSL activé pour IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPSSLEnabled() As String
            Get
                Return ResourceManager.GetString("IMAPSSLEnabled", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Nom d&apos;usager IMAP.
        '''</summary>
        Friend Shared ReadOnly Property IMAPUserName() As String
            Get
                Return ResourceManager.GetString("IMAPUserName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Lien Gmail activé.
        '''</summary>
        Friend Shared ReadOnly Property IsGMailLinkEnabled() As String
            Get
                Return ResourceManager.GetString("IsGMailLinkEnabled", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Lien Google Drive activé.
        '''</summary>
        Friend Shared ReadOnly Property IsGoogleDriveLinkEnabled() As String
            Get
                Return ResourceManager.GetString("IsGoogleDriveLinkEnabled", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Ajout d&apos;un délégué.
        '''</summary>
        Friend Shared ReadOnly Property TitreUserDelegateAjout() As String
            Get
                Return ResourceManager.GetString("TitreUserDelegateAjout", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Suppression d&apos;un délégué.
        '''</summary>
        Friend Shared ReadOnly Property TitreUserDelegateSupp() As String
            Get
                Return ResourceManager.GetString("TitreUserDelegateSupp", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Membre.
        '''</summary>
        Friend Shared ReadOnly Property UserTypeMember() As String
            Get
                Return ResourceManager.GetString("UserTypeMember", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
