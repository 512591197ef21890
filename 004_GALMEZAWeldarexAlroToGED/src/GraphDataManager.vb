' Loads a user's stored encrypted token through the GED data layer, builds a Graph client from it,
' refreshes the client when its token has expired and saves the re-encrypted token back. The drive
' methods take that client and pick between OneDrive-folder calls and drive-plus-item calls by
' flag. Token reads and writes each open their own DAL session and dispose it in Finally.
' GraphTokenProvider hands one fixed access token to Kiota-based requests.
Imports System
Imports Microsoft.Graph
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Net.Http
Imports Microsoft.Kiota.Abstractions.Authentication


Public Class GraphDataManager

    ''' <summary>
    ''' Returns Nothing when no token is stored for the user. A refresh that does not return Ok
    ''' throws with the result code in the message. A successful refresh is encrypted and saved
    ''' under the same token Id, so the existing record is written rather than a second one added.
    ''' </summary>
    Public Function GetUserGraphClient(userName As String) As GraphAPIClient


        Dim _UserToken As Object = GetUserToken(userName)
        Dim _GraphClient As GraphAPIClient = Nothing

        If _UserToken Is Nothing = False Then
            Dim AccessTokenStr = CryptoUtils.DecryptTripleDES(_UserToken.Token)


            _GraphClient = New GraphAPIClient(AccessTokenStr)

            If _GraphClient.TokenExpired = True Then

                Dim _RefreshResult = _GraphClient.RequestRefreshToken()
                If _RefreshResult <> GraphAPIClient.GraphUrResults.Ok Then
                    Throw New Exception("Code :" & _RefreshResult)
                Else
                    SaveUserToken(CryptoUtils.EncryptTripleDES(_GraphClient.TokenString), _UserToken.Id, userName)
                End If


            End If

        End If

        Return _GraphClient
    End Function


    ''' <summary>
    ''' Finds the user by name through the "MembershipProvider" DAL and returns Nothing if there is
    ''' no match. The Catch only rethrows, so errors reach the caller while Finally still disposes
    ''' the session.
    ''' </summary>
    Public Function GetUserToken(userName As String) As UserToken

        Dim _Result As UserToken = Nothing

        Dim session As DALSession = Nothing
        Try
            session = GEDEntite.DALFactory.OpenSession
            Dim _UserData = DirectCast(GEDEntite.DALFactory.GetDAL(session, "MembershipProvider"), IMembershipProviderDAL).GetUser(userName)

            If _UserData Is Nothing = False Then
                _Result = UserToken.GetUserToken(_UserData.Id, session)

            End If


        Catch ex As Exception
            Throw
        Finally
            If session Is Nothing = False Then session.Dispose()
        End Try

        Return _Result


    End Function

    ''' <summary>
    ''' Does nothing when userName matches no user; idToken selects the stored record that receives
    ''' the new token string.
    ''' </summary>
    Public Sub SaveUserToken(jsonTokenString As String, idToken As Long, userName As String)

        Dim session As DALSession = Nothing
        Try
            session = GEDEntite.DALFactory.OpenSession
            Dim _UserData = DirectCast(GEDEntite.DALFactory.GetDAL(session, "MembershipProvider"), IMembershipProviderDAL).GetUser(userName)

            If _UserData Is Nothing = False Then

                Dim _Token As New UserToken(idToken, _UserData.Id, jsonTokenString)
                _Token.Save(session)

            End If


        Catch ex As Exception
            Throw
        Finally
            If session Is Nothing = False Then session.Dispose()
        End Try



    End Sub

    ''' <summary>
    ''' isOneDriveFolder is checked first and then uses only folderId. Otherwise, isDriveItem False
    ''' lists the drive's documents by driveId, and True lists folderId's children in driveId. For
    ''' example, isOneDriveFolder=False with isDriveItem=True calls DisplayFolderChildrens(driveId,
    ''' folderId).
    ''' </summary>
    Public Async Function GetDriveItemChilds(isDriveItem As Boolean, graphClient As GraphAPIClient, driveId As String, folderId As String, Optional isOneDriveFolder As Boolean = False) As Task(Of Microsoft.Graph.Models.DriveItemCollectionResponse)


        Dim _RawResult As Object = Nothing

        If graphClient Is Nothing = False Then
            If isOneDriveFolder = True Then
                _RawResult = Await graphClient.DisplayDriveFolderChilds(folderId)
            Else
                If isDriveItem = False Then
                    _RawResult = Await graphClient.DisplayDriveDocuments(driveId)
                Else
                    _RawResult = Await graphClient.DisplayFolderChildrens(driveId, folderId)
                End If
            End If

        End If

        Return _RawResult
    End Function


    ''' <summary>
    ''' With isOneDriveFolder True, driveId is ignored and only itemID is sent.
    ''' </summary>
    Public Async Function GetDriveItem(graphClient As GraphAPIClient, driveId As String, itemID As String, isOneDriveFolder As Boolean) As Task(Of Microsoft.Graph.Models.DriveItem)


        Dim _RawResult As Object = Nothing

        If graphClient Is Nothing = False Then
            If isOneDriveFolder = True Then
                _RawResult = Await graphClient.GetOneDriveItem(itemID)
            Else
                _RawResult = Await graphClient.GetDriveItem(driveId, itemID)
            End If


        End If

        Return _RawResult
    End Function

    Public Async Function GetDriveItemStream(graphClient As GraphAPIClient, driveId As String, itemID As String, isOneDriveFolder As Boolean) As Task(Of System.IO.Stream)


        Dim _RawResult As System.IO.Stream = Nothing

        If graphClient Is Nothing = False Then
            If isOneDriveFolder = True Then
                _RawResult = Await graphClient.GetOneDriveItemStream(itemID)
            Else
                _RawResult = Await graphClient.GetItemStream(driveId, itemID)
            End If
        End If

        ' Copies the Graph stream into memory and disposes the source. Position is then reset to
        ' 0, because the copy leaves it at the end and a caller would otherwise read nothing.
        Dim _streamResult As New System.IO.MemoryStream
        Using _RawResult
            Await _RawResult.CopyToAsync(_streamResult)
        End Using
        _streamResult.Position = 0

        Return _streamResult
    End Function


    ''' <summary>
    ''' Returns False when graphClient is Nothing or an AggregateException is raised. Any other
    ''' exception type propagates to the caller.
    ''' </summary>
    Public Async Function DeleteDriveItem(graphClient As GraphAPIClient, driveId As String, itemID As String, isOneDriveFolder As Boolean) As Task(Of Boolean)


        Dim _Result As Object = False

        If graphClient Is Nothing = False Then
            Try

                If isOneDriveFolder = True Then
                    Await graphClient.DeleteOneDriveItem(itemID)
                Else
                    Await graphClient.DeleteDriveItem(driveId, itemID)
                End If

                _Result = True

            Catch es As AggregateException

                _Result = False
            End Try


        End If

        Return _Result
    End Function

End Class


''' <summary>
''' Returns the token given at construction for every request, whatever the uri or context.
''' </summary>
Public Class GraphTokenProvider
    Implements IAccessTokenProvider

    Private ReadOnly _accessToken As String

    Public Sub New(accessToken As String)
        _accessToken = accessToken
    End Sub

    Public Function GetAuthorizationTokenAsync(uri As Uri, Optional additionalAuthenticationContext As Dictionary(Of String, Object) = Nothing, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Task(Of String) Implements IAccessTokenProvider.GetAuthorizationTokenAsync
        ' Return the access token
        Return System.Threading.Tasks.Task.FromResult(_accessToken)
    End Function

    Public ReadOnly Property AllowedHostsValidator As AllowedHostsValidator Implements IAccessTokenProvider.AllowedHostsValidator
        Get
            ' Allow all hosts
            Return New AllowedHostsValidator(Nothing)
        End Get
    End Property
End Class
