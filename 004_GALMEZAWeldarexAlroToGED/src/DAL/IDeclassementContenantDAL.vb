' Declares queries and a state update for Contenant rows: search by a
' DeclassementContenantRecherche, selection from an id list within a convention, and setting one
' container's Etat.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Namespace DAL
Public Interface IDeclassementContenantDAL
    Function ObtenirContenantListselonRequete(ByVal mesValeurs As DeclassementContenantRecherche) As SortableBindingList(Of Contenant)
    ''' <summary>
    ''' alIdContenant is an untyped ArrayList, so the compiler does not check the types of its
    ''' elements.
    ''' </summary>
    Function ObtenirIdContenantADeclasser(ByVal alIdContenant As ArrayList, ByVal idConvention As Long) As SortableBindingList(Of Contenant)
    Function ObtenirIdContenantADetruire(ByVal alIdContenant As ArrayList, ByVal idConvention As Long) As SortableBindingList(Of Contenant)
    Sub MAJEtatContenant(ByVal idContenant As Long, ByVal Etat As Long, ByVal DateReelleModif As Boolean)


End Interface
End Namespace
