Namespace Enums
    ''' <summary>
    ''' L'enumeration des types des phrase clés
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum KeyPhraseTypeEnum As Integer
        All = 0
        CommentBefore = 1
        CommentAfter = 2
        ''' <summary>
        ''' PersonalNote is 3 here but 1 in NoteTypeEnum, so do not cast between them.
        ''' </summary>
        PersonalNote = 3
    End Enum
End Namespace
