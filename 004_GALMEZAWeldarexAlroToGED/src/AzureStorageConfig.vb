' Holds Azure Storage settings kept as a TripleDES-encrypted JSON string in the configuration
' table under one group and key. GetAzureStorageConfig decrypts that value into JsonValue, and
' Save encrypts JsonValue back. Container, Credentials and BlobServiceEndpoint each parse the JSON
' on first read and then cache their result. A container name found through ContainerLink for a
' positive link number is stored first, so it takes precedence over the one in the JSON.
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class AzureStorageConfig

    Private m_jsonValue As String
    Private Const CONFIG_GROUPE As String = "Configuration"
    Private Const CONFIG_CLE As String = "Azure Storage"

    Public Shared Function GetAzureStorageConfig(session As DALSession, Optional linkNo As Integer = 0) As AzureStorageConfig
        Dim azureConfig As AzureStorageConfig = Nothing
        Dim jsonValue As String = Commun.CryptoUtils.DecryptTripleDES(Commun.Config.ObtenirValeurParGroupeCle(CONFIG_GROUPE, CONFIG_CLE, session))
        ' An empty decrypted value gives Nothing instead of an instance, so callers must check the
        ' result before reading its properties.
        If Not String.IsNullOrEmpty(jsonValue) Then
            azureConfig = New AzureStorageConfig With {.JsonValue = jsonValue}
            If linkNo > 0 Then
                azureConfig.m_container = ContainerLink.FetchContainerLinkNameWithLinkNo(session, linkNo)
            End If
        End If
        Return azureConfig
    End Function
    Private m_container As String = String.Empty
    Public ReadOnly Property Container As String
        Get
            ' A name already cached, including one set from a link number, is returned as is. Only
            ' an empty cache falls back to the JSON Container key, and the dictionary indexer
            ' throws KeyNotFoundException if that key is absent.
            If Not String.IsNullOrEmpty(m_container) Then
                Return m_container
            Else
                If Not String.IsNullOrEmpty(m_jsonValue) Then
                    Dim serialiseur As New System.Web.Script.Serialization.JavaScriptSerializer()
                    Dim json As Object = serialiseur.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)
                    m_container = json("Container")
                End If
                Return m_container
            End If

        End Get
    End Property

    Public Property JsonValue As String
        Get
            Return m_jsonValue
        End Get
        Set(value As String)
            m_jsonValue = value
        End Set
    End Property

    Private m_credentials As Azure.Identity.ClientSecretCredential = Nothing
    Public ReadOnly Property Credentials As Azure.Identity.ClientSecretCredential
        Get
            ' The credential is created once from TenantId, ClientId and ClientSecret and then
            ' reused. Changing JsonValue afterwards rebuilds neither it nor the other cached
            ' values.
            If m_credentials Is Nothing Then
                If Not String.IsNullOrEmpty(m_jsonValue) Then
                    Dim serialiseur As New System.Web.Script.Serialization.JavaScriptSerializer()
                    Dim json As Object = serialiseur.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)
                    m_credentials = New Azure.Identity.ClientSecretCredential(json("TenantId"), json("ClientId"), json("ClientSecret"))
                End If
            End If
            Return m_credentials
        End Get
    End Property

    Private m_blobServiceEndpoint As String = String.Empty
    Public ReadOnly Property BlobServiceEndpoint As String
        Get
            If Not String.IsNullOrEmpty(m_blobServiceEndpoint) Then
                Return m_blobServiceEndpoint
            Else
                If Not String.IsNullOrEmpty(m_jsonValue) Then
                    Dim serialiseur As New System.Web.Script.Serialization.JavaScriptSerializer()
                    Dim json As Object = serialiseur.Deserialize(Of Dictionary(Of String, String))(m_jsonValue)
                    m_blobServiceEndpoint = json("BlobServiceEndpoint")
                End If
                Return m_blobServiceEndpoint
            End If

        End Get
    End Property

    Public Sub Save(objSession As DALSession)
        Dim existingRow = Commun.Config.ObtenirValeurParGroupeCle(CONFIG_GROUPE, CONFIG_CLE, objSession)
        ' Whether a row already exists is judged by its decrypted value being non-empty. A stored
        ' value that decrypts to empty leads to an insert instead of an update.
        If Not String.IsNullOrEmpty(Commun.CryptoUtils.DecryptTripleDES(existingRow)) Then
            Commun.Config.MettreAJourGroupeCle(CONFIG_GROUPE, CONFIG_CLE, Commun.CryptoUtils.EncryptTripleDES(Me.JsonValue), objSession)
        Else
            Commun.Config.InsererGroupeCle(CONFIG_GROUPE, CONFIG_CLE, Commun.CryptoUtils.EncryptTripleDES(Me.JsonValue), objSession)
        End If
    End Sub

End Class
