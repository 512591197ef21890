Namespace Interfaces.Form
    ''' <summary>
    ''' Pairs a name with a string value, and both can be set.
    ''' </summary>
    Public Interface IPDFControlsValues

        Property Name() As String
        Property Value() As String

    End Interface
End Namespace
