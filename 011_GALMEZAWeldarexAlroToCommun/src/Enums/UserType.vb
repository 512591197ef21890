Namespace Enums
    ''' <summary>
    ''' L'énumération des types des usagers
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum UserType As Integer
        ''' <summary>
        ''' None is 0, so a default UserType field reads as None.
        ''' </summary>
        None = 0
        Administrator = 1
        Standard = 2
        ViewingOnly = 3
        Member = 4
        ''' <summary>
        ''' Consultation restricted further than ViewingOnly; the lowest type a group can give.
        ''' </summary>
        RestrictedViewing = 5
    End Enum
End Namespace
