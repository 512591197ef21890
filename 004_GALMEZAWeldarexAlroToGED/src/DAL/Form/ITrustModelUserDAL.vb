' Declares trust model user data access without inheriting the shared base contract. It has a
' single-item save, and batch save, listing and bulk delete that are each scoped by one id.
Namespace DAL.Form

    Public Interface ITrustModelUserDAL

        Function Save(ByVal TrustModelUser As GED.Form.TrustModelUser) As GED.Form.TrustModelUser
        Function SaveAll(ByVal list As Commun.SortableBindingList(Of GED.Form.TrustModelUser), ByVal objectID As Long) As Boolean
        Function GetAll(ByVal idModel As Long) As Commun.SortableBindingList(Of GED.Form.TrustModelUser)
        Function DeleteAll(ByVal idModel As Long) As Boolean

    End Interface


End Namespace
