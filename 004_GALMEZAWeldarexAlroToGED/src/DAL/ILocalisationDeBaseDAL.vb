Namespace DAL
Public Interface ILocalisationDeBaseDAL

#Region "Methodes"

    ''' <summary>
    ''' Insert returns nothing, so the caller keeps the instance it passed in.
    ''' </summary>
    Sub InsererUneLocalisationDeBase(ByVal NewLocalisationDeBase As Commun.LocalisationDeBase)

    Function ObtenirUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) As Commun.LocalisationDeBase

    Function ObtenirUneLocalisationDeBaseList() As Commun.LocalisationDeBaseList

    ''' <summary>
    ''' Looked up from the physical folder id rather than its own id.
    ''' </summary>
    Function ObtenirUneLocalisationDeBaseSelonDosPhys(ByVal idDosPhysique As Long) As Commun.LocalisationDeBase

    Sub MettreAJourUneLocalisationDeBase(ByVal oLocalisationDeBase As Commun.LocalisationDeBase)

    Sub SupprimerUneLocalisationDeBase(ByVal idLocalisationDeBase As Long)

#End Region

End Interface
End Namespace
