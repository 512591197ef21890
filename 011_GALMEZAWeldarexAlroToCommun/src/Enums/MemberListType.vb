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
        ''' <summary>
        ''' Lists by role (CouncilSession.ListOfCouncillors leaves the president out of them).
        ''' </summary>
        Councillor = 6
        GeneralDirector = 7
        Clerk = 8
    End Enum
End Namespace
