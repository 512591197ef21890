Namespace DAL
  ''' <summary>
  ''' Represents the Aurora AlroTo link DAL. Save inserts a new row; Update changes an existing one.
  ''' </summary>
  Public Interface IAuroraAlroToLienDAL

    ''' <summary>
    ''' Retrieves an existing  Aurora GEDLien from the Aurora GEDLien table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToLien(ByVal Id As Long) As AuroraAlroToLien
    ''' <summary>
    ''' Retrieves all of the  Aurora GEDLiens from the Aurora GEDLien table
    ''' </summary>
    ''' <returns></returns>
    Function FetchAuroraAlroToLienList() As Commun.SortableBindingList(Of AuroraAlroToLien)

    ''' <summary>
    ''' Looks a link up by its number string rather than by its numeric Id.
    ''' </summary>
    Function FetchAuroraAlroToLienByNumber(ByVal number As String) As AuroraAlroToLien

    ''' <summary>
    ''' Updates an existing  Aurora GEDLien in the Aurora GEDLien table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub UpdateLAuroraAlroToLien(ByVal obj As AuroraAlroToLien)
    ''' <summary>
    ''' Inserts a new  Aurora GEDLien into the Aurora GEDLien table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub SaveLAuroraAlroToLien(ByVal obj As AuroraAlroToLien)
    ''' <summary>
    ''' Removes an existing  Aurora GEDLien from the Aurora GEDLien table
    ''' </summary>
    ''' <param name="Id"></param>
    Sub DeleteAuroraAlroToLien(ByVal Id As Long)
  End Interface
End Namespace
