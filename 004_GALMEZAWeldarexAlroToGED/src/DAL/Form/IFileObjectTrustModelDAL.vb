Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL.Form
    ''' <summary>
    ''' Links objects to trust models and records approvals on top of the base DAL.
    ''' </summary>
    Public Interface IFileObjectTrustModelDAL
        Inherits Commun.DAL.IBaseDal(Of GED.Form.FileObjectTrustModel)
        ''' <summary>
        ''' Approbation le modèle de confiance d'un formulaire par un utilisateur donné.
        ''' </summary>
        ''' <param name="Id">Correspondant à Id_Object.</param>
        ''' <param name="iDDelegateuserApproving">Correspondant à Id_User.</param>
        ''' <param name="rankLevelApprover">Correspondant à IsValidated.</param>
        Sub Approve(ByVal Id As Long, ByVal iDDelegateuserApproving As Long, ByVal rankLevelApprover As Boolean)

        ''' <summary>
        ''' Unlike Approve, the rank here is passed as a Long, not a Boolean.
        ''' </summary>
        Sub Disapprove(ByVal idobject As Long, ByVal approverRank As Long)

        Function GetTrustList(ByVal IdObject As Long) As Commun.SortableBindingList(Of GED.Form.FileObjectTrustModel)

        Function IsFormInApproveProcess(ByVal objectID As Long) As Boolean

        Function IsApproveProcessStarted(ByVal objectID As Long) As Boolean

        ''' <summary>
        ''' Filters by convention and user, whereas GetTrustList filters by object only.
        ''' </summary>
        Function GetTrustListForUser(ByVal idConvention As Long, ByVal idUser As Long) As SortableBindingList(Of GED.Form.FileObjectTrustModel)
        ''' <summary>
        ''' Yields form IDs only, not entities.
        ''' </summary>
        Function GetListIdFormsUsingTrustModel(ByVal idModel As Long) As Generic.List(Of Long)

        ''' <summary>
        ''' Builds the link from two IDs and returns the resulting entity.
        ''' </summary>
        Overloads Function Save(idObject As Long, idTrustModel As Long) As GED.Form.FileObjectTrustModel
    End Interface
End Namespace
