Namespace Enums
    ''' <summary>
    ''' Enumération des objets à dedéclassifier
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ObjectsToDowngradeEnum
        ''' <summary>
        ''' Values are sparse (2, 8, 11, 13, 15), so do not renumber them.
        ''' </summary>
        Fichier = 2
        DossierPhysique = 8
        Email = 11
        DossierGID = 13
        Dossier365 = 15
    End Enum
End Namespace
