' Stand-in for Telerik.Web.UI.UploadedFile (Telerik UI for ASP.NET AJAX, not served): a file sent by a
' browser, as part 004 (ThesaurusModule.Upload) reads it (InputStream, FileName).

Public Class UploadedFile

    Private ReadOnly _fileName As String
    Private ReadOnly _inputStream As IO.Stream

    Public Sub New(ByVal fileName As String, ByVal inputStream As IO.Stream)
        _fileName = fileName
        _inputStream = inputStream
    End Sub

    ''' <summary>Name of the file as the client sent it.</summary>
    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    ''' <summary>Content of the file.</summary>
    Public ReadOnly Property InputStream As IO.Stream
        Get
            Return _inputStream
        End Get
    End Property

End Class
