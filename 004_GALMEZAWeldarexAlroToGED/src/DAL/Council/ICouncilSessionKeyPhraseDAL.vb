' Data access contract for council session key phrases, adding a read of all phrases of one
' KeyPhraseTypeEnum value within a convention id.
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace DAL.Council
    Public Interface ICouncilSessionKeyPhraseDAL
        Inherits Commun.DAL.IBaseDal(Of CouncilSession_KeyPhrase)

#Region "Get"
        Function GetByType(ByVal type As Commun.Enums.KeyPhraseTypeEnum, ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_KeyPhrase)
#End Region

    End Interface
End Namespace
