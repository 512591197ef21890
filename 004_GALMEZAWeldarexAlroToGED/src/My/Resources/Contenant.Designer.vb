Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Public Class Contenant
        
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
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Contenant", GetType(Contenant).Assembly)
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
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property AdresseConservation() As String
            Get
                Return ResourceManager.GetString("AdresseConservation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Capacite() As String
            Get
                Return ResourceManager.GetString("Capacite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Confidentiel() As String
            Get
                Return ResourceManager.GetString("Confidentiel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConserverHistorique() As String
            Get
                Return ResourceManager.GetString("ConserverHistorique", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DateExtreme() As String
            Get
                Return ResourceManager.GetString("DateExtreme", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DateReelle() As String
            Get
                Return ResourceManager.GetString("DateReelle", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DateTransfert() As String
            Get
                Return ResourceManager.GetString("DateTransfert", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Depot() As String
            Get
                Return ResourceManager.GetString("Depot", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Disposition() As String
            Get
                Return ResourceManager.GetString("Disposition", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DispositionPrevue() As String
            Get
                Return ResourceManager.GetString("DispositionPrevue", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EspaceDispo() As String
            Get
                Return ResourceManager.GetString("EspaceDispo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Etat() As String
            Get
                Return ResourceManager.GetString("Etat", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Expediteur() As String
            Get
                Return ResourceManager.GetString("Expediteur", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblDetaille() As String
            Get
                Return ResourceManager.GetString("lblDetaille", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblDetruit() As String
            Get
                Return ResourceManager.GetString("lblDetruit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblEnEntrepot() As String
            Get
                Return ResourceManager.GetString("lblEnEntrepot", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblEnEntrepotExterne() As String
            Get
                Return ResourceManager.GetString("lblEnEntrepotExterne", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblEnTransit() As String
            Get
                Return ResourceManager.GetString("lblEnTransit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblInactif() As String
            Get
                Return ResourceManager.GetString("lblInactif", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblSemiActif() As String
            Get
                Return ResourceManager.GetString("lblSemiActif", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property lblSommaire() As String
            Get
                Return ResourceManager.GetString("lblSommaire", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NbContenu() As String
            Get
                Return ResourceManager.GetString("NbContenu", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoContenant() As String
            Get
                Return ResourceManager.GetString("NoContenant", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Non() As String
            Get
                Return ResourceManager.GetString("Non", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Oui() As String
            Get
                Return ResourceManager.GetString("Oui", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SerieContenant() As String
            Get
                Return ResourceManager.GetString("SerieContenant", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Statut() As String
            Get
                Return ResourceManager.GetString("Statut", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TypeContenant() As String
            Get
                Return ResourceManager.GetString("TypeContenant", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TypeContenu() As String
            Get
                Return ResourceManager.GetString("TypeContenu", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
