' Business entity pairing a council attachment with a note text; the note starts as an empty
' string rather than Nothing, while the attachment reference starts unset.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass

Namespace Council

    Public Class CouncilAttachmentNote
        Inherits BusinessEntity

        Private _CouncilAttachment As Council_Attachment
        Private _Note As String = String.Empty

        Public Property CouncilAttachment() As Council_Attachment
            Get
                Return _CouncilAttachment
            End Get
            Set(ByVal value As Council_Attachment)
                _CouncilAttachment = value
            End Set
        End Property

        Public Property Note() As String
            Get
                Return _Note
            End Get
            Set(ByVal value As String)
                _Note = value
            End Set
        End Property

    End Class

End Namespace
