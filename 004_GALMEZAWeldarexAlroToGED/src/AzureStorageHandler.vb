' Reads, writes and deletes named blobs in one Azure Blob Storage container, using endpoint,
' credentials and container settings loaded through a database session. The constructor builds the
' container client from that configuration and registers itself as the shared instance. The
' Instance getter lazily builds a handler with a fresh session and link number 0. The stream
' methods all use that container client, which stays Nothing when no configuration is returned.
' ConfigIsFunctional checks any configuration on its own by listing containers.
Imports Azure.Core
Imports Azure.Identity
Imports Azure.Storage.Blobs
Imports Azure.Storage.Blobs.Models
Imports System.IO

Public Class AzureStorageHandler
    Private m_containerClient As BlobContainerClient = Nothing

    Private Shared m_instance As AzureStorageHandler = Nothing

    Public Shared Property Instance As AzureStorageHandler
        Get
            If m_instance Is Nothing Then
                ' Passing Nothing makes the constructor open its own session and use link number
                ' 0.
                m_instance = New AzureStorageHandler(Nothing, 0)
            End If
            Return m_instance
        End Get
        Set(value As AzureStorageHandler)
            m_instance = value
        End Set
    End Property

    Public Sub New(Optional ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession = Nothing, Optional ByVal linkNo As Integer = 0)
        Try
            If objSession Is Nothing Then
                objSession = GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.OpenSession()
            End If

            Dim azureConfig = GALMEZA.Weldarex.AlroTo.GED.AzureStorageConfig.GetAzureStorageConfig(objSession, linkNo)

            If (azureConfig IsNot Nothing) Then
                Dim blobServiceClient As New BlobServiceClient(New Uri(azureConfig.BlobServiceEndpoint), azureConfig.Credentials)

                m_containerClient = blobServiceClient.GetBlobContainerClient(azureConfig.Container)
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The session is disposed here even when the caller passed it in, so callers must not
            ' reuse it afterwards.
            If objSession IsNot Nothing Then
                objSession.Dispose()
            End If
        End Try

        ' Each construction replaces the shared instance, so the handler built last is the one
        ' Instance returns.
        Instance = Me

    End Sub

    Public Sub DeleteStream(ByVal fileName As String)
        Try
            Dim blobClient As BlobClient = m_containerClient.GetBlobClient(fileName)
            ' IncludeSnapshots removes the blob together with all of its snapshots in one call.
            blobClient.Delete(DeleteSnapshotsOption.IncludeSnapshots)
        Catch e As Exception
            Throw e
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only if the endpoint and credentials allow listing containers and at least one
    ''' container has a non-empty name; any exception, including a bad endpoint URI, yields False.
    ''' </summary>
    Public Shared Function ConfigIsFunctional(azureConfig As GALMEZA.Weldarex.AlroTo.GED.AzureStorageConfig) As Boolean
        Dim functional As Boolean = False
        Try
            Dim blobServiceClient As New BlobServiceClient(New Uri(azureConfig.BlobServiceEndpoint), azureConfig.Credentials)
            ' Send a request to the server to verify the connection and list containers
            Dim pageableResponse As Object = blobServiceClient.GetBlobContainers()

            ' Enumerating the pageable result is what sends the request, and the loop stops at the
            ' first named container.
            For Each blobContainerItem As Object In pageableResponse
                If Not String.IsNullOrEmpty(blobContainerItem.Name) Then
                    functional = True
                    Exit For
                End If
            Next

        Catch ex As System.Exception
            functional = False
        End Try

        Return functional
    End Function

    Public Async Function GetStream(ByVal fileName As String) As Threading.Tasks.Task(Of IO.Stream)
        Dim blobClient As BlobClient = m_containerClient.GetBlobClient(fileName)
        Dim ms As New MemoryStream()
        Await blobClient.DownloadToAsync(ms)
        ' Rewinding lets the caller read the downloaded content from the start.
        ms.Position = 0
        Return ms
    End Function

    Public Async Function UploadStream(ByVal fileName As String, ByVal fileStream As Stream) As Threading.Tasks.Task(Of Boolean)
        Try
            ' Rewinding sends the whole stream even if the caller has already read it, so the
            ' stream must be seekable.
            fileStream.Seek(0, SeekOrigin.Begin)
            Dim blobClient As BlobClient = m_containerClient.GetBlobClient(fileName)
            Dim doesBlobExist = Await blobClient.ExistsAsync()

            ' An existing blob needs overwrite set to True, because the plain upload fails when
            ' the blob already exists.
            If doesBlobExist Then
                Await blobClient.UploadAsync(fileStream, True)
            Else
                Await blobClient.UploadAsync(fileStream)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return True
    End Function
End Class
