Namespace Enums
    ''' <summary>
    ''' L'enumération pour savoir quelle type de générateur appeler
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ReportGeneratorType
        ''' <summary>
        ''' Values start at 1, so a default 0 selects no generator.
        ''' </summary>
        LabelPhysicalFile = 1
        ReportPhysicalFile = 2
        LabelContainerFile = 3
    End Enum
End Namespace
