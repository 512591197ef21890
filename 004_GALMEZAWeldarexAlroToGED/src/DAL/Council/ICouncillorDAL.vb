' Data access contract for councillors, adding a filtered search overload to the generic base
' operations.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncillorDAL
        Inherits IBaseDal(Of Councillor)

#Region "Get"
        ''' <summary>
        ''' councilSessionID defaults to 0 when omitted; the nullable date is passed with the
        ''' manageInactiveDate flag.
        ''' </summary>
        Overloads Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal manageInactiveDate As Boolean, ByVal dateToValidateInactiveCoucillor? As Date,
                        Optional ByVal councilSessionID As Long = 0) As Commun.SortableBindingList(Of Councillor)
#End Region

    End Interface
End Namespace
