' Declares persistence and search for RegleConservation records. Single lookups go by id or by
' code within a convention, and listings go by criterion, by convention or with no convention.
' There are also paged finds by code, title or admin unit group, and unpaged delay-list finds.
Namespace DAL
    Public Interface IRegleConservationDAL

        Function GetRegleConservation(ByVal regleID As Long) As RegleConservation

        ''' <summary>
        ''' Returns a RegleConservation object despite the Id in its name.
        ''' GetIdRegleConservationMinuscule takes the same parameters.
        ''' </summary>
        Function GetIdRegleConservation(ByVal regleCode As String, ByVal idConvention As Long) As RegleConservation

        Function GetIdRegleConservationMinuscule(ByVal regleCode As String, ByVal idConvention As Long) As RegleConservation

        Sub UpdateRegleConservation(ByVal regle As RegleConservation)

        Function InsertRegleConservation(ByVal newRegleConservation As RegleConservation) As RegleConservation

        Sub DeleteRegleConservation(ByVal reglID As Long)

        ''' <summary>
        ''' criteria is of type RegleConservationList.Critere, a type nested in
        ''' RegleConservationList, and is passed with a Long id.
        ''' </summary>
        Function GetListeRegleConservationByCriteria(ByVal idCriteria As Long, ByVal criteria As RegleConservationList.Critere) As RegleConservationList

        Function GetListeRegleConservationSansConvention() As RegleConservationList

        Function GetListeReglesDelaisParConvention(ByVal idconvention As Long) As RegleConservationDelaisList

        ''' <summary>
        ''' pageSize comes before pageIndex here and on the three FindReglesBy siblings, which is
        ''' the reverse of GetDetailParentListe. Both are Integer, so swapping them compiles without
        ''' complaint. totalRecords is ByRef.
        ''' </summary>
        Function FindReglesBy(ByVal typeSearch As String, ByVal value As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As RegleConservationList

        Function FindReglesByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As RegleConservationList

        Function FindReglesByTitre(ByVal Titre As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As RegleConservationList

        Function FindReglesByGrpUniteAdm(ByVal grpUniteSAdm As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As RegleConservationList

        ''' <summary>
        ''' The delay-list finds put idconvention first and have no paging, unlike the FindReglesBy
        ''' group, where it comes last.
        ''' </summary>
        Function FindReglesDelaisByCode(ByVal idconvention As Long, ByVal Code As String) As RegleConservationDelaisList

        Function FindReglesDelaisByTitre(ByVal idconvention As Long, ByVal Titre As String) As RegleConservationDelaisList

        Function FindReglesDelaisByNoCalendrier(ByVal idconvention As Long, ByVal noCalendrier As String) As RegleConservationDelaisList

        ''' <summary>
        ''' Takes a List(Of Long) of convention ids rather than a single id, and returns Strings.
        ''' </summary>
        Function GetIntervalRulerCode(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String)

        ''' <summary>
        ''' Returns a Boolean and also writes objTitle back through ByRef.
        ''' </summary>
        Function CanDeleteRegleConservation(ByVal IdRegle As Long, ByRef objTitle As String) As Boolean

        ''' <summary>
        ''' Returns a CodeClassificationList rather than rules, from the same typeSearch and
        ''' textSearch pair that FindReglesBy uses.
        ''' </summary>
        Function GetCodeClassListByRegle(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As CodeClassificationList

    End Interface
End Namespace
