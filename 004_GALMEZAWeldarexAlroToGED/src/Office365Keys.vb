' Keeps Office 365 access keys as one JSON string. ClientID, ClientSecret and RedirectUri are
' read-only views: on every read, each parses that string with JavaScriptSerializer into a
' Dictionary(Of String, String) and returns one entry. When the JSON is null or empty, they return
' an empty string instead. GetOffice365Keys loads the record without an id, Save inserts when ID
' is 0 and updates otherwise, and Delete removes by ID, all through the IOffice365KeysDAL resolved
' from the session.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Classe objet qui définit les clé pour accéder à Office365
''' </summary>
Public Class Office365Keys
    Inherits GEDEntite
    Implements IDisposable


#Region "Variables"

    Private m_id As Long
    ''' <summary>
    ''' Single source for ClientID, ClientSecret and RedirectUri; setting JsonValue changes all
    ''' three on their next read.
    ''' </summary>
    Private m_jsonValue As String

#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Retourne ou assigne la clé primaire.
    ''' </summary>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property


    ''' <summary>
    ''' Deserializes the whole JSON on every read; a JSON object lacking the ClientID key makes Item
    ''' throw KeyNotFoundException.
    ''' </summary>
    Public ReadOnly Property ClientID() As String
        Get
            If Not String.IsNullOrEmpty(Me.m_jsonValue) Then

                Dim jsonSerial As New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim item = jsonSerial.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)

                Return item.Item("ClientID")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ClientSecret() As String
        Get
            If Not String.IsNullOrEmpty(Me.m_jsonValue) Then

                Dim jsonSerial As New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim item = jsonSerial.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)

                Return item.Item("ClientSecret")
            Else
                Return String.Empty
            End If

        End Get
    End Property

    Public ReadOnly Property RedirectUri() As String
        Get
            If Not String.IsNullOrEmpty(Me.m_jsonValue) Then

                Dim jsonSerial As New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim item = jsonSerial.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)

                Return item.Item("RedirectUri")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Property JsonValue() As String
        Get
            Return m_jsonValue
        End Get
        Set(ByVal value As String)
            m_jsonValue = value
        End Set
    End Property

#End Region

    Private Shared Function GetOffice365KeysDAL(ByVal session As DALSession) As IOffice365KeysDAL
        Return CType(DALFactory.GetDAL(session, "office365keys"), IOffice365KeysDAL)
    End Function

    ''' <summary>
    ''' Takes no id, so which record comes back is decided by the DAL.
    ''' </summary>
    Public Shared Function GetOffice365Keys(ByVal session As DALSession) As Office365Keys
        Return GetOffice365KeysDAL(session).FetchOffice365Keys()
    End Function

    Public Overrides Sub Save(ObjSession As DALSession)
        Dim dal As IOffice365KeysDAL = GetOffice365KeysDAL(ObjSession)
        ' ID 0 inserts a new record; otherwise the existing one is updated.
        If ID = 0 Then
            dal.SaveOffice365Keys(Me)
        Else
            dal.UpdatOffice365Keys(Me)
        End If
    End Sub

    Public Overrides Sub Delete(ObjSession As DALSession)
        GetOffice365KeysDAL(ObjSession).DeleteOffice365Keys(Me.ID)
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
