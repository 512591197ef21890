' Distinguishes reports, which are 2, from labels, which are 1.
Namespace Business

    Public Enum ReportType
        Report = 2
        Label = 1
    End Enum
End Namespace
