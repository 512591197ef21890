' Declares persistence for ContenuSommaire: fetch, create, update, delete, permanent delete and
' restore, plus listing by container, with a separate variant for the Supprime state. The
' delete-family calls take the GEDObjet base type.
Namespace DAL

Public Interface IContenuSommaireDAL

#Region "   Méthodes   "

    Function ObtenirUnContenuSommaire(ByVal id As Long, ByVal loadAllInfos As Boolean) As ContenuSommaire
    Function ObtenirUnContenuSommaireSupprime(ByVal id As Long) As ContenuSommaire
    Sub SupprimerUnContenuSommaire(ByVal obj As GEDObjet)
    Sub SupprimerUnContenuSommairePermanently(ByVal obj As GEDObjet)
    Sub RestaurerUnContenuSommaire(ByVal obj As GEDObjet)
    Sub CreerUnContenuSommaire(ByVal unite As ContenuSommaire)
    Sub MettreAJourUnContenuSommaire(ByVal unite As ContenuSommaire)
    ''' <summary>
    ''' Takes two administrative unit id lists and a list of confidentiality levels, while the
    ''' Supprime variant on the next line takes only the container id.
    ''' </summary>
    Function GetListeContenuSommaireParContenant(ByVal idContenant As Long, ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As Commun.SortableBindingList(Of ContenuSommaire)
    Function GetListeContenuSommaireParContenantSupprime(ByVal idContenant As Long) As Commun.SortableBindingList(Of ContenuSommaire)

    Function ObtenirNbrContenuSommaireParContenant(ByVal idContenant As Long) As Long

    ''' <summary>
    ''' Answers through its Boolean result and also fills objTitle and codeTitle ByRef, so callers
    ''' must pass variables whose values can be replaced.
    ''' </summary>
    Function CanDeleteClassificationCode(ByVal idCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean

#End Region

End Interface
End Namespace
