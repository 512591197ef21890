Imports System.Web

''' <summary>
''' Content types of files, from the framework's table of extensions (System.Web.MimeMapping).
''' </summary>
Public NotInheritable Class MimeTypesUtil

    Private Const DEFAULT_CONTENT_TYPE As String = "application/octet-stream"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The content type of a file name, or of an extension ("pdf" or ".pdf") when isExtension is
    ''' True; application/octet-stream when the extension is unknown.
    ''' </summary>
    Public Shared Function GetContentType(ByVal value As String, ByVal isExtension As Boolean) As String
        If String.IsNullOrEmpty(value) Then
            Return DEFAULT_CONTENT_TYPE
        End If
        If isExtension Then
            value = "fichier." & value.TrimStart("."c)
        End If
        Return MimeMapping.GetMimeMapping(value)
    End Function

    ''' <summary>
    ''' The extension of a file name (with its dot) when it is one of known content type; an
    ''' empty string otherwise, e.g. for a folder name.
    ''' </summary>
    Public Shared Function FindExtension(ByVal fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return String.Empty
        End If
        Dim extension As String = IO.Path.GetExtension(fileName)
        If String.IsNullOrEmpty(extension) OrElse MimeMapping.GetMimeMapping(fileName) = DEFAULT_CONTENT_TYPE Then
            Return String.Empty
        End If
        Return extension
    End Function

End Class
