' Enumerations for access control: rights, identity and secured-object kinds, grant or deny,
' transmission to children, and an internal evaluation outcome.
Namespace ACL
    Public Enum PermissionType As Integer
        AUCUNE = -1
        ''' <summary>
        ''' LECTURE to AJOUT are distinct bits, so rights combine with Or: LECTURE Or AJOUT gives 9.
        ''' </summary>
        LECTURE = 1
        MODIFICATION = 2
        DESTRUCTION = 4
        AJOUT = 8
    End Enum

    Public Enum IdentiteType As Integer
        USAGER = 0
        GROUPE = 1
    End Enum

    Public Enum ObjetSecureType As Integer
        OBJET = 0
        DOSSIER = 1
    End Enum

    Public Enum PermissionMode
        DENY = 0
        GRANT = 1
    End Enum

    ''' <summary>
    ''' Le mode de transmission des infos d'un objet vers ses enfants
    ''' </summary>
    Public Enum TransmissionMode As Integer
        DOSSIER = 1
        OBJETS = 2
        SOUSDOSSIERS = 4
    End Enum

    Friend Enum PermissionEvaluation
        GRANTED = 0
        DENIED = 1
        NOMATCH = 2
    End Enum

End Namespace
