' Extends the detail section with a label grid layout: column and line counts, fill order and
' column spacing.
Namespace Business.Controls

    Public Interface IDetailLabel
        Inherits IPGControl, IDetail

        Property ColumnCount As Integer

        Property LineCount As Integer

        Property ColumnDirection As ColumnDirection

        Property ColumnSpacing As Single

    End Interface
End Namespace
