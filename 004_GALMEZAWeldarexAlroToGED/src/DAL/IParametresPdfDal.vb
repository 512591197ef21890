' Declares persistence for PdfPropertiesParameter records with the same set of members as
' IParametresExifDAL. It also inherits IBaseDal(Of PdfPropertiesParameter).
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL

    Public Interface IParametresPdfDal
        Inherits IBaseDal(Of PdfPropertiesParameter)

#Region " méthodes d'accès aux données "

        ''' <summary>
        ''' The parameter names say Office, but the type here and in UpdateMetadataPdf is
        ''' PdfPropertiesParameter.
        ''' </summary>
        Function SaveMetadataPdf(ByVal newOfficeMetadataParameter As PdfPropertiesParameter) As PdfPropertiesParameter
        Sub UpdateMetadataPdf(ByVal objOfficeMetadataParameter As PdfPropertiesParameter)
        Function FetchAllMetadataPdfParameters() As List(Of PdfPropertiesParameter)
        Function FetchAllActiveMetadataPdfParameters() As List(Of PdfPropertiesParameter)
        Sub DisableAllActivePdfMetadataParameters()
        Function GetNbrActiveMetadataPdfParameters() As Integer

#End Region

    End Interface
End Namespace
