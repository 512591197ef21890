Namespace DAL
  ''' <summary>
  ''' Represents the Calendrier DAL
  ''' </summary>
  ''' <remarks>Encapsulate the communication with Calendrier table</remarks>
  Public Interface ICalendrierDAL

#Region "Insert"
    ''' <summary>
    ''' Inserts a new level into the Calendrier Table
    ''' </summary>
    ''' <param name="newCalendrier"></param>
    Function InsertCalendrier(ByVal newCalendrier As Calendrier) As Calendrier
#End Region

#Region "Fetch"
    ''' <summary>
    ''' Retrieves an existing Calendrier from the Calendrier table
    ''' </summary>
    ''' <returns></returns>
    Function FetchCalendrier(ByVal IDObjet As Long) As Calendrier

#End Region

#Region "Update"
    ''' <summary>
    ''' Updates an existing Calendrier in the Calendrier table
    ''' </summary>
    ''' <param name="objCalendrier"></param>
    Sub UpdateCalendrier(ByVal objCalendrier As Calendrier)

#End Region

#Region "Delete"
    ''' <summary>
    ''' Removes an existing Calendrier from the Calendrier table
    ''' </summary>
    ''' <param name="IdObjet"></param>
    Sub DeleteCalendrier(ByVal IdObjet As Long)
    ''' <summary>
    ''' Removes an existing Calendrier from the Calendrier table
    ''' </summary>
    ''' <param name="IdObjet"></param>
    Sub DeleteCalendrierPermanently(ByVal IdObjet As Long)
#End Region
    ''' <summary>
    ''' Update State Calendar from Physical Folder
    ''' </summary>
    ''' <param name="idDossierPhysique"></param>
    ''' <param name="Etat"></param>
    Sub MAJEtatDossierPhysiqueDansTableCalendrier(ByVal idDossierPhysique As Long, ByVal Etat As Long)
    ''' <summary>
    ''' Retrieves the sequence NUMBER From the COUNTER TABLE
    ''' </summary>
    ''' <param name="IDCode"></param>
    ''' <param name="selectMaxGlobal"></param>
    ''' <returns></returns>
    Function GetNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, Optional ByVal selectMaxGlobal As Boolean = False) As DataTable

    ''' <summary>
    ''' Retrieves the next sequence number of the calendar
    ''' </summary>
    ''' <param name="IDCode"></param>
    ''' <param name="IDSubdUniforme"></param>
    ''' <param name="IDSubdNominative"></param>
    ''' <param name="IDSubdSpecifique"></param>
    ''' <param name="MasqueSequence"></param>
    ''' <param name="selectMaxGlobal"></param>
    ''' <returns></returns>
    Function GetNextNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, ByVal MasqueSequence As String, Optional ByVal selectMaxGlobal As Boolean = False) As String

    ''' <summary>
    ''' Checks if a rule can be deleted
    ''' </summary>
    ''' <param name="IDRegle"></param>
    ''' <param name="objTitle"></param>
    ''' <returns></returns>
    Function CanDeleteRuler(ByVal IDRegle As Long, ByRef objTitle As String) As Boolean
    ''' <summary>
    ''' Check if the Classification code can be deleted
    ''' </summary>
    ''' <param name="IDCode"></param>
    ''' <param name="objTitle"></param>
    ''' <param name="codeTitle"></param>
    ''' <returns></returns>
    Function CanDeleteClassificationCode(ByVal IDCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean
    ''' <summary>
    ''' Change the old Rule to a new one wherever it's used in the Calendar table
    ''' </summary>
    ''' <param name="idOldRule"></param>
    ''' <param name="idNewRule"></param>
    ''' <param name="idCodeClassification"></param>
    ''' <param name="etatCalendrier"></param>
    Sub ChangeRulesInCalendar(ByVal idOldRule As Long, ByVal idNewRule As Long, ByVal idCodeClassification As Long, ByVal etatCalendrier As Integer)
    ''' <summary>
    ''' Returns a sortable list of Calendrier objects (CalendrierList)
    ''' </summary>
    ''' <param name="IDCodeClass"></param>
    ''' <param name="etat"></param>
    ''' <returns></returns>
    Function FetchCalendrierListSelonCodeClassList(ByVal IDCodeClass As Long, ByVal etat As String) As CalendrierList
    ''' <summary>
    ''' Returns a sortable list of Calendrier objects (CalendrierList)
    ''' </summary>
    ''' <param name="IDCodeClass"></param>
    ''' <returns></returns>
    Function FetchCalendrierListSelonCodeClassRegleList(ByVal IDCodeClass As Long, ByVal IDRegle As Long) As CalendrierList

    ''' <summary>
    ''' Sets the classification code of the calendar entry for an object. The code id comes first
    ''' and the object id second, which is the reverse of most methods here. Both are Long, so
    ''' swapped arguments still compile and update the wrong row.
    ''' </summary>
    Sub UpdateIDClassificationCalendrier(ByVal IDCodeClass As Long, ByVal IDObject As Long)

  End Interface
End Namespace
