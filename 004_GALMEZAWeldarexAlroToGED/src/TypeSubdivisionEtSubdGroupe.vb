''' <summary>
''' Turns subdivision-type codes into localized labels from the resources and builds the rows for a
''' picker list. ChercherDescriptionTypeSubdivision compares the integer with each enum value and
''' returns an empty string for anything outside 0 to 3. ChercherListeTypeSubdivision returns a
''' table whose "text" column holds the label and whose "value" column holds the enum's integer as a
''' string. The rows are not in numeric order: ChoisirType comes first ("3"), then Nominative ("1"),
''' Spécifique ("2") and Uniforme ("0"). Parsing a "value" back to an integer gives a valid argument
''' for ChercherDescriptionTypeSubdivision.
''' </summary>
Public Class TypeSubdivisionEtSubdGroupe
    Public Enum TypeDeSubdivision
        Uniforme = 0
        Nominative = 1
        Spécifique = 2
        ChoisirType = 3
    End Enum

    Public Shared Function ChercherDescriptionTypeSubdivision(ByVal NoType As Integer) As String
        Dim DescriptionType As String

        DescriptionType = String.Empty
        Select Case NoType
            Case TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Uniforme
                DescriptionType = My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeUniforme
            Case TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Nominative
                DescriptionType = My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeNominative
            Case TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Spécifique
                DescriptionType = My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeSpecifique
            Case TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.ChoisirType
                DescriptionType = My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeChoisir
        End Select

        Return DescriptionType
    End Function

    Public Shared Function ChercherListeTypeSubdivision() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add("text")
        dt.Columns.Add("value", GetType(String))
        dt.Rows.Add(New Object() {My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeChoisir, CInt(TypeDeSubdivision.ChoisirType).ToString})
        dt.Rows.Add(New Object() {My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeNominative, CInt(TypeDeSubdivision.Nominative).ToString})
        dt.Rows.Add(New Object() {My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeSpecifique, CInt(TypeDeSubdivision.Spécifique).ToString})
        dt.Rows.Add(New Object() {My.Resources.TypeSubdivisionEtSubdGroupe.DDTypeUniforme, CInt(TypeDeSubdivision.Uniforme).ToString})

        Return dt
    End Function
End Class
