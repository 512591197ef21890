' Stand-in for the OutlookStorage .msg reader (class OutlookStorage with nested Message, Recipient,
' Attachment and RecipientType), which no registry serves. Only the members that part 004
' (Synchroniser365.CreateInstanceEmail) calls; the reading is handed on to the served MsgReader package.

Public Class OutlookStorage

    ''' <summary>Kind of a recipient of a message.</summary>
    Public Enum RecipientType
        Unknown = 0
        Recipient = 1
        CC = 2
    End Enum

    ''' <summary>An Outlook message (.msg) read from a stream.</summary>
    Public Class Message
        Implements IDisposable

        Private ReadOnly _message As MsgReader.Outlook.Storage.Message
        Private ReadOnly _recipients As New List(Of Recipient)
        Private ReadOnly _attachments As New List(Of Attachment)

        ''' <summary>Reads the message held in the stream. The stream is left open (the caller keeps it).</summary>
        Public Sub New(ByVal storageStream As IO.Stream)
            _message = New MsgReader.Outlook.Storage.Message(storageStream, IO.FileAccess.Read, True)

            For Each item In _message.Recipients
                _recipients.Add(New Recipient(item))
            Next

            ' Embedded messages are not file attachments: only the attached files are listed.
            For Each item As Object In _message.Attachments
                Dim fichier = TryCast(item, MsgReader.Outlook.Storage.Attachment)
                If fichier IsNot Nothing Then
                    _attachments.Add(New Attachment(fichier))
                End If
            Next
        End Sub

        Public ReadOnly Property Recipients As List(Of Recipient)
            Get
                Return _recipients
            End Get
        End Property

        Public ReadOnly Property Attachments As List(Of Attachment)
            Get
                Return _attachments
            End Get
        End Property

        ''' <summary>Display name of the sender (its address when it has no name).</summary>
        Public ReadOnly Property From As String
            Get
                Dim sender = _message.Sender
                If sender Is Nothing Then Return Nothing
                If Not String.IsNullOrEmpty(sender.DisplayName) Then Return sender.DisplayName
                Return sender.Email
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return _message.Subject
            End Get
        End Property

        Public ReadOnly Property BodyText As String
            Get
                Return _message.BodyText
            End Get
        End Property

        ''' <summary>Time the message was delivered; the sending time when the message holds none.</summary>
        Public ReadOnly Property ReceivedTime As Date
            Get
                Dim moment As DateTimeOffset? = _message.ReceivedOn
                If Not moment.HasValue Then moment = _message.SentOn
                If Not moment.HasValue Then Return Date.MinValue
                Return moment.Value.LocalDateTime
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _message.Dispose()
        End Sub

    End Class

    ''' <summary>A recipient of a message.</summary>
    Public Class Recipient

        Private ReadOnly _type As RecipientType
        Private ReadOnly _displayName As String

        Friend Sub New(ByVal source As MsgReader.Outlook.Storage.Recipient)
            Dim kind As MsgReader.Outlook.RecipientType? = source.Type
            If kind.HasValue AndAlso kind.Value = MsgReader.Outlook.RecipientType.To Then
                _type = RecipientType.Recipient
            ElseIf kind.HasValue AndAlso kind.Value = MsgReader.Outlook.RecipientType.Cc Then
                _type = RecipientType.CC
            Else
                _type = RecipientType.Unknown
            End If
            _displayName = If(String.IsNullOrEmpty(source.DisplayName), source.Email, source.DisplayName)
        End Sub

        Public ReadOnly Property Type As RecipientType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

    End Class

    ''' <summary>A file attached to a message.</summary>
    Public Class Attachment

        Private ReadOnly _fileName As String
        Private ReadOnly _data As Byte()

        Friend Sub New(ByVal source As MsgReader.Outlook.Storage.Attachment)
            _fileName = If(String.IsNullOrEmpty(source.FileName), Nothing, source.FileName)
            _data = source.Data
        End Sub

        ''' <summary>Long file name; Nothing when the message gives none.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return _fileName
            End Get
        End Property

        ''' <summary>Short (8.3) file name. MsgReader already falls back on it when there is no long name,
        ''' so it is the same name as Filename.</summary>
        Public ReadOnly Property ShortFilename As String
            Get
                Return _fileName
            End Get
        End Property

        Public ReadOnly Property Data As Byte()
            Get
                Return _data
            End Get
        End Property

    End Class

End Class
