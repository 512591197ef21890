Namespace Enums
    ''' <summary>
    ''' C'est un enumeration pour génèrer des résolutions
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GenerateResolutionByEnum As Integer
        ''' <summary>
        ''' Values start at 1, so an unset field holds 0, which is no member.
        ''' </summary>
        Council = 1
        Schedule = 2
    End Enum
End Namespace
