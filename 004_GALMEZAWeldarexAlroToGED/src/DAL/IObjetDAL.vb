' Declares operations on GEDObjet records. FetchObjet, UpdateObjet, SaveObjet, DeleteObjet,
' DeleteObjetPermanently, RestoreObjet and UpdateViewingDate are Subs that take a GEDObjet and
' return nothing. Any effect they have therefore lands on the passed object or in storage. The
' remaining members work on Long ids.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace DAL
    Public Interface IObjetDAL
        ''' <summary>
        ''' FetchObjet is a Sub with no return value. The overload that follows adds a loadAllInfos
        ''' Boolean.
        ''' </summary>
        Sub FetchObjet(ByVal objObjet As GEDObjet)

        Sub FetchObjet(ByVal objObjet As GEDObjet, ByVal loadAllInfos As Boolean)

        ''' <summary>
        ''' Both Booleans are Optional and default to True. A call that passes only the object
        ''' therefore passes True for both updateDates and updateCalender.
        ''' </summary>
        Sub UpdateObjet(ByVal objObjet As GEDObjet, Optional ByVal updateDates As Boolean = True, Optional ByVal updateCalender As Boolean = True)

        Sub SaveObjet(ByVal newObjet As GEDObjet)

        Sub DeleteObjet(ByVal obj As GEDObjet)

        Sub DeleteObjetPermanently(ByVal obj As GEDObjet)

        Sub RestoreObjet(ByVal obj As GEDObjet)

        Function GetConventionID(ByVal objectID As Long) As Long

        Function HasChildren(ByVal objectID As Long) As Boolean

        Sub UpdateIdConvention(ByVal idConv As Long, ByVal id As Long)

        Sub UpdateContentDatesOfParent(ByVal idParent As Long, ByVal contenuConsulteLe As DateTime, ByVal contenuConsultePar As String, ByVal contenuModifieLe As DateTime, ByVal contenuModifiePar As String)

        Sub UpdateViewingDate(ByVal objObjet As GEDObjet)

        ''' <summary>
        ''' Returns an Integer rather than a Boolean. It takes the object id, the title, an Integer
        ''' type and an admin unit id.
        ''' </summary>
        Function CheckDuplicateObject(ByVal objetId As Long, ByVal titreObjet As String, ByVal typeObjet As Integer, idUniteAdmin As Long) As Integer

        Function IsParentExist(ByVal idParent As Long) As Boolean
    End Interface
End Namespace
