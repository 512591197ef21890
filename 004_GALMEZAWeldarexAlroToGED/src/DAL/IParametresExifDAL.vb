' Declares persistence for ExifMetadataParameter records. It provides a full list, an active-only
' list, an Integer count of active records and a bulk disable that takes no argument.
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
    Public Interface IParametresExifDAL

#Region " méthodes d'accès aux données "
        Function SaveMetadataExif(ByVal newExifMetadataParameter As ExifMetadataParameter) As ExifMetadataParameter
        Sub UpdateMetadataExif(ByVal objExifMetadataParameter As ExifMetadataParameter)
        Function FetchAllMetadataExifParameters() As List(Of ExifMetadataParameter)
        Function FetchAllActiveMetadataExifParameters() As List(Of ExifMetadataParameter)
        Sub DisableAllActiveExifMetadataParameters()
        Function GetNbrActiveMetadataExifParameters() As Integer

#End Region

    End Interface
End Namespace
