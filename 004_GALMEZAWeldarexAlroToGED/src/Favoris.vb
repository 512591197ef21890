''' <summary>
''' classe permettant de regrouper tous les objets pour l'enregistrement dans le cache
''' </summary>
''' <remarks></remarks>
Public Class FavoriteObject
    ''' <summary>id de la convention en cours</summary>
    Public ConventionID As Long
    ''' <summary>liste des id des objets ayant pour parent la convention en cours</summary>
    Public ObjectsID As List(Of Long)
End Class
''' <summary>
''' classe permettant de regrouper tous les dossiers pour l'enregistrement dans le cache
''' </summary>
''' <remarks></remarks>
Public Class FavoriteFolder
    ''' <summary>id de la convention en cours</summary>
    Public ConventionID As Long
    ''' <summary>liste des id des dossiers ayant pour parent la convention en cours</summary>
    Public FoldersID As List(Of Long)
End Class
