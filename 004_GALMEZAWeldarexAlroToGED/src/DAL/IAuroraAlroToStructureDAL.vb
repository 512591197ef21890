Namespace DAL
  ''' <summary>
  ''' Represents the Aurora AlroTo structure DAL, with the same shape as the metadata DAL. Save
  ''' inserts and Update changes an existing row. FetchAuroraAlroToStructureListByLien limits the
  ''' list to one link id.
  ''' </summary>
  Public Interface IAuroraAlroToStructureDAL
    ''' <summary>
    ''' Retrieves an existing  Aurora GEDStructure from the Aurora GEDStructure table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToStructure(ByVal Id As Long) As AuroraAlroToStructure
    ''' <summary>
    ''' Retrieves all of the  Aurora GEDStructures from the Aurora GEDStructure table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToStructureList() As Commun.SortableBindingList(Of AuroraAlroToStructure)
    ''' <summary>
    ''' Retrieves all of the  Aurora GEDStructures from the Aurora GEDStructure table With idLien
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToStructureListByLien(ByVal idLien As Long) As Commun.SortableBindingList(Of AuroraAlroToStructure)
    ''' <summary>
    ''' Updates an existing  Aurora GEDStructure in the Aurora GEDStructure table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub UpdateAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure)
    ''' <summary>
    ''' Inserts a new  Aurora GEDStructure into the Aurora GEDStructure table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub SaveAuroraAlroToStructure(ByVal obj As AuroraAlroToStructure)
    ''' <summary>
    ''' Removes an existing  Aurora GEDStructure from the Aurora GEDStructure table
    ''' </summary>
    ''' <param name="Id"></param>
    Sub DeleteAuroraAlroToStructure(ByVal Id As Long)
  End Interface
End Namespace
