' Stand-in for Telerik.Web.UI.RadEditor (Telerik UI for ASP.NET AJAX, not served). Part 012 uses it only
' as a filter of HTML e-mail bodies: Content is set, then read back. Reading Content applies the one
' server-side filter kept here, the removal of scripts (script elements and on... event attributes).
' Built on System.Web's WebControl.

Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls

Public Class RadEditor
    Inherits WebControl

    Private Shared ReadOnly ScriptElement As New Regex("<script\b[^>]*>.*?</script\s*>|<script\b[^>]*/>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly EventAttribute As New Regex("(<[a-z][^>]*?)\s+on[a-z]+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", RegexOptions.IgnoreCase)

    Private _content As String = String.Empty

    Public Sub New()
        MyBase.New(System.Web.UI.HtmlTextWriterTag.Div)
    End Sub

    ''' <summary>HTML content of the editor, without scripts when read.</summary>
    Public Property Content As String
        Get
            Dim html As String = ScriptElement.Replace(_content, String.Empty)
            Dim previous As String
            Do
                previous = html
                html = EventAttribute.Replace(html, "$1")
            Loop While html <> previous
            Return html
        End Get
        Set(ByVal value As String)
            _content = If(value, String.Empty)
        End Set
    End Property

End Class
