' Declares queries over GEDObjet and ObjetSysteme records. They cover single lookups, parent and
' child listings, paged detail listings, deleted-object listings, recursive folder walks, and id
' lists selected by convention and criteria. Several listing members take the same three security
' lists: securUnitAdmList, confidentialityLevelList and securUnitAdmGrantReadList. The same
' members take a Parametres passed ByRef, so the callee may replace the caller's reference.
Namespace DAL
    Public Interface IObjetSystemeDAL

        Function GetObjet(ByVal id As Long, ByVal loadAllInfos As Boolean) As GEDObjet

        Function GetParent(ByVal id As Long) As ObjetSysteme

        ''' <summary>
        ''' params is ByRef, so the caller's variable may refer to a different Parametres after the
        ''' call. loadFromIS is Optional and defaults to False.
        ''' </summary>
        Function GetParentListe(ByVal idParent As Long, ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long), ByVal countInTitle As Boolean, ByVal isAdmin As Boolean, ByRef params As Parametres, Optional ByVal loadFromIS As Boolean = False) As ParentListe

        ''' <summary>
        ''' pageIndex comes before pageSize here, and both are Integer, so swapping them compiles
        ''' without complaint. sortOrder is an Int16, and the filters arrive as Strings plus the
        ''' Boolean formsOnlyFilter.
        ''' </summary>
        Function GetDetailParentListe(ByVal idParent As Long, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortColumn As String, ByVal sortOrder As Int16, ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long), ByRef params As Parametres, ByVal filterByObjectType As String, ByVal filterByObjectState As String, ByVal TitleFilter As String, ByVal formsOnlyFilter As Boolean, ByVal filterByUnitAdm As String) As DetailParentListe

        ''' <summary>
        ''' Two Date bounds and two String bounds are passed together with a typeSearch String.
        ''' </summary>
        Function GetDetailObjetSupprimeListe(ByVal conventionID As Long, ByVal typeSearch As String, ByVal dtSearchDe As Date, ByVal dtSearchA As Date, ByVal textSearchDe As String, ByVal textSearchA As String) As DetailParentListe

        ''' <summary>
        ''' This function, its ExportMassif variant and the Count variant share the same eleven
        ''' leading parameters. ExportMassif adds an etat String, and the Count variant returns a
        ''' Long instead of a List(Of Long). DateTime is a value type, so Nothing passed for any
        ''' date bound arrives as DateTime.MinValue.
        ''' </summary>
        Function FetchIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objTypeString As String, ByVal creationDateFrom As DateTime, ByVal creationDateTo As DateTime, ByVal modifiedDateFrom As DateTime, ByVal modifiedDateTo As DateTime, ByVal createdBy As String, ByVal modifiedBy As String, ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As List(Of Long)

        Function FetchIndexableObjectsFromConventionExportMassif(ByVal conventionID As Long, ByVal objTypeString As String, ByVal creationDateFrom As DateTime, ByVal creationDateTo As DateTime, ByVal modifiedDateFrom As DateTime, ByVal modifiedDateTo As DateTime, ByVal createdBy As String, ByVal modifiedBy As String, ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long, ByVal etat As String) As List(Of Long)

        Function FetchCountIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objTypeString As String, ByVal creationDateFrom As DateTime, ByVal creationDateTo As DateTime, ByVal modifiedDateFrom As DateTime, ByVal modifiedDateTo As DateTime, ByVal createdBy As String, ByVal modifiedBy As String, ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As Long

        Function GetEnfantListe(ByVal idParent As Long) As ParentListe

        Function CountObjectsInParent(ByVal idParent As Long, ByVal countAll As Boolean) As Long

        Function GetObjetsSupprimesIDListe(ByVal conventionID As Long) As List(Of Long)

        ''' <summary>
        ''' stateList and excludeTypeList are Int32 arrays. includePrincipalRefTask has no ByVal
        ''' keyword, which in VB still means it is passed by value.
        ''' </summary>
        Function GetObjectsFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long, ByVal stateList() As Int32, ByVal excludeTypeList() As Int32, ByVal includeRefOnTasks As Boolean, includePrincipalRefTask As Boolean) As List(Of ObjetSysteme)

        Function GetSubFoldersFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long) As List(Of Long)

        ''' <summary>
        ''' Takes the same security lists, ByRef Parametres, String filters and formsOnlyFilter as
        ''' GetDetailParentListe. It has no paging, sorting or filterByUnitAdm, and returns the same
        ''' DetailParentListe type.
        ''' </summary>
        Function GetChildrens(ByVal idParent As Long, ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long), ByRef params As Parametres, ByVal filterByObjectType As String, ByVal filterByObjectState As String, ByVal TitleFilter As String, ByVal formsOnlyFilter As Boolean) As DetailParentListe

        ''' <summary>
        ''' filterByObjectType is a String here, like the String filters on the listing members.
        ''' </summary>
        Function GetObjetsByTitle(ByVal conventionID As Long, ByVal title As String, ByVal filterByObjectType As String) As List(Of GEDObjet)

        Function GetObjetsByFilename(ByVal conventionID As Long, ByVal filename As String) As List(Of GEDObjet)

        Function GEDObjectExists(ByVal idObjet As Long) As Boolean

    End Interface
End Namespace
