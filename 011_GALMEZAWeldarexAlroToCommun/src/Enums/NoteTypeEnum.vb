Namespace Enums
    ''' <summary>
    ''' L'énumération des types des notes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum NoteTypeEnum As Integer
        ''' <summary>
        ''' NotAChoice (0) is no note type; the real types start at 1.
        ''' </summary>
        NotAChoice = 0
        PersonalNote = 1 'Note personelle
        ByItemBefore = 2 'Note par item avant
        ByItemAfter = 3 'Note par item après
        MemberNote = 4 'Note propre à un membre
    End Enum
End Namespace
