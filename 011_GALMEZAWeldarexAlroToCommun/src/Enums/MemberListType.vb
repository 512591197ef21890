Namespace Enums
    ''' <summary>
    ''' Statuts de présence d'un membre
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MemberListType As Integer
        ''' <summary>
        ''' AllMembers is 0, so an unset value selects every member.
        ''' </summary>
        AllMembers = 0
        PresentMembers = 1
        AbsentMembers = 2
        MembersAbstention = 3
        MembersFor = 4
        MembersAgainst = 5
    End Enum
End Namespace
