' Stand-in for Aspose.Email (paid, not served): a mail message built from fields and attachments,
' saved as .eml (written by the served MimeKit package) or as an HTML view of the message (what the
' project loads into a Word document to make a PDF). Loading reads .eml with MimeKit and .msg with
' the served MsgReader package. License.SetLicense always refuses: no licence can be had here.

Imports System.IO
Imports MimeKit

Public Class License
    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub

    Public Sub SetLicense(stream As Stream)
        Throw New InvalidOperationException("No Aspose licence is available (stand-in).")
    End Sub
End Class

Public Class MailAddress

    Public Sub New(address As String)
        Me.New(address, False)
    End Sub

    ''' <summary>With <paramref name="ignoreSmtpCheck"/> False the address must parse as an e-mail address.</summary>
    Public Sub New(address As String, ignoreSmtpCheck As Boolean)
        If Not ignoreSmtpCheck Then
            Dim parsed As MailboxAddress = Nothing
            If Not MailboxAddress.TryParse(address, parsed) Then Throw New FormatException("The address """ & address & """ is not valid.")
        End If
        Me.Address = If(address, String.Empty)
    End Sub

    Public Sub New(address As String, displayName As String)
        Me.Address = address
        Me.DisplayName = displayName
    End Sub

    Public Property Address As String
    Public Property DisplayName As String

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrEmpty(DisplayName), Address, DisplayName & " <" & Address & ">")
    End Function

    Friend Function ToMime() As InternetAddressList
        Dim list As New InternetAddressList()
        Dim parsed As InternetAddressList = Nothing
        ' Several addresses may stand in one text ("a@x; b@y").
        If InternetAddressList.TryParse(ToString().Replace(";", ","), parsed) Then
            list.AddRange(parsed)
        ElseIf Not String.IsNullOrEmpty(Address) Then
            list.Add(New MailboxAddress(If(DisplayName, Address), Address))
        End If
        Return list
    End Function

End Class

Public Class MailAddressCollection
    Inherits List(Of MailAddress)

    Public Sub New()
    End Sub

    Public Overloads Sub Add(address As String)
        MyBase.Add(New MailAddress(address, True))
    End Sub

    ''' <summary>A recipient list of one address, parsed here: an invalid address is refused where it is assigned, not at Save.</summary>
    Public Shared Widening Operator CType(address As MailAddress) As MailAddressCollection
        address.ToMime()
        Dim c As New MailAddressCollection()
        c.Add(address)
        Return c
    End Operator

    Public Shared Widening Operator CType(addresses As String) As MailAddressCollection
        Dim c As New MailAddressCollection()
        For Each a In addresses.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            c.Add(a.Trim())
        Next
        Return c
    End Operator

    Public Overrides Function ToString() As String
        Return String.Join("; ", Me.Select(Function(a) a.ToString()))
    End Function

End Class

Public Class Attachment
    Implements IDisposable

    Public Sub New(contentStream As Stream, contentType As String)
        Me.ContentStream = contentStream
        Me.ContentType = If(String.IsNullOrEmpty(contentType), "application/octet-stream", contentType)
    End Sub

    Public Sub New(contentStream As Stream, name As String, contentType As String)
        Me.New(contentStream, contentType)
        Me.Name = name
    End Sub

    Public Sub New(fileName As String)
        Me.New(New MemoryStream(File.ReadAllBytes(fileName)), MimeTypes.GetMimeType(fileName))
        Name = Path.GetFileName(fileName)
    End Sub

    Public Property Name As String
    Public Property ContentStream As Stream
    Public Property ContentType As String

    Public Sub Save(fileName As String)
        Using fs = File.Create(fileName)
            ContentStream.Position = 0
            ContentStream.CopyTo(fs)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class AttachmentCollection
    Inherits List(Of Attachment)
End Class

Public MustInherit Class LoadOptions
End Class

Public Class MsgLoadOptions
    Inherits LoadOptions
End Class

Public Class EmlLoadOptions
    Inherits LoadOptions
End Class

Public Enum MailMessageSaveType
    EmlFormat = 0
    MHtmlFormat = 1
    OutlookMessageFormat = 2
    HtmlFormat = 3
End Enum

Public Class SaveOptions
    Friend Sub New(type As MailMessageSaveType)
        SaveType = type
    End Sub

    Friend ReadOnly Property SaveType As MailMessageSaveType

    ''' <summary>
    ''' Friend here, though SaveOptions.DefaultEml is public in Aspose, so callers outside this stub
    ''' reach the .eml default only through Save(fileName).
    ''' </summary>
    Friend Shared ReadOnly Property DefaultEml As SaveOptions
        Get
            Return New EmlSaveOptions(MailMessageSaveType.EmlFormat)
        End Get
    End Property

    Public Shared ReadOnly Property DefaultMhtml As SaveOptions
        Get
            Return New MhtSaveOptions()
        End Get
    End Property

End Class

Public Class EmlSaveOptions
    Inherits SaveOptions
    Public Sub New(saveType As MailMessageSaveType)
        MyBase.New(saveType)
    End Sub
End Class

Friend Class MhtSaveOptions
    Inherits SaveOptions
    Public Sub New()
        MyBase.New(MailMessageSaveType.MHtmlFormat)
    End Sub
End Class

Public Class MailMessage
    Implements IDisposable

    Public Sub New()
    End Sub

    Public Property Subject As String = String.Empty
    Public Property [Date] As DateTime = DateTime.Now
    Public Property From As MailAddress
    Public Property [To] As New MailAddressCollection()
    Public Property CC As New MailAddressCollection()
    Public Property Bcc As New MailAddressCollection()
    Public Property Body As String = String.Empty
    Public Property HtmlBody As String = String.Empty
    Public ReadOnly Property Attachments As New AttachmentCollection()

    Public Sub AddAttachment(attachment As Attachment)
        Attachments.Add(attachment)
    End Sub

    ' ------------------------------------------------------------------------ loading

    Public Shared Function Load(fileName As String) As MailMessage
        Using fs = File.OpenRead(fileName)
            ' The format is chosen from the extension alone, so any file not named .msg is read as
            ' .eml, whereas Aspose detects the format from the file's content.
            If Path.GetExtension(fileName).Equals(".msg", StringComparison.OrdinalIgnoreCase) Then Return Load(fs, New MsgLoadOptions())
            Return Load(fs, New EmlLoadOptions())
        End Using
    End Function

    Public Shared Function Load(stream As Stream, options As LoadOptions) As MailMessage
        Dim ms As New MemoryStream()
        stream.CopyTo(ms)
        ms.Position = 0
        If TypeOf options Is MsgLoadOptions Then Return LoadMsg(ms)
        Return LoadEml(ms)
    End Function

    Private Shared Function LoadEml(ms As Stream) As MailMessage
        Dim mime = MimeMessage.Load(ms)
        Dim msg As New MailMessage With {
            .Subject = If(mime.Subject, String.Empty),
            .[Date] = mime.Date.LocalDateTime,
            .Body = If(mime.TextBody, String.Empty),
            .HtmlBody = If(mime.HtmlBody, String.Empty)}
        Dim sender = mime.From.Mailboxes.FirstOrDefault()
        If sender IsNot Nothing Then msg.From = New MailAddress(sender.Address, sender.Name)
        For Each m In mime.To.Mailboxes
            msg.To.Add(New MailAddress(m.Address, m.Name))
        Next
        For Each m In mime.Cc.Mailboxes
            msg.CC.Add(New MailAddress(m.Address, m.Name))
        Next
        For Each part In mime.Attachments.OfType(Of MimePart)()
            Dim data As New MemoryStream()
            part.Content.DecodeTo(data)
            data.Position = 0
            msg.Attachments.Add(New Attachment(data, part.FileName, part.ContentType.MimeType))
        Next
        Return msg
    End Function

    Private Shared Function LoadMsg(ms As Stream) As MailMessage
        Using source As New MsgReader.Outlook.Storage.Message(ms, FileAccess.Read, True)
            Dim msg As New MailMessage With {
                .Subject = If(source.Subject, String.Empty),
                .Body = If(source.BodyText, String.Empty),
                .HtmlBody = If(source.BodyHtml, String.Empty)}
            If source.SentOn.HasValue Then msg.[Date] = source.SentOn.Value.LocalDateTime
            If source.Sender IsNot Nothing Then msg.From = New MailAddress(source.Sender.Email, source.Sender.DisplayName)
            For Each r In source.Recipients
                Dim address As New MailAddress(If(r.Email, String.Empty), r.DisplayName)
                ' Every recipient that is not Cc, Bcc ones included, goes to To here, whereas
                ' Aspose keeps a .msg's Bcc recipients in Bcc.
                If r.Type.HasValue AndAlso r.Type.Value = MsgReader.Outlook.RecipientType.Cc Then msg.CC.Add(address) Else msg.To.Add(address)
            Next
            For Each item As Object In source.Attachments
                Dim file = TryCast(item, MsgReader.Outlook.Storage.Attachment)
                If file IsNot Nothing AndAlso file.Data IsNot Nothing Then
                    msg.Attachments.Add(New Attachment(New MemoryStream(file.Data), file.FileName, MimeTypes.GetMimeType(If(file.FileName, "x.bin"))))
                End If
            Next
            Return msg
        End Using
    End Function

    ' ------------------------------------------------------------------------ saving

    Public Sub Save(fileName As String, options As SaveOptions)
        Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
            Save(fs, options)
        End Using
    End Sub

    Public Sub Save(fileName As String)
        Save(fileName, SaveOptions.DefaultEml)
    End Sub

    Public Sub Save(stream As Stream, options As SaveOptions)
        Select Case options.SaveType
            ' Both types give the same single UTF-8 HTML page, with no MIME parts or embedded
            ' resources, whereas Aspose writes an MHTML (MIME) file for MHtmlFormat.
            Case MailMessageSaveType.MHtmlFormat, MailMessageSaveType.HtmlFormat
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(ToHtml())
                stream.Write(bytes, 0, bytes.Length)
            Case MailMessageSaveType.OutlookMessageFormat
                ' Aspose.Email saves Outlook .msg files, but this stub always throws for this
                ' type.
                Throw New NotSupportedException("No served package writes Outlook .msg files.")
            Case Else
                ToMime().WriteTo(stream)
        End Select
        stream.Flush()
    End Sub

    Private Function ToMime() As MimeMessage
        Dim mime As New MimeMessage()
        If From IsNot Nothing Then mime.From.AddRange(From.ToMime())
        For Each a In [To]
            mime.To.AddRange(a.ToMime())
        Next
        For Each a In CC
            mime.Cc.AddRange(a.ToMime())
        Next
        For Each a In Bcc
            mime.Bcc.AddRange(a.ToMime())
        Next
        mime.Subject = Subject
        mime.Date = New DateTimeOffset([Date])
        Dim builder As New BodyBuilder()
        If Not String.IsNullOrEmpty(HtmlBody) Then builder.HtmlBody = HtmlBody
        If Not String.IsNullOrEmpty(Body) Then builder.TextBody = Body
        For Each a In Attachments
            Dim data As New MemoryStream()
            If a.ContentStream.CanSeek Then a.ContentStream.Position = 0
            a.ContentStream.CopyTo(data)
            builder.Attachments.Add(If(a.Name, "attachment"), data.ToArray(), ContentType.Parse(a.ContentType))
        Next
        mime.Body = builder.ToMessageBody()
        Return mime
    End Function

    ''' <summary>An HTML view of the message: its headers, then its body (attachments listed by name).</summary>
    Private Function ToHtml() As String
        Dim enc = Function(s As String) System.Net.WebUtility.HtmlEncode(If(s, String.Empty))
        Dim sb As New System.Text.StringBuilder("<html><body>")
        If From IsNot Nothing Then sb.Append("<p>De : ").Append(enc(From.ToString())).Append("</p>")
        sb.Append("<p>Envoyé : ").Append(enc([Date].ToString())).Append("</p>")
        If [To].Count > 0 Then sb.Append("<p>À : ").Append(enc([To].ToString())).Append("</p>")
        If CC.Count > 0 Then sb.Append("<p>Cc : ").Append(enc(CC.ToString())).Append("</p>")
        sb.Append("<p>Objet : ").Append(enc(Subject)).Append("</p>")
        If Attachments.Count > 0 Then sb.Append("<p>Pièces jointes : ").Append(enc(String.Join("; ", Attachments.Select(Function(a) a.Name)))).Append("</p>")
        If Not String.IsNullOrEmpty(HtmlBody) Then
            sb.Append(HtmlBody)
        Else
            For Each line In Body.Replace(vbCrLf, vbLf).Split(ChrW(10))
                sb.Append("<p>").Append(enc(line)).Append("</p>")
            Next
        End If
        sb.Append("</body></html>")
        Return sb.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
