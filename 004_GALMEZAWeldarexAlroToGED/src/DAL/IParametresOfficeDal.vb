Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL

	''' <summary>
	''' Same member shape as IParametresPdfDal, for OfficePropertiesParameter.
	''' </summary>
	Public Interface IParametresOfficeDal
		Inherits IBaseDal(Of OfficePropertiesParameter)

#Region " méthodes d'accès aux données "

		''' <summary>
		''' Returns an OfficePropertiesParameter, unlike UpdateMetadataOffice, so callers should
		''' keep the returned object after saving.
		''' </summary>
		Function SaveMetadataOffice(ByVal newOfficeMetadataParameter As OfficePropertiesParameter) As OfficePropertiesParameter
		Sub UpdateMetadataOffice(ByVal objOfficeMetadataParameter As OfficePropertiesParameter)
		Function FetchAllMetadataOfficeParameters() As List(Of OfficePropertiesParameter)
		''' <summary>
		''' Unlike FetchAllMetadataOfficeParameters, limits the list to the active parameters.
		''' </summary>
		Function FetchAllActiveMetadataOfficeParameters() As List(Of OfficePropertiesParameter)
		''' <summary>
		''' Takes no argument, so it acts on every active Office parameter at once.
		''' </summary>
		Sub DisableAllActiveOfficeMetadataParameters()
		''' <summary>
		''' Gives the active count without fetching the list.
		''' </summary>
		Function GetNbrActiveMetadataOfficeParameters() As Integer

#End Region

	End Interface
End Namespace
