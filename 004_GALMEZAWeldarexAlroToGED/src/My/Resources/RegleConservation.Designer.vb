Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class RegleConservation
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RegleConservation", GetType(RegleConservation).Assembly)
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
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Appliquer les paramètres de calcul des dates.
        '''</summary>
        Friend Shared ReadOnly Property ApplyParamRulerCalculateDates() As String
            Get
                Return ResourceManager.GetString("ApplyParamRulerCalculateDates", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Banque de données.
        '''</summary>
        Friend Shared ReadOnly Property BanqueDonnee() As String
            Get
                Return ResourceManager.GetString("BanqueDonnee", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Code.
        '''</summary>
        Friend Shared ReadOnly Property Code() As String
            Get
                Return ResourceManager.GetString("Code", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Le code de la règle est obligatoire..
        '''</summary>
        Friend Shared ReadOnly Property CodeObligatoire() As String
            Get
                Return ResourceManager.GetString("CodeObligatoire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Code du recueil.
        '''</summary>
        Friend Shared ReadOnly Property CollectionCode() As String
            Get
                Return ResourceManager.GetString("CollectionCode", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Confidentiel.
        '''</summary>
        Friend Shared ReadOnly Property Confidential() As String
            Get
                Return ResourceManager.GetString("Confidential", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date d&apos;approbation.
        '''</summary>
        Friend Shared ReadOnly Property DateApprobation() As String
            Get
                Return ResourceManager.GetString("DateApprobation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai actif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property DelaiActifPrimaire() As String
            Get
                Return ResourceManager.GetString("DelaiActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai actif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai actif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property DelaiActifSecondaire() As String
            Get
                Return ResourceManager.GetString("DelaiActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai actif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai inactif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property DelaiInactifPrimaire() As String
            Get
                Return ResourceManager.GetString("DelaiInactifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai inactif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiInactifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiInactifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai inactif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property DelaiInactifSecondaire() As String
            Get
                Return ResourceManager.GetString("DelaiInactifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai inactif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiInactifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiInactifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai semi-actif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property DelaiSemiActifPrimaire() As String
            Get
                Return ResourceManager.GetString("DelaiSemiActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai semi-actif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiSemiActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiSemiActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai semi-actif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property DelaiSemiActifSecondaire() As String
            Get
                Return ResourceManager.GetString("DelaiSemiActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Délai semi-actif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property DelaiSemiActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("DelaiSemiActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Descripteur.
        '''</summary>
        Friend Shared ReadOnly Property Descripteur() As String
            Get
                Return ResourceManager.GetString("Descripteur", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Détenteur de l&apos;exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property DetenteurPrincipal() As String
            Get
                Return ResourceManager.GetString("DetenteurPrincipal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Essentiel.
        '''</summary>
        Friend Shared ReadOnly Property Essential() As String
            Get
                Return ResourceManager.GetString("Essential", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à FLR.
        '''</summary>
        Friend Shared ReadOnly Property FLR() As String
            Get
                Return ResourceManager.GetString("FLR", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Date d&apos;inactivation.
        '''</summary>
        Friend Shared ReadOnly Property InactiveDate() As String
            Get
                Return ResourceManager.GetString("InactiveDate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à N/A.
        '''</summary>
        Friend Shared ReadOnly Property NA() As String
            Get
                Return ResourceManager.GetString("NA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numéro d&apos;annexe.
        '''</summary>
        Friend Shared ReadOnly Property NoAnnexe() As String
            Get
                Return ResourceManager.GetString("NoAnnexe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Non.
        '''</summary>
        Friend Shared ReadOnly Property Non() As String
            Get
                Return ResourceManager.GetString("Non", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numéro du calendrier.
        '''</summary>
        Friend Shared ReadOnly Property NumeroCalendrier() As String
            Get
                Return ResourceManager.GetString("NumeroCalendrier", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Numéro de la règle du recueil.
        '''</summary>
        Friend Shared ReadOnly Property NumRuleCollection() As String
            Get
                Return ResourceManager.GetString("NumRuleCollection", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Oui.
        '''</summary>
        Friend Shared ReadOnly Property Oui() As String
            Get
                Return ResourceManager.GetString("Oui", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Recueil manuel.
        '''</summary>
        Friend Shared ReadOnly Property RecueilManuel() As String
            Get
                Return ResourceManager.GetString("RecueilManuel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque.
        '''</summary>
        Friend Shared ReadOnly Property Remarque() As String
            Get
                Return ResourceManager.GetString("Remarque", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque active, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueActifPrimaire() As String
            Get
                Return ResourceManager.GetString("RemarqueActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque active, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque active, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueActifSecondaire() As String
            Get
                Return ResourceManager.GetString("RemarqueActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque active, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque générale.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueGenerale() As String
            Get
                Return ResourceManager.GetString("RemarqueGenerale", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque inactive, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueInactifPrimaire() As String
            Get
                Return ResourceManager.GetString("RemarqueInactifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque inactive, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueInactifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueInactifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque inactive, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueInactifSecondaire() As String
            Get
                Return ResourceManager.GetString("RemarqueInactifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque inactive, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueInactifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueInactifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque semi-active, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueSemiActifPrimaire() As String
            Get
                Return ResourceManager.GetString("RemarqueSemiActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque semi-active, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueSemiActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueSemiActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque semi-active, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueSemiActifSecondaire() As String
            Get
                Return ResourceManager.GetString("RemarqueSemiActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Remarque semi-active, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property RemarqueSemiActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("RemarqueSemiActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support actif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property SupportActifPrimaire() As String
            Get
                Return ResourceManager.GetString("SupportActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support actif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support actif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property SupportActifSecondaire() As String
            Get
                Return ResourceManager.GetString("SupportActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support actif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support inactif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property SupportInactifPrimaire() As String
            Get
                Return ResourceManager.GetString("SupportInactifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support inactif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportInactifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportInactifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support inactif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property SupportInactifSecondaire() As String
            Get
                Return ResourceManager.GetString("SupportInactifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support inactif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportInactifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportInactifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support semi-actif, exemplaire principal.
        '''</summary>
        Friend Shared ReadOnly Property SupportSemiActifPrimaire() As String
            Get
                Return ResourceManager.GetString("SupportSemiActifPrimaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support semi-actif, exemplaire principal numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportSemiActifPrimaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportSemiActifPrimaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support semi-actif, exemplaire secondaire.
        '''</summary>
        Friend Shared ReadOnly Property SupportSemiActifSecondaire() As String
            Get
                Return ResourceManager.GetString("SupportSemiActifSecondaire", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Support semi-actif, exemplaire secondaire numérique.
        '''</summary>
        Friend Shared ReadOnly Property SupportSemiActifSecondaireNumerique() As String
            Get
                Return ResourceManager.GetString("SupportSemiActifSecondaireNumerique", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Système d&apos;information.
        '''</summary>
        Friend Shared ReadOnly Property SystemeInfo() As String
            Get
                Return ResourceManager.GetString("SystemeInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Titre.
        '''</summary>
        Friend Shared ReadOnly Property Titre() As String
            Get
                Return ResourceManager.GetString("Titre", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Titre du recueil.
        '''</summary>
        Friend Shared ReadOnly Property TitreRecueil() As String
            Get
                Return ResourceManager.GetString("TitreRecueil", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Type de document.
        '''</summary>
        Friend Shared ReadOnly Property TypeDocument() As String
            Get
                Return ResourceManager.GetString("TypeDocument", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
