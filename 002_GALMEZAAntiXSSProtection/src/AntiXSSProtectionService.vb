Imports System.Configuration
Imports System.Web
Imports Microsoft.Security.Application

Public NotInheritable Class AntiXSSProtectionService

    Private Sub New()
    End Sub

    Public Shared Function SanitizeFragment(ByVal input As String) As String
        ' In VB a missing or empty setting compares equal to Nothing, so sanitizing stays on; any
        ' value other than "true", in any letter case, turns it off.
        If ConfigurationManager.AppSettings("EnabledSanitizer") = Nothing OrElse UCase(ConfigurationManager.AppSettings("EnabledSanitizer")) = "TRUE" Then
            Return Sanitizer.GetSafeHtmlFragment(input)
        Else
            Return input
        End If
    End Function

    Public Shared Function SanitizeHtmlSharp(ByVal input As String) As String
        Dim htmlSanitizer As New Ganss.Xss.HtmlSanitizer()
        Return htmlSanitizer.Sanitize(input)

    End Function


    Public Shared Function SanitizeHTML(ByVal input As String) As String
        'AntiXSS and HtmlSanitizationLibrary can't handle some special html tags like <o:p>. HtmlSanitizer processes onyli html safe tags
        'to avoid problems of html parser in other microsoft modules. 
        If ConfigurationManager.AppSettings("EnabledSanitizer") = Nothing OrElse UCase(ConfigurationManager.AppSettings("EnabledSanitizer")) = "TRUE" Then
            Return Sanitizer.GetSafeHtml(input)
        Else
            Return input
        End If
    End Function

    Public Shared Function EncodeHTML(ByVal input As String) As String
        ' Same on/off rule as the sanitizer switch, under its own key.
        If ConfigurationManager.AppSettings("EnabledAntiXSS") = Nothing OrElse UCase(ConfigurationManager.AppSettings("EnabledAntiXSS")) = "TRUE" Then
            Return Encoder.HtmlEncode(input)
        Else
            Return input
        End If
    End Function

    Public Shared Function EncodeSpecialHTML(ByVal input As String) As String

        ' Decoding first lets entity-encoded markup such as &lt;script&gt; reach the sanitizer as
        ' real tags, so it gets removed instead of surviving as text.
        input = DecodeHTML(input)
        input = SanitizeHtmlSharp(input)

        Return input
    End Function

    Public Shared Function DecodeHTML(ByVal input As String) As String
        Try
            ' HttpContext.Current is Nothing outside a request, so the exception falls back to
            ' HttpUtility.
            Return HttpContext.Current.Server.HtmlDecode(input)
        Catch ex As Exception
            Return HttpUtility.HtmlDecode(input)
        End Try
    End Function

End Class
