' Wraps the Microsoft identity platform token endpoint and a Microsoft Graph SDK client for one
' signed-in user or application. The constructor reads the client ID, client secret and redirect
' URI through a DAL session, reads scope and certificate path from app settings, and can restore
' an earlier token from a JSON string. The login-string methods build authorize URLs, and each
' Request*Token method posts a form body through RequestToken. RequestToken stores the access
' token, refresh token and expiry, and publishes them as the JSON exposed by TokenString. The lazy
' GraphClient property turns the current access token into a GraphServiceClient that every user,
' group, site and drive method below goes through.
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text
Imports System.IO.Stream
Imports Microsoft.Graph
Imports System.Configuration
Imports Microsoft.Kiota.Abstractions
Imports Microsoft.Graph.Models
Imports Microsoft.Kiota.Abstractions.Authentication
Imports System.Threading.Tasks
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System
Public Class GraphAPIClient
    ''' <summary>
    ''' Most values equal the HTTP status they are mapped from in GetResultFromStatus;
    ''' TokenParseError flags an unreadable 200 response and UknownStatus covers every unmapped
    ''' code.
    ''' </summary>
    Public Enum GraphUrResults
        Ok = 200
        TokenParseError = -5
        BadRequestFormat = 400
        AuthorizationError = 401
        Forbidden = 403
        NotFound = 404
        RateLimitError = 429
        ServerError = 500
        UknownStatus = 700
    End Enum
    ''' <summary>
    ''' Expiry defaults to DateTime.MinValue, so a token built without data already counts as
    ''' expired.
    ''' </summary>
    Friend Class Token
        Public Property AccessToken As String = ""
        Public Property RefreshToken As String = ""
        Public Property Expiry As DateTime = DateTime.MinValue


        ''' <summary>
        ''' Compares against local time, the same clock RequestToken uses to set Expiry.
        ''' </summary>
        Friend Function IsExpired() As Boolean
            Return Expiry < Date.Now
        End Function
    End Class
    Private m_clientID As String = String.Empty
    Private m_clientSecret As String = String.Empty
    Private m_redirect_uri As String = String.Empty
    Private m_scope As String = String.Empty
    ''' <summary>
    ''' Set when CertificatePath is non-empty; it switches RequestAccessToken to a
    ''' client_credentials grant with a signed assertion and stops refresh tokens from being read.
    ''' </summary>
    Private m_useCertificate As Boolean = False
    Private m_certPath As String = String.Empty
    Private m_userToken As Token
    ''' <summary>
    ''' JSON of the last successful token response plus a dateExpiration entry, which is the shape
    ''' the constructor accepts back; stays Nothing until RequestToken succeeds.
    ''' </summary>
    Private m_tokenString As String
    Private m_graphClient As GraphServiceClient

    Private ReadOnly Property GraphClient As GraphServiceClient
        Get
            If m_graphClient Is Nothing Then
                ' Built on first use from the access token held at that moment; RequestToken
                ' clears it so that the next use picks up a newly obtained token.
                Dim provider = New BaseBearerTokenAuthenticationProvider(New GraphTokenProvider(m_userToken.AccessToken))
                Dim httpClient = GraphClientFactory.Create(provider)
                m_graphClient = New GraphServiceClient(httpClient)
            End If
            Return m_graphClient
        End Get
    End Property
    ''' <summary>
    ''' Any failure while loading the keys, including a missing record, is rethrown as a new
    ''' Exception that carries only the message.
    ''' </summary>
    Public Sub New(tokenString As String)
        ' Récupération des données de connexion
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim localSess As Commun.DAL.DALSession = Nothing

        Try
            localSess = DALFactory.OpenSession()
            Dim keys365 = Office365Keys.GetOffice365Keys(localSess)

            If keys365 IsNot Nothing Then
                m_clientID = keys365.ClientID
                m_clientSecret = keys365.ClientSecret
                m_redirect_uri = keys365.RedirectUri
            Else
                Throw New Exception("Missing config")
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The session is disposed whether or not the keys were found.
            If localSess IsNot Nothing Then
                localSess.Dispose()
            End If
        End Try

        m_scope = ConfigurationManager.AppSettings("Scope365")
        m_certPath = ConfigurationManager.AppSettings("CertificatePath")
        m_useCertificate = Not String.IsNullOrEmpty(m_certPath)

        ' Création du token
        m_userToken = New Token()

        ' The string must be a JSON object with access_token and dateExpiration, as produced by
        ' RequestToken; a missing key throws KeyNotFoundException out of the constructor.
        If Not String.IsNullOrEmpty(tokenString) Then
            ' Récupération des données du token reçu
            Dim js As New JavaScriptSerializer
            Dim dicToken = CType(js.DeserializeObject(tokenString), Dictionary(Of String, Object))

            m_userToken.AccessToken = Convert.ToString(dicToken("access_token"))

            ' A missing refresh_token is swallowed and leaves the empty default; in certificate
            ' mode it is never read.
            If Not m_useCertificate Then
                Try
                    m_userToken.RefreshToken = Convert.ToString(dicToken("refresh_token"))
                Catch ex As Exception

                End Try
            End If

            ' Date d'expiration
            Dim dateValue As DateTime = Convert.ToDateTime(Convert.ToString(dicToken("dateExpiration")))
            m_userToken.Expiry = dateValue
        End If
    End Sub
    ''' <summary>
    ''' Also true when the constructor received no token string, because Expiry is still
    ''' DateTime.MinValue.
    ''' </summary>
    Public ReadOnly Property TokenExpired As Boolean
        Get
            Return m_userToken.IsExpired
        End Get
    End Property
    Public ReadOnly Property TokenString As String
        Get
            Return m_tokenString
        End Get
    End Property
    ''' <summary>
    ''' The hh specifier is the hours component, so whole days are dropped; 3725 seconds remaining
    ''' gives "01:02:05".
    ''' </summary>
    Public Function GetExpiryCountdown() As String
        Return String.Format("{0:hh\:mm\:ss}", GetExpiryTimeRemaining())
    End Function
    ''' <summary>
    ''' Never negative: an absent or already-passed expiry yields a zero TimeSpan.
    ''' </summary>
    Public Function GetExpiryTimeRemaining() As TimeSpan
        Dim ts As TimeSpan = New TimeSpan(0)

        If m_userToken Is Nothing Then
            Return ts
        End If
        If Date.Now > m_userToken.Expiry Then
            Return ts
        End If

        ts = m_userToken.Expiry - Date.Now
        Return ts
    End Function
    ''' <summary>
    ''' Authorization-code grant with the client secret. The redirect URI is first rewritten from
    ''' GestionMicrosoft365 to login, and the field keeps that value, so it matches the URI that
    ''' GetLoginAzureString sent to the authorize endpoint.
    ''' </summary>
    Public Function RequestAzureAccessToken(authorizationCode As String) As GraphUrResults
        Dim sRequestFmt As String = "client_id={0}&client_secret={1}&code={2}&grant_type=authorization_code" +
                "&redirect_uri={3}&scope={4}"

        m_redirect_uri = m_redirect_uri.Replace("GestionMicrosoft365", "login")

        Dim sRequest As String = String.Format(sRequestFmt,
                                               WebUtility.UrlEncode(m_clientID),
                                               WebUtility.UrlEncode(m_clientSecret),
                                               WebUtility.UrlEncode(authorizationCode),
                                               WebUtility.UrlEncode(m_redirect_uri),
                                               WebUtility.UrlEncode(m_scope))


        Return RequestToken(sRequest)
    End Function
    ''' <summary>
    ''' Builds the common parameters, then chooses the grant by mode. Any exception becomes
    ''' AuthorizationError, including a certificate that fails to load and the error body that
    ''' RequestToken throws for an HTTP error.
    ''' </summary>
    Public Function RequestAccessToken(authorizationCode As String) As GraphUrResults
        Dim sRequestFmt As String = "client_id={0}&code={1}" +
            "&redirect_uri={2}&scope={3}"

        Dim sRequest As String = String.Format(sRequestFmt,
                                               WebUtility.UrlEncode(m_clientID),
                                               WebUtility.UrlEncode(authorizationCode),
                                               WebUtility.UrlEncode(m_redirect_uri),
                                               WebUtility.UrlEncode(m_scope))

        Dim responseStatus = GraphUrResults.Ok
        Try
            If m_useCertificate Then
                Dim certPassword = "CERTIFICATE_PASSWORD"
                ' Opening the certificate file throws if the path or password does not match; the
                ' Catch below maps that to AuthorizationError.
                Dim certificate = New X509Certificate2(m_certPath, certPassword)


                ' The assertion is appended without UrlEncode because base64url characters and
                ' dots are already form-safe.
                sRequest = sRequest & "&grant_type=client_credentials&client_assertion_type=urn:ietf:params:oauth:client-assertion-type:jwt-bearer&client_assertion=" & GetSignedClientAssertion(m_clientID, certificate)
            Else
                sRequest = sRequest & "&grant_type=authorization_code&client_secret=" + WebUtility.UrlEncode(m_clientSecret)
            End If

            responseStatus = RequestToken(sRequest)
        Catch ex As Exception
            responseStatus = GraphUrResults.AuthorizationError
        End Try

        Return responseStatus
    End Function

    ''' <summary>
    ''' Base64url encoding: padding is removed and '+' and '/' are swapped; bytes FB FF give "+/8="
    ''' and then "-_8".
    ''' </summary>
    Private Shared Function Base64UrlEncode(arg As Byte()) As String
        Dim s = Convert.ToBase64String(arg)
        ' Padding only ever appears at the end, so keeping the part before the first '=' just
        ' trims it.
        s = s.Split(New Char() {"="c})(0)
        s = s.Replace("+", "-").Replace("/", "_")
        Return s
    End Function

    ''' <summary>
    ''' Builds an RS256 JWT whose header carries the certificate hash as x5t. The signing input
    ''' header.payload is signed with the certificate's RSA private key using SHA-256 and PKCS#1
    ''' v1.5 padding. A certificate without an RSA private key yields Nothing here, so SignData
    ''' throws.
    ''' </summary>
    Private Function GetSignedClientAssertion(clientId As String, certificate As X509Certificate2) As String

        Dim rsaPrivateKey = certificate.GetRSAPrivateKey()

        Dim jwtHeader As New Dictionary(Of String, String)
        jwtHeader.Add("alg", "RS256")
        jwtHeader.Add("typ", "JWT")
        jwtHeader.Add("x5t", Base64UrlEncode(certificate.GetCertHash()))

        Dim jwtPayload = New Dictionary(Of String, Object)() From {
            {"aud", "https://login.microsoftonline.com/common/oauth2/v2.0/token"},
            {"iss", clientId},
            {"jti", Guid.NewGuid().ToString()},
            {"sub", clientId},
            {"exp", Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds + 3600)},
            {"scp", m_scope}
        }

        ' System.Text.Json is used here, while token responses go through JavaScriptSerializer.
        Dim header As Byte() = JsonSerializer.SerializeToUtf8Bytes(jwtHeader)
        Dim payload As Byte() = JsonSerializer.SerializeToUtf8Bytes(jwtPayload)
        Dim unsignedJWTData As String = Base64UrlEncode(header) & "." & Base64UrlEncode(payload)


        Dim signature As String = Base64UrlEncode(rsaPrivateKey.SignData(Encoding.UTF8.GetBytes(unsignedJWTData), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))

        Return unsignedJWTData & "." & signature
    End Function
    ''' <summary>
    ''' Sends the stored refresh token, which is empty in certificate mode or when none was
    ''' returned; the endpoint's error reply then surfaces as the exception RequestToken throws.
    ''' </summary>
    Public Function RequestRefreshToken() As GraphUrResults
        Dim sRequestFmt As String = "client_id={0}&client_secret={1}&grant_type=refresh_token&redirect_uri={2}&scope={3}&refresh_token={4}"
        Dim sRequest As String = String.Format(sRequestFmt,
                                               WebUtility.UrlEncode(m_clientID),
                                               WebUtility.UrlEncode(m_clientSecret),
                                               WebUtility.UrlEncode(m_redirect_uri),
                                               WebUtility.UrlEncode(m_scope),
                                               WebUtility.UrlEncode(m_userToken.RefreshToken))


        Return RequestToken(sRequest)
    End Function
    ''' <summary>
    ''' Missing database values fall back to the ClientId365 and RedirectUri365 app settings, and
    ''' the scope is always read from Scope365 rather than m_scope.
    ''' </summary>
    Public Function GetLoginString() As String
        Dim queryString As String = String.Empty
        If Not (String.IsNullOrEmpty(m_clientID)) Then

            queryString &= "&client_id=" & m_clientID
        Else
            queryString &= "&client_id=" & ConfigurationManager.AppSettings("ClientId365")
        End If

        If Not (String.IsNullOrEmpty(m_redirect_uri)) Then
            queryString &= "&redirect_uri=" & m_redirect_uri
        Else
            queryString &= "&redirect_uri=" & ConfigurationManager.AppSettings("RedirectUri365")
        End If
        queryString &= "&response_type=code"

        queryString &= "&scope=" & ConfigurationManager.AppSettings("Scope365")

        Return "https://login.microsoftonline.com/common/oauth2/v2.0/authorize?" & queryString

    End Function
    ''' <summary>
    ''' Same URL as GetLoginString, but the rewritten redirect URI is saved in m_redirect_uri. A
    ''' second Replace on an already rewritten value changes nothing, so calling this before
    ''' RequestAzureAccessToken keeps both requests on one URI.
    ''' </summary>
    Public Function GetLoginAzureString() As String
        Dim queryString As String = String.Empty
        If Not (String.IsNullOrEmpty(m_clientID)) Then

            queryString &= "&client_id=" & m_clientID
        Else
            queryString &= "&client_id=" & ConfigurationManager.AppSettings("ClientId365")
        End If

        If Not (String.IsNullOrEmpty(m_redirect_uri)) Then
            m_redirect_uri = m_redirect_uri.Replace("GestionMicrosoft365", "login")
            queryString &= "&redirect_uri=" & m_redirect_uri
        Else
            m_redirect_uri = ConfigurationManager.AppSettings("RedirectUri365")
            m_redirect_uri = m_redirect_uri.Replace("GestionMicrosoft365", "login")
            queryString &= "&redirect_uri=" & m_redirect_uri
        End If
        queryString &= "&response_type=code"

        queryString &= "&scope=" & ConfigurationManager.AppSettings("Scope365")

        Return "https://login.microsoftonline.com/common/oauth2/v2.0/authorize?" & queryString

    End Function

    ''' <summary>
    ''' selectString is comma-separated without trimming; "displayName,mail" selects
    ''' {"displayName","mail"}.
    ''' </summary>
    Public Async Function GetConnectecUser(selectString As String) As Task(Of User)
        If Not String.IsNullOrEmpty(selectString) Then
            Return Await GraphClient.Me.GetAsync(Function(config)
                                                     config.QueryParameters.Select = selectString.Split(","c)
                                                     Return config
                                                 End Function)
        Else
            Return Await GraphClient.Me.GetAsync()
        End If
    End Function

    ''' <summary>
    ''' Blocks the caller on .Result. Running the lambda on the thread pool with
    ''' ConfigureAwait(False) keeps it off the caller's synchronization context; failures reach the
    ''' Catch wrapped in AggregateException and are rethrown with the message only.
    ''' </summary>
    Public Function GetAzureUsername(idUser As String) As String
        Try
            Return System.Threading.Tasks.Task.Run(Async Function() As Task(Of String)
                                Dim MeGraph As User = Await GraphClient.Users(idUser).GetAsync(Sub(requestConfiguration As Microsoft.Kiota.Abstractions.RequestConfiguration(Of Microsoft.Graph.Users.Item.UserItemRequestBuilder.UserItemRequestBuilderGetQueryParameters))
                                                                                                   requestConfiguration.QueryParameters.Select = {"mailNickname"}
                                                                                               End Sub).ConfigureAwait(False)
                                Return MeGraph.MailNickname
                            End Function).Result
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Posts the form-encoded body to the common token endpoint. An HTTP error reply raises
    ''' WebException and its body is thrown as the message, while a failure with no response is
    ''' rethrown as is. A 200 reply is parsed into the token fields; if parsing fails,
    ''' TokenParseError is returned and any fields already assigned keep their new values.
    ''' </summary>
    Private Function RequestToken(sRequest As String) As GraphUrResults
        Dim SuccessStatus As GraphUrResults = GraphUrResults.Ok
        Dim r As String = "https://login.microsoftonline.com/common/oauth2/v2.0/token"

        Dim httpReq As HttpWebRequest = WebRequest.Create(r)
        httpReq.ProtocolVersion = HttpVersion.Version11
        httpReq.Method = "POST"

        Dim requestBytes() As Byte = Encoding.UTF8.GetBytes(sRequest)

        httpReq.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength has to be set before GetRequestStream opens the body.
        httpReq.ContentLength = requestBytes.Length

        ' Ecriture de la request
        Dim rs As Stream = httpReq.GetRequestStream()
        rs.Write(requestBytes, 0, requestBytes.Length)
        rs.Close()


        '' réponse
        Dim webresponse As WebResponse = Nothing

        Dim js As New JavaScriptSerializer
        Dim dicMetadonnees As Dictionary(Of String, Object)
        Dim jsonResponse As String
        Try
            webresponse = httpReq.GetResponse()
            ' StatusCode is an HttpStatusCode enum and binds to the Integer overload, so 200
            ' becomes "200" rather than "OK"; since 4xx and 5xx throw, only non-error codes such
            ' as 201 (UknownStatus) reach this mapping.
            SuccessStatus = GetResultFromStatus(CType(webresponse, HttpWebResponse).StatusCode)
        Catch ex As WebException
            If ex.Response Is Nothing Then
                Throw
            End If
            Dim responseStream As Stream = ex.Response.GetResponseStream()
            Dim errorjson As String
            Using readerError As StreamReader = New StreamReader(responseStream)
                errorjson = readerError.ReadToEnd()
            End Using
            ex.Response.Close()
            dicMetadonnees = CType(js.DeserializeObject(errorjson.ToString()), Dictionary(Of String, Object))
            If rs IsNot Nothing Then
                rs.Close()
                rs.Dispose()
                rs = Nothing
            End If
            If webresponse IsNot Nothing Then
                webresponse.Close()
            End If
            ' The raw error JSON becomes the message: RequestAccessToken turns it into
            ' AuthorizationError, while RequestAzureAccessToken and RequestRefreshToken let it
            ' propagate.
            Throw New Exception(errorjson)
        End Try
        ' A non-error status other than 200 is returned without reading the body.
        If SuccessStatus <> GraphUrResults.Ok Then

            If rs IsNot Nothing Then
                rs.Close()
                rs.Dispose()
                rs = Nothing
            End If
            If webresponse IsNot Nothing Then
                webresponse.Close()
            End If

            Return SuccessStatus
        End If

        '''' lecture de la réponse
        rs = webresponse.GetResponseStream

        Using sr As New StreamReader(rs)
            jsonResponse = sr.ReadToEnd
        End Using
        rs.Close()
        rs.Dispose()
        rs = Nothing
        webresponse.Close()
        webresponse = Nothing
        Try
            dicMetadonnees = CType(js.DeserializeObject(jsonResponse), Dictionary(Of String, Object))
            m_userToken.AccessToken = Convert.ToString(dicMetadonnees("access_token"))
            ' Dropping the cached client makes the next GraphClient access build a provider around
            ' the new token; otherwise calls would keep sending the old one.
            m_graphClient = Nothing
            If Not m_useCertificate Then
                Try
                    m_userToken.RefreshToken = Convert.ToString(dicMetadonnees("refresh_token"))
                Catch ex As Exception

                End Try
            End If
            ' Going through a string accepts whatever numeric type the serializer produced;
            ' expires_in 3599 puts Expiry 59 minutes 59 seconds from now.
            Dim expire As Integer = Convert.ToInt32(Convert.ToString(dicMetadonnees("expires_in")))

            m_userToken.Expiry = DateTime.Now.Add(New TimeSpan(0, 0, expire))
            ' Written with the current culture's DateTime.ToString and read back by the
            ' constructor through Convert.ToDateTime, so the round trip assumes the same culture.
            dicMetadonnees.Add("dateExpiration", m_userToken.Expiry.ToString)
            jsonResponse = js.Serialize(dicMetadonnees)
            m_tokenString = jsonResponse
        Catch ex As Exception
            SuccessStatus = GraphUrResults.TokenParseError
        End Try

        Return SuccessStatus
    End Function

    ''' <summary>
    ''' Exact match after trimming; any code not listed, such as "302", maps to UknownStatus.
    ''' </summary>
    Private Function GetResultFromStatus(status As String) As GraphUrResults
        Select Case status.Trim
            Case "200"
                Return GraphUrResults.Ok
            Case "400"
                Return GraphUrResults.BadRequestFormat
            Case "401"
                Return GraphUrResults.AuthorizationError
            Case "403"
                Return GraphUrResults.Forbidden
            Case "404"
                Return GraphUrResults.NotFound
            Case "429"
                Return GraphUrResults.RateLimitError
            Case "500"
                Return GraphUrResults.ServerError
            Case Else
                Return GraphUrResults.UknownStatus
        End Select
    End Function

    Private Function GetResultFromStatus(status As Integer) As GraphUrResults
        Return GetResultFromStatus(status.ToString)
    End Function
    ''' <summary>
    ''' Unlike the methods below, any failure returns Nothing. Only the single response page is
    ''' returned, and following OdataNextLink is left to the caller.
    ''' </summary>
    Public Async Function GetUsersInGroup(groupID As String) As Task(Of DirectoryObjectCollectionResponse)
        Dim usersColl As DirectoryObjectCollectionResponse
        Try
            usersColl = Await GraphClient.Groups(groupID).Members.GetAsync()
        Catch ex As Exception
            Return Nothing
        End Try

        Return usersColl
    End Function
    ''' <summary>
    ''' Await rethrows the inner exception rather than AggregateException, so Graph service errors
    ''' pass through this Catch unchanged; the same holds for the drive methods that catch
    ''' AggregateException.
    ''' </summary>
    Public Async Function GetGroupByID(id As String) As Task(Of Group)
        Try
            Return Await GraphClient.Groups(id).GetAsync
        Catch ae As AggregateException
            Throw New Exception(ae.Message)
        End Try
    End Function
    Public Async Function SearchGroupsStartingByKeyword(keyword As String) As Task(Of GroupCollectionResponse)
        Try
            ' Single quotes are doubled as OData string escaping requires, so O'Neil becomes
            ' startswith(displayName, 'O''Neil').
            Dim com = "startswith(displayName, '" & Replace(keyword, "'", "''") & "')"
            Dim groupsCollection As GroupCollectionResponse = Await GraphClient.Groups.GetAsync(Sub(requestConfiguration)
                                                                                                    requestConfiguration.QueryParameters.Filter = com
                                                                                                End Sub)
            Return groupsCollection
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Two requests: the signed-in user's drive ID is looked up first, then the item is deleted
    ''' from that drive.
    ''' </summary>
    Public Async Function DeleteOneDriveItem(itemID As String) As System.Threading.Tasks.Task
        Try
            Dim meGraph As Models.Drive = Await GraphClient.Me.Drive.GetAsync()

            Await GraphClient.Drives(meGraph.Id).Items(itemID).DeleteAsync()

        Catch ae As AggregateException
            Throw New Exception(ae.Message)
        End Try

    End Function
    Public Async Function DeleteDriveItem(driveId As String, itemID As String) As System.Threading.Tasks.Task
        Try
            Await GraphClient.Drives(driveId).Items(itemID).DeleteAsync()

        Catch ae As AggregateException
            Throw New Exception(ae.Message)
        End Try

    End Function
    Public Async Function GetItemStream(driveId As String, itemID As String) As Task(Of Stream)
        Try
            ' The caller receives the content stream and owns it.
            Return Await GraphClient.Drives(driveId).Items(itemID).Content.GetAsync()
        Catch ae As AggregateException
            Throw New Exception(ae.Message)
        End Try
    End Function
    Public Async Function GetOneDriveItemStream(itemID As String) As Task(Of Stream)
        Try
            Dim meGraph As Models.Drive = Await GraphClient.Me.Drive.GetAsync()

            Return Await GraphClient.Drives(meGraph.Id).Items(itemID).Content.GetAsync()
        Catch ae As AggregateException
            Throw New Exception(ae.Message)
        End Try
    End Function
    Public Async Function GetOneDriveItem(itemID As String) As Task(Of DriveItem)
        Try
            Dim meGraph As Models.Drive = Await GraphClient.Me.Drive.GetAsync()

            ' Expanding listitem adds the SharePoint list item behind the drive item to the
            ' result.
            Dim foundItem As DriveItem = Await GraphClient.Drives(meGraph.Id).Items(itemID).GetAsync(Sub(requestConfiguration)
                                                                                                         requestConfiguration.QueryParameters.Expand = {"listitem"}
                                                                                                     End Sub)

            Return foundItem

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Async Function GetDriveItem(driveId As String, itemID As String) As Task(Of DriveItem)
        Try
            Dim foundItem As DriveItem = Await GraphClient.Drives(driveId).Items(itemID).GetAsync(Sub(requestConfiguration)
                                                                                                      requestConfiguration.QueryParameters.Expand = {"listitem"}
                                                                                                  End Sub)

            Return foundItem

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Async Function DisplayFolderChildrens(driveId As String, folderId As String) As Task(Of DriveItemCollectionResponse)
        Try
            ' ConfigureAwait(False) lets the continuation run off the caller's context.
            Return Await GraphClient.Drives(driveId).Items(folderId).Children.GetAsync().ConfigureAwait(False)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Async Function DisplayDriveFolderChilds(itemId As String) As Task(Of DriveItemCollectionResponse)
        Try
            Dim meGraph As Microsoft.Graph.Models.Drive = Await GraphClient.Me.Drive.GetAsync()
            Return Await GraphClient.Drives(meGraph.Id).Items(itemId).Children.GetAsync().ConfigureAwait(False)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Async Function DisplayDriveDocuments(driveId As String) As Task(Of DriveItemCollectionResponse)
        Try
            ' "root" is the Graph alias for the drive's top folder, so only its direct children
            ' are listed.
            Return Await GraphClient.Drives(driveId).Items("root").Children.GetAsync().ConfigureAwait(False)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Async Function LoadDriveItemsByDriveID(driveId As String) As Task(Of DriveItemCollectionResponse)
        Try
            Return Await GraphClient.Drives(driveId).Items.GetAsync()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the document libraries (drives) of the site, not their items.
    ''' </summary>
    Public Async Function LoadDriveItemsBySiteID(siteID As String) As Task(Of DriveCollectionResponse)

        Try
            Return Await GraphClient.Sites(siteID).Drives.GetAsync()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Async Function SearchSiteByKeyWord(key As String) As Task(Of SiteCollectionResponse)
        Try
            Dim searchResults As SiteCollectionResponse = Await GraphClient.Sites.GetAsync(Sub(requestConfiguration)
                                                                                                ' The key is passed to the $search query parameter
                                                                                                ' as it stands.
                                                                                                requestConfiguration.QueryParameters.Search = key
                                                                                            End Sub)


            Return searchResults

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Async Function SearchDriveFolderByKeyWord(key As String) As Task(Of Drives.Item.Items.Item.SearchWithQ.SearchWithQGetResponse)
        Try

            Dim meGraph As Models.Drive = Await GraphClient.Me.Drive.GetAsync()
            ' Searches from the root of the signed-in user's drive and returns matching items of
            ' any kind, files as well as folders.
            Return Await GraphClient.Drives(meGraph.Id).Items("root").SearchWithQ(key).GetAsSearchWithQGetResponseAsync()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
End Class
