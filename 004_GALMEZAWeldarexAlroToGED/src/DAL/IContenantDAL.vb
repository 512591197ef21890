Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
  ''' <summary>
  ''' Represents the Contenant DAL
  ''' </summary>
  ''' <remarks>Encapsulate the communication with Contenant table</remarks>
  Public Interface IContenantDAL

#Region "Insert"
    ''' <summary>
    ''' Inserts a new level into the Contenant Table
    ''' </summary>
    ''' <param name="unite"></param>
    Sub CreerUnContenant(ByVal unite As Contenant)

#End Region

#Region "Fetch"
    ''' <summary>
    ''' Retrieves an existing Contenant from the Contenant table
    ''' </summary>
    ''' <returns></returns>
    Function ObtenirUnContenant(ByVal id As Long, ByVal loadAllInfos As Boolean) As Contenant
    ''' <summary>
    ''' Get the information about a deleted object by id
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Function ObtenirUnContenantSupprime(ByVal id As Long) As Contenant
    ''' <summary>
    ''' Retrieves all of the Contenant from the Contenant table
    ''' </summary>
    ''' <returns></returns>
    Function GetListeContenantPar(ByVal idConvention As Long, ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant)
    ''' <summary>
    '''  Retrieves all of the Contenant from the Contenant table
    ''' </summary>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    Function ObtenirListeContenantType(ByVal idConvention As Long, TypeContenu As Integer) As SortableBindingList(Of Contenant)
#End Region

#Region "Update"
    ''' <summary>
    ''' Updates an existing Contenant in the Contenant table
    ''' </summary>
    ''' <param name="unite"></param>
    Sub MettreAJourUnContenant(ByVal unite As Contenant)
#End Region

#Region "Delete"
    ''' <summary>
    ''' Removes an existing Contenant from the Contenant table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub SupprimerUnContenant(ByVal obj As GEDObjet)
    ''' <summary>
    ''' Removes an existing Contenant from the Contenant table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub SupprimerUnContenantPermanently(ByVal obj As GEDObjet)
    ''' <summary>
    ''' Restores an existing Contenant from the Contenant table
    ''' </summary>
    ''' <param name="obj"></param>
    Sub RestaurerUnContenant(ByVal obj As GEDObjet)
#End Region

#Region "Research"
    ''' <summary>
    ''' Find containers by
    ''' </summary>
    ''' <param name="typeSearch"></param>
    ''' <param name="textSearch"></param>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    Function FindContainersBy(ByVal typeSearch As String,
                               ByVal textSearch As String,
                               ByVal idConvention As Long,
                               ByVal contentType As String,
                               ByVal securUnitAdmGrantReadList As List(Of Long),
                               ByVal confidentialityLevelList As List(Of Integer),
                               ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant)
    ''' <summary>
    ''' Find conatiners by deposit 
    ''' </summary>
    ''' <param name="textSearch"></param>
    ''' <param name="idConvention"></param>
    ''' <param name="contentType"></param>
    ''' <param name="securUnitAdmGrantReadList"></param>
    ''' <param name="confidentialityLevelList"></param>
    ''' <param name="securUnitAdmList"></param>
    ''' <returns></returns>
    Function FindContainersByDeposit(ByVal textSearch As String,
                                     ByVal idConvention As Long,
                                     ByVal contentType As String,
                                     ByVal securUnitAdmGrantReadList As List(Of Long),
                                     ByVal confidentialityLevelList As List(Of Integer),
                                     ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant)
#End Region
    ''' <summary>
    ''' Retrieves the last Contenant from the Container table
    ''' </summary>
    ''' <returns></returns>
    Function ObtenirSequenceur() As Long
    ''' <summary>
    ''' Get Sequencer Max
    ''' </summary>
    ''' <returns></returns>
    Function ObtenirSequenceurMax() As Long
    ''' <summary>
    ''' Unassociate Location from a Container (update IDLOC column value to zero in Contenant table)
    ''' </summary>
    ''' <param name="idContenant"></param>
    Sub DesassocierLocalisationDuContenant(ByVal idContenant As Long)
    ''' <summary>
    ''' Gets list of containers for a given Sender identifier
    ''' </summary>
    ''' <param name="idExpediteur">Sender identifier</param>
    ''' <returns></returns>
    Function ObtenirListeContenantParExpediteur(ByVal idExpediteur As Long) As SortableBindingList(Of Contenant)
    ''' <summary>
    ''' Find containers by number
    ''' </summary>
    ''' <param name="idConvention"></param>
    ''' <param name="containerType"></param>
    ''' <param name="containerNumber"></param>
    ''' <returns></returns>
    Function FindContainersByNumber(ByVal idConvention As Long, ByVal containerType As String, ByVal containerNumber As String) As Contenant

  End Interface
End Namespace
