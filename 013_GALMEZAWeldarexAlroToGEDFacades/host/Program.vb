' Serves the ASMX site (the folder above this program's bin/) on http://127.0.0.1:<port>/ with
' System.Web's own hosting: ApplicationHost creates the site's application domain, where an
' HttpListener hands each request to HttpRuntime through a SimpleWorkerRequest subclass.
' Usage: mono AsmxHost.exe <port>
Public Module Program

    ''' <summary>
    ''' Returns 2 when the port argument is missing or is not an integer. Otherwise it never
    ''' returns: the main thread sleeps while the listener thread serves requests.
    ''' </summary>
    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: AsmxHost.exe <port>")
            Return 2
        End If
        ' BaseDirectory is the bin folder with a trailing separator. Trimming that separator first
        ' makes GetDirectoryName return the bin folder's parent, so /srv/site/bin/ gives /srv/site
        ' as the site root.
        Dim site As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        ' CreateApplicationHost builds a new application domain rooted at the site, with virtual
        ' path "/". It returns a proxy to a ListenerHost created inside that domain, so the
        ' listener and HttpRuntime both run in the site's domain.
        Dim host As ListenerHost = CType(ApplicationHost.CreateApplicationHost(GetType(ListenerHost), "/", site), ListenerHost)
        host.Start(port)
        Console.WriteLine("Serving " & site & " on http://127.0.0.1:" & port & "/")
        ' Main must not return, because the listener thread is a background thread and would end
        ' with the process.
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module

''' <summary>Lives in the site's application domain: listens and runs each request there.</summary>
Public Class ListenerHost
    Inherits MarshalByRefObject

    Private m_listener As HttpListener

    ''' <summary>
    ''' Returning Nothing gives this cross-domain object an unlimited lease, so the proxy held by
    ''' Main stays connected for the life of the process.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Start(ByVal port As Integer)
        m_listener = New HttpListener()
        ' Only the loopback address is bound, so the site answers only on the local machine.
        m_listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        m_listener.Start()
        ' The accept loop runs on its own background thread, so Start returns at once to the
        ' caller in the other domain.
        Dim t As New Thread(AddressOf Listen)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Listen()
        ' GetContext blocks until a request arrives. Each context then goes to the thread pool, so
        ' a slow request does not hold up the accepting of the next one.
        While m_listener.IsListening
            Dim context As HttpListenerContext = m_listener.GetContext()
            ' ProcessRequest drives the whole ASP.NET pipeline through the overrides of
            ' ListenerWorkerRequest, which read from and write to this listener context.
            ThreadPool.QueueUserWorkItem(Sub() HttpRuntime.ProcessRequest(New ListenerWorkerRequest(context)))
        End While
    End Sub

End Class

''' <summary>One HttpListener request as ASP.NET sees it: verb, path, query, headers, body, response.</summary>
Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly m_context As HttpListenerContext

    Public Sub New(ByVal context As HttpListenerContext)
        ' SimpleWorkerRequest takes the page path relative to the application root and the query
        ' without its "?". For example, /svc.asmx?op=X gives "svc.asmx" and "op=X". No output
        ' writer is given, because every response write goes through the overrides below.
        MyBase.New(context.Request.Url.AbsolutePath.TrimStart("/"c), context.Request.Url.Query.TrimStart("?"c), Nothing)
        m_context = context
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return m_context.Request.HttpMethod
    End Function

    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/" & m_context.Request.ProtocolVersion.ToString()
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return m_context.Request.RemoteEndPoint.Address.ToString()
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return m_context.Request.LocalEndPoint.Port
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' ASP.NET asks for known headers by index, so the index is turned into the header's name
        ' and read from the listener's header collection.
        Return m_context.Request.Headers(HttpWorkerRequest.GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return m_context.Request.Headers(name)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim headers As New List(Of String())
        For Each name As String In m_context.Request.Headers.AllKeys
            ' Only headers outside ASP.NET's known list are returned here, since ASP.NET reads the
            ' known ones by index.
            If HttpWorkerRequest.GetKnownRequestHeaderIndex(name) < 0 Then
                headers.Add(New String() {name, m_context.Request.Headers(name)})
            End If
        Next
        Return headers.ToArray()
    End Function

    ''' <summary>
    ''' False makes ASP.NET pull the whole body through ReadEntityBody, with nothing treated as
    ''' already read.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return False
    End Function

    Public Overrides Function ReadEntityBody(ByVal buffer As Byte(), ByVal size As Integer) As Integer
        ' The count of bytes actually read is returned. A return of 0 tells ASP.NET that the body
        ' has ended.
        Return m_context.Request.InputStream.Read(buffer, 0, size)
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        m_context.Response.StatusCode = statusCode
        m_context.Response.StatusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        ' Known headers take the same name-based path as the others, so the filtering below
        ' applies to both.
        SendUnknownResponseHeader(HttpWorkerRequest.GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Select Case name.ToLowerInvariant()
            Case "content-length", "transfer-encoding", "connection", "keep-alive"
                ' HttpListener sets these itself.
            Case "content-type"
                m_context.Response.ContentType = value
            Case Else
                m_context.Response.AppendHeader(name, value)
        End Select
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        m_context.Response.OutputStream.Write(data, 0, length)
    End Sub

    ''' <summary>
    ''' finalFlush is ignored: every flush pushes the written output to the client.
    ''' </summary>
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        m_context.Response.OutputStream.Flush()
    End Sub

    ''' <summary>
    ''' The output stream is closed before the response, so all written bytes are sent before the
    ''' reply and its connection are finished.
    ''' </summary>
    Public Overrides Sub EndOfRequest()
        m_context.Response.OutputStream.Close()
        m_context.Response.Close()
    End Sub

End Class
