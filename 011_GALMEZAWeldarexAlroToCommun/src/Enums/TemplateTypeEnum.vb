Namespace Enums
    ''' <summary>
    ''' L'énumération des types des documents Templates
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TemplateTypeEnum
        ''' <summary>
        ''' Blanc is 0, so an unset template type reads as Blanc.
        ''' </summary>
        Blanc = 0
        Schedule = 1
        Diary = 2
        Resolution = 3
        PV = 4
        Other = 5
    End Enum
End Namespace
