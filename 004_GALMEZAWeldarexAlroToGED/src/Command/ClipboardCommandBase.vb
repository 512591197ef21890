' Abstract base that stores the parameters shared by clipboard commands (copy, paste, move): the
' ID of the object to handle, the destination folder ID, the user name, whether to keep the
' classification, and a database session. The constructor assigns all of them at once, and derived
' commands read or replace them through protected properties. The session is supplied by the
' caller and is never opened, committed or disposed here, so its lifetime and any transaction
' around it belong to the caller.
Imports System
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Namespace Command
	''' <summary>
	''' Commande de base permettant de créer des commandes de gestion du presse-papier (clipboard) de l'application AlroTo (coller,copier,déplacer)
	''' </summary>
    Public MustInherit Class ClipboardCommandBase
        Inherits AbstractCommand
#Region "Attributs"
		''' <summary>
		''' A per-instance prefix for error messages that derived commands can reuse or overwrite.
		''' </summary>
		Protected MESSAGEERREUR As String = "L'erreur suivante s'est produite à l'exécution de la commande "
		Private mObjectID As Long
        Private mSession As DALSession
        Private mDossierDestinationID As Long
        Private mUsager As String
        Private mConserverClassification As Boolean
#End Region
#Region "Constructeurs"
        ''' <summary>
        ''' Takes the session as given, so several commands built with the same session work within
        ''' it.
        ''' </summary>
        Protected Sub New(ByVal documentID As Long, ByVal dossierDestinationID As Long,
            ByVal usager As String, ByVal ConserverClassification As Boolean,
            ByVal objSession As DALSession)
            mObjectID = documentID
            mDossierDestinationID = dossierDestinationID
            mUsager = usager
            mConserverClassification = ConserverClassification
            mSession = objSession
        End Sub
#End Region
#Region "Propriétés"
        Protected Property ObjectID() As Long
            Get
                Return mObjectID
            End Get
            Set(ByVal Value As Long)
                mObjectID = Value
            End Set
        End Property

        Protected Property Session() As DALSession
            Get
                Return mSession
            End Get
            Set(ByVal value As DALSession)
                mSession = value
            End Set
        End Property

        Protected Property DossierDestinationID() As Long
            Get
                Return mDossierDestinationID
            End Get
            Set(ByVal Value As Long)
                mDossierDestinationID = Value
            End Set
        End Property
        Protected Property Usager() As String
            Get
                Return mUsager
            End Get
            Set(ByVal Value As String)
                mUsager = Value
            End Set
        End Property
        Protected Property ConserverClassification() As Boolean
            Get
                Return mConserverClassification
            End Get
            Set(ByVal value As Boolean)
                mConserverClassification = value
            End Set
        End Property

#End Region
    End Class
End Namespace
