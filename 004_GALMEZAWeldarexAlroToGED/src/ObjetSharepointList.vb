' Turns each SharePoint object's validation code string into readable error messages.
' getListeMessageValidation walks the supplied ObjetSharepointList and splits each object's
' ValidationMessage on semicolons. It builds one MessageValidationSharePoint per code, taking the
' ID and title from the object and the text from the ObjetSharePoint resources. The messages go
' into a MessageValidationSharePointList. An object whose ValidationMessage is exactly "1"
' contributes nothing.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class ObjetSharepointList
    Inherits List(Of ObjetSharePoint)

End Class
''' <summary>
''' ObjetMessageValidationSharePoint regroupe les informations des erreurs possibles de la liste de documents.
''' </summary>
Public Class MessageValidationSharePoint

    'CONSTRUCTEURS=========================================================================================================================

    Sub New(id As String, titre As String, message As String)
        m_id = id
        m_titre = titre
        m_message = message
    End Sub

    ''' <summary>
    ''' Leaves ID, Titre and Message as Nothing; getListeMessageValidation uses this constructor and
    ''' fills the fields through the properties.
    ''' </summary>
    Sub New()
        'Do Nothing
    End Sub

    'PROPRIÉTÉS===========================================================================================================================

    Public Property ID() As String
        Get
            Return m_id
        End Get
        Set(ByVal Value As String)
            m_id = Value
        End Set
    End Property
    Private m_id As String

    Public Property Titre() As String
        Get
            Return m_titre
        End Get
        Set(ByVal Value As String)
            m_titre = Value
        End Set
    End Property
    Private m_titre As String

    Public Property Message() As String
        Get
            Return m_message
        End Get
        Set(ByVal Value As String)
            m_message = Value
        End Set
    End Property
    Private m_message As String

    'METHODES=============================================================================================================================
    ''' <summary>
    ''' Retourne la liste des objets invalides
    ''' </summary>
    Public Function getListeMessageValidation(lstObjetsSharepoint As ObjetSharepointList) As MessageValidationSharePointList

        ' Starts empty and is returned as is when every object carries "1".
        Dim lstMessage As New MessageValidationSharePointList
        ' GetString on this manager looks up the key for the current UI culture.
        Dim WS = My.Resources.ObjetSharePoint.ResourceManager

        For Each OBJET_INVALIDE In lstObjetsSharepoint
            ' Any value other than "1" is read as a list of error codes.
            If OBJET_INVALIDE.ValidationMessage <> "1" Then
                'Il y a un message d'erreur recevable pour cet objet.
                Dim lstMessageErreur = OBJET_INVALIDE.ValidationMessage.Replace(" ", "").Split(CChar(";"))
                For Each codeErreur In lstMessageErreur
                    Dim messageErreur = New MessageValidationSharePoint
                    ' Every message from one object gets that object's UniqueID, so several
                    ' entries can share an ID.
                    messageErreur.ID = OBJET_INVALIDE.UniqueID
                    Dim titre As String = OBJET_INVALIDE.Titre
                    ' The "&nbsp;" entity is removed so the title shows as plain text in the
                    ' message list.
                    titre = titre.Replace("&nbsp;", String.Empty)
                    messageErreur.Titre = titre
                    ' Codes 2 to 19 map to the resource keys "CodeErreur" followed by the same
                    ' number; the match is an exact string comparison, so "02" matches no branch.
                    If codeErreur = "2" Then
                        messageErreur.Message = WS.GetString("CodeErreur2")
                    ElseIf codeErreur = "3" Then
                        messageErreur.Message = WS.GetString("CodeErreur3")
                    ElseIf codeErreur = "4" Then
                        messageErreur.Message = WS.GetString("CodeErreur4")
                    ElseIf codeErreur = "5" Then
                        messageErreur.Message = WS.GetString("CodeErreur5")
                    ElseIf codeErreur = "6" Then
                        messageErreur.Message = WS.GetString("CodeErreur6")
                    ElseIf codeErreur = "7" Then
                        messageErreur.Message = WS.GetString("CodeErreur7")
                    ElseIf codeErreur = "8" Then
                        messageErreur.Message = WS.GetString("CodeErreur8")
                    ElseIf codeErreur = "9" Then
                        messageErreur.Message = WS.GetString("CodeErreur9")
                    ElseIf codeErreur = "10" Then
                        messageErreur.Message = WS.GetString("CodeErreur10")
                    ElseIf codeErreur = "11" Then
                        messageErreur.Message = WS.GetString("CodeErreur11")
                    ElseIf codeErreur = "12" Then
                        messageErreur.Message = WS.GetString("CodeErreur12")
                    ElseIf codeErreur = "13" Then
                        messageErreur.Message = WS.GetString("CodeErreur13")
                    ElseIf codeErreur = "14" Then
                        messageErreur.Message = WS.GetString("CodeErreur14")
                    ElseIf codeErreur = "15" Then
                        messageErreur.Message = WS.GetString("CodeErreur15")
                    ElseIf codeErreur = "16" Then
                        messageErreur.Message = WS.GetString("CodeErreur16")
                    ElseIf codeErreur = "17" Then
                        messageErreur.Message = WS.GetString("CodeErreur17")
                    ElseIf codeErreur = "18" Then
                        messageErreur.Message = WS.GetString("CodeErreur18")
                    ElseIf codeErreur = "19" Then
                        messageErreur.Message = WS.GetString("CodeErreur19")
                    End If
                    ' The message is added even when no branch matched; in that case its Message
                    ' is still Nothing.
                    lstMessage.Add(messageErreur)
                Next

            End If
        Next

        ' Messages follow the order of the objects and then the order of the codes within each
        ' string.
        Return lstMessage

    End Function

End Class
''' <summary>
''' This is the collection type that getListeMessageValidation fills and returns.
''' </summary>
Public Class MessageValidationSharePointList
    Inherits SortableBindingList(Of MessageValidationSharePoint)

End Class
