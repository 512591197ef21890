' Stand-in for the old AntiXSS library (Microsoft.Security.Application: Encoder and Sanitizer), which
' no registry serves. Only the members that part 002 calls: encoding hands on to System.Web's
' HttpUtility, sanitising to the served HtmlSanitizer package.

Public NotInheritable Class Encoder

    Private Sub New()
    End Sub

    Public Shared Function HtmlEncode(ByVal input As String) As String
        Return System.Web.HttpUtility.HtmlEncode(input)
    End Function

End Class

Public NotInheritable Class Sanitizer

    Private Sub New()
    End Sub

    Public Shared Function GetSafeHtmlFragment(ByVal input As String) As String
        Return New Ganss.Xss.HtmlSanitizer().Sanitize(input)
    End Function

    Public Shared Function GetSafeHtml(ByVal input As String) As String
        Return New Ganss.Xss.HtmlSanitizer().SanitizeDocument(input)
    End Function

End Class
