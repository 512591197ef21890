Namespace DAL
  ''' <summary>
  ''' Represents the Aurora AlroTo metadata DAL. Save inserts and Update changes an existing row.
  ''' FetchAuroraAlroToMetadonneeListByLien limits the list to one link id, while
  ''' FetchAuroraAlroToMetadonneeList returns every row.
  ''' </summary>
  Public Interface IAuroraAlroToMetadonneeDAL
    ''' <summary>
    ''' Retrieves an existing  Aurora GEDMetadonnee from the Aurora GEDMetadonnee table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToMetadonnee(ByVal Id As Long) As AuroraAlroToMetadonnee
    ''' <summary>
    ''' Retrieves all of the  Aurora GEDMetadonnees from the Aurora GEDMetadonnee table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToMetadonneeList() As Commun.SortableBindingList(Of AuroraAlroToMetadonnee)

    ''' <summary>
    ''' Retrieves all of the  Aurora GEDMetadonnees from the Aurora GEDMetadonnee table With idLien
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToMetadonneeListByLien(ByVal idLien As Long) As Commun.SortableBindingList(Of AuroraAlroToMetadonnee)
    ''' <summary>
    ''' Updates an existing  Aurora GEDMetadonnee in the Aurora GEDMetadonnee table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub UpdateAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee)
    ''' <summary>
    ''' Inserts a new  Aurora GEDMetadonnee into the Aurora GEDMetadonnee table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub SaveAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee)
    ''' <summary>
    ''' Removes an existing  Aurora GEDMetadonnee from the Aurora GEDMetadonnee table
    ''' </summary>
    ''' <param name="Id"></param>
    Sub DeleteAuroraAlroToMetadonnee(ByVal Id As Long)
  End Interface
End Namespace
