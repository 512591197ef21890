' Declares fetch, save and bulk delete of Mandatary records. Fetch and delete are keyed by a user
' id and a convention id, and SaveMandatary returns a Mandatary.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

    Public Interface IMandataryDAL
        Function GetAllMandatary(ByVal userId As Long, ByVal mandataryOf As Long, ByVal idConvention As Long) As SortableBindingList(Of Mandatary)
        Function SaveMandatary(ByVal newObject As Mandatary) As Mandatary
        Sub DeleteAllMandatary(ByVal userId As Long, ByVal idConvention As Long, ByVal deleteAllMandatariesOf As Boolean)
    End Interface

End Namespace
