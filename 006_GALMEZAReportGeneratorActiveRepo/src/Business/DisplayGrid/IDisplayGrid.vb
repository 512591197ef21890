' Describes one report or label entry for a listing grid: its title, id, ReportType, display text,
' file stream, model type and a free Tag.
Namespace Business.DisplayGrid

    Public Interface IDisplayGrid

        Property Title As String

        Property Id As Long

        Property Type As ReportType

        ReadOnly Property TypeDisplay As String

        Property File As IO.Stream

        Property Tag As Object

        Property ModelType As String

    End Interface
End Namespace
