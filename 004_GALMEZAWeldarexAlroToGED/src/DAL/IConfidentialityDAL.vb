Namespace DAL
  ''' <summary>
  ''' Represents the Confidentiality DAL
  ''' </summary>
  ''' <remarks>Encapsulate the communication with Confidentialite table</remarks>
  Public Interface IConfidentialityDAL

#Region "Fetch"
    ''' <summary>
    ''' Gets a confidentiality by his ID
    ''' </summary>
    ''' <param name="IDConfidentiality">The ID of confidentiality</param>
    ''' <returns>Return the confidentiality</returns>
    Function FetchConfidentiality(ByVal IDConfidentiality As Long) As Confidentiality
    ''' <summary>
    ''' Delete a confidentiality by his ID
    ''' </summary>
    ''' <param name="IDConfidentiality">The ID</param>
    Sub DeleteConfidentiality(ByVal IDConfidentiality As Long)
    ''' <summary>
    ''' Create a new confidentiality on database
    ''' </summary>
    ''' <param name="NewConfidentiality">The new confidentiality</param>
    Function InsertConfidentiality(ByVal NewConfidentiality As Confidentiality) As Confidentiality
    ''' <summary>
    ''' Update a confidentiality
    ''' </summary>
    ''' <param name="ObjConfidentiality"></param>
    Sub UpdateConfidentiality(ByVal ObjConfidentiality As Confidentiality)
    ''' <summary>
    ''' Get all confidentialities
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FetchConfidentialityList() As ConfidentialityList
    ''' <summary>
    ''' Create a datareader from Confidentialite table
    ''' </summary>
    ''' <returns>The datareader</returns>
    ''' <remarks></remarks>
    Function FetchConfidentialityReader() As IDataReader

    ''' <summary>
    ''' get Confidentialite of Level passed as parameter
    ''' </summary>
    ''' <param name="Level"></param>
    ''' <returns>Instance of confidentiality</returns>
    Function FetchConfidentialityByLevel(ByVal Level As Integer) As Confidentiality
#End Region


  End Interface

End Namespace
