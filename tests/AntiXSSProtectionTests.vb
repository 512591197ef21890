Imports System.Configuration
Imports GALMEZA.AntiXSSProtection

' Part 002: the encode/decode/sanitize jobs, and the EnabledAntiXSS / EnabledSanitizer switches.
<Collection("AppSettings")>
Public Class AntiXSSProtectionTests

    ''' <summary>
    ''' Runs the action with one appSettings value overridden in memory. The Finally reloads the
    ''' section from the config file, so later tests in the AppSettings collection see the file's
    ''' values again even when an assertion inside the action fails.
    ''' </summary>
    Private Shared Sub WithSetting(key As String, value As String, action As Action)
        ConfigurationManager.AppSettings(key) = value
        Try
            action()
        Finally
            ' The file's values back for the other tests.
            ConfigurationManager.RefreshSection("appSettings")
        End Try
    End Sub

    <Fact>
    Public Sub EncodeHTML_EncodesAndDecodeHTML_RoundTrips()
        ' The input mixes markup, an accented letter, an ampersand and quotes, so the round trip
        ' checks that DecodeHTML undoes every kind of encoding EncodeHTML applied, not just the
        ' angle brackets.
        Dim encoded = AntiXSSProtectionService.EncodeHTML("<b>é & 'x'</b>")
        Assert.DoesNotContain("<", encoded)
        Assert.Contains("&lt;b&gt;", encoded)
        Assert.Equal("<b>é & 'x'</b>", AntiXSSProtectionService.DecodeHTML(encoded))
    End Sub

    <Fact>
    Public Sub EncodeHTML_SwitchedOff_ReturnsInput()
        ' With EnabledAntiXSS set to "false", the encoder must hand back its input unchanged.
        WithSetting("EnabledAntiXSS", "false", Sub() Assert.Equal("<b>x</b>", AntiXSSProtectionService.EncodeHTML("<b>x</b>")))
    End Sub

    <Fact>
    Public Sub SanitizeFragment_RemovesScript_AndSwitchedOff_ReturnsInput()
        Dim input = "<p onclick=""x()"">ok<script>alert(1)</script></p>"
        Dim safe = AntiXSSProtectionService.SanitizeFragment(input)
        Assert.Contains("ok", safe)
        Assert.DoesNotContain("script", safe)
        Assert.DoesNotContain("onclick", safe)
        ' Here the switch is turned off with "no" rather than "false", and the sanitizer must
        ' still treat it as off and return the input as is.
        WithSetting("EnabledSanitizer", "no", Sub() Assert.Equal(input, AntiXSSProtectionService.SanitizeFragment(input)))
    End Sub

    <Fact>
    Public Sub SanitizeHTML_GivesWholeSafeDocument()
        ' The sanitized result is a whole document: the fragment comes back wrapped in a body
        ' element, with the script dropped.
        Dim safe = AntiXSSProtectionService.SanitizeHTML("<p>ok</p><script>alert(1)</script>")
        Assert.Contains("<body><p>ok</p></body>", safe)
        Assert.DoesNotContain("script", safe)
    End Sub

    <Fact>
    Public Sub EncodeSpecialHTML_DecodesThenRemovesEncodedScript()
        ' The script tags arrive entity-encoded; the expected "ab" shows they are decoded first
        ' and then removed with their content, leaving only the text around them.
        Dim safe = AntiXSSProtectionService.EncodeSpecialHTML("a&lt;script&gt;alert(1)&lt;/script&gt;b")
        Assert.Equal("ab", safe)
    End Sub

End Class
