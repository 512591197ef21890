Namespace Constantes.Ged

    ''' <summary>
    ''' The object types that the printed-object reports of MssqlObjetsReportEntityDAL tell apart.
    ''' Each value is the type number stored in OBJET.TYPE; GetImpObjet receives the member name
    ''' as text.
    ''' </summary>
    Public Enum TypeObjet
        FICHIER = 2
        DOCUMENT_PHYSIQUE = 7
        DOSSIER_PHYSIQUE = 8
        EMAIL = 11
    End Enum

End Namespace
