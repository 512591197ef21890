Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Namespace DAL
''' <summary>
''' Basic operations come from IBaseDal(Of FicheDescriptive); only owner lookup and the
''' delete/restore variants are declared here.
''' </summary>
Public Interface IFicheDescriptiveDAL
    Inherits IBaseDal(Of FicheDescriptive)

#Region "Methodes"

    ''' <summary>
    ''' Finds the descriptive sheet through the id of the object that owns it.
    ''' </summary>
    Function GetByObjetProprietaire(ByVal ObjetIDProprietaire As Long) As FicheDescriptive


    ' Méthode(s) permettant de manipuler la suppression de la FicheDescriptive et ces relations de manière permanente 
    ' (situation de test automatiques)
    Sub DeleteFicheDescriptive(ByVal obj As GEDObjet)


    Sub DeleteFicheDescriptivePermanently(ByVal obj As GEDObjet)
    Sub RestoreFicheDescriptive(ByVal obj As GEDObjet)

#End Region

End Interface
End Namespace
