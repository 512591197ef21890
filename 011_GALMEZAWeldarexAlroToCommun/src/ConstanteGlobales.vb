''' <summary>
''' Constants shared by the whole application.
''' </summary>
Public NotInheritable Class ConstanteGlobales

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Extensions of the files the application accepts, with their dot, in lower case
    ''' (AlroToUtils.IsValidExtension).
    ''' </summary>
    Public Shared ReadOnly ALLOWEDFILESEXTENSIONS As New List(Of String)(New String() {
        ".pdf", ".txt", ".rtf", ".xml", ".htm", ".html", ".csv",
        ".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm",
        ".xls", ".xlsx", ".xlsm", ".xlt", ".xltx", ".xltm",
        ".ppt", ".pptx", ".pptm", ".pps", ".ppsx", ".pot", ".potx",
        ".odt", ".ods", ".odp",
        ".vsd", ".vsdx", ".vss", ".vst", ".vsx",
        ".msg", ".eml",
        ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff",
        ".zip",
        ".mp3", ".wav", ".mp4", ".avi", ".wmv", ".mov", ".mpg", ".mpeg"})

End Class
