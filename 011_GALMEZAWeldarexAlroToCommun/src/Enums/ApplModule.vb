Namespace Enums
    ''' <summary>
    ''' Enumération des modules fonctionnel de l'application
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ApplModule
        ''' <summary>
        ''' This is the only member, and it starts at 1, so 0 names no module.
        ''' </summary>
        CSP = 1
    End Enum
End Namespace
