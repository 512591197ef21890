' Declares storage of Evenement records and queries over them by entity, user, convention, date,
' approval and a filtered history.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
Public Interface IEvenementDAL

    Function GetEvenement(ByVal evenementID As Long) As Evenement
    Function InsertEvenement(ByVal newEvenement As Evenement) As Evenement
    Sub DeleteEvenement(ByVal evenementID As Long)

    Function GetListeEvenement(ByVal ID As Long, ByVal typeEntite As Commun.GEDEntiteTypes, ByVal typeEventSelect As Integer, ByVal groupTask As Long) As EvenementList
    Function GetListeEvenementUsager(ByVal usager As String) As EvenementList
    Function GetListeEvenementConvention(ByVal conventionID As Long) As EvenementList
    Function GetListEventAfterDate(ByVal date_ As Date, ByVal typeEvent As TypeEvenement, ByVal typeEntite As Commun.GEDEntiteTypes) As EvenementList
    ''' <summary>
    ''' Combines lists of object and event type codes, a user string, a Date range, a maxResults
    ''' limit and an explicit id list. It returns a SortableBindingList instead of an EvenementList.
    ''' </summary>
    Function GetHistoriqueEvenements(ByVal idConvention As Long, ByVal TypesObjet As List(Of Integer), ByVal TypesEven As List(Of Integer), ByVal Usagers As String, ByVal dateModifDe As Date, ByVal dateModifA As Date, ByVal maxResults As Long, ByVal idList As List(Of Long)) As SortableBindingList(Of Evenement)

    Function GetEvenementApprobation(ByVal objectID As Long) As Evenement
    Function GetEvenementApprobationDesapprovation(ByVal objectID As Long) As Evenement

End Interface
End Namespace
