Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Interfaces.Objects
    Public Interface IPhysicalFolderFacade

        ''' <summary>
        ''' The four leading Boolean flags share one type, so positional arguments can be swapped
        ''' without a compile error, and named arguments keep them distinct.
        ''' </summary>
        Function CloneDossierPhys(copyMetadata As Boolean, copyReference As Boolean, copyLocalisation As Boolean, copyDocPhys As Boolean, objDossier As DossierPhysique, objSession As DALSession, params As GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres) As Long

    End Interface
End Namespace
