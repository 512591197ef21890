' Declares insert, fetch by id or by physical folder id, list, update and delete for
' LocalisationDeBase. Insert is a Sub and returns no stored object.
Namespace DAL
Public Interface ILocalisationDeBaseDAL

#Region "Methodes"

    Sub InsererUneLocalisationDeBase(ByVal NewLocalisationDeBase As LocalisationDeBase)

    Function ObtenirUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) As LocalisationDeBase

    Function ObtenirUneLocalisationDeBaseList() As LocalisationDeBaseList

    Function ObtenirUneLocalisationDeBaseSelonDosPhys(ByVal idDosPhysique As Long) As LocalisationDeBase

    Sub MettreAJourUneLocalisationDeBase(ByVal oLocalisationDeBase As LocalisationDeBase)

    Sub SupprimerUneLocalisationDeBase(ByVal idLocalisationDeBase As Long)

#End Region

End Interface
End Namespace
