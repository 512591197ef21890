Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    ''' <summary>
    ''' GetIDCouncilSessionForObjectIds takes the object ids as one String and returns a single
    ''' Long. GetCouncilSessionListInFuture filters against cutoffDate.
    ''' </summary>
    Public Interface ICouncilSessionDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession)
        ''' <summary>
        ''' Returns sessions for one convention id as a SortableBindingList, so the result can be
        ''' bound and sorted directly; what the two Boolean flags change is left to the implementing
        ''' class.
        ''' </summary>
        Function GetCouncilSessionReport(ByVal idConvention As Long, ByVal withDtl As Boolean, ByVal asForm As Boolean) As Commun.SortableBindingList(Of CouncilSession)
        Function GetCouncilSessionListInFuture(ByVal idConvention As Long, ByVal cutoffDate As Date, ByVal withIdObjetMinutes As Boolean) As Commun.SortableBindingList(Of CouncilSession)
        ''' <summary>
        ''' Returns only a Boolean for a single object id, not the matching sessions.
        ''' </summary>
        Function IsFormIncludeInCouncilWithGeneratedResolutions(ByVal idObject As Long) As Boolean
        Function GetIDCouncilSessionForObjectIds(ByVal objectIds As String) As Long
        ''' <summary>
        ''' Returns bare Long ids in a List, not CouncilSession objects, for one convention id.
        ''' </summary>
        Function GetAllFolderID(ByVal idConvention As Long) As List(Of Long)
        Function GetAllInCustomView(idConvention As Long) As Commun.SortableBindingList(Of CouncilSession)
        ''' <summary>
        ''' Returns a single CouncilSession for an object id.
        ''' </summary>
        Function GetCouncilByIdObjectMinutes(ByVal idObject As Long) As CouncilSession
    End Interface

End Namespace
