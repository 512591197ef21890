' Declares the message store for the indexation service: list, add, delete one, delete all for a
' convention, delete OCR messages by creation time, and tag a message. It also covers checking
' that an object exists, counting indexation tasks, building messages from a query, and storing
' per-convention indexed and OCR counters.
Imports GALMEZA.Weldarex.AlroTo.Commun

''' -----------------------------------------------------------------------------
''' Project	 : GED.DAL
''' Interface	 : IIndexationServiceMessages
''' -----------------------------------------------------------------------------
Namespace DAL

Public Interface IIndexationServiceMessages

    Function FetchMessageList() As IndexationServiceMessageList
    Sub AddMessage(ByVal objMessage As IndexationServiceMessage)
    Sub DeleteMessage(ByVal messageId As Long)
    Sub DeleteAllMessages(ByVal idConvention As Long)
    Sub DeleteOCRMessage(ByVal dateTimeCreation As Date)
    Sub TagMessage(ByVal messageId As Long)
    Function GEDObjectExists(ByVal objectID As Long) As Boolean
    Function GetNbrIndexationTasks() As Long
    Sub GenerateMessageListFromQuery(ByVal query As String, ByVal indexedConventionList As List(Of Long))
    Sub UpdateIndexedCount(ByVal indexedCount As Long, ByVal idConvention As Long)
    Function GetIndexedCount(ByVal idConvention As Long) As Long
    Sub UpdateOcrCount(ByVal pourcent As Long, ByVal idConvention As Long)
    Function GetOcrCount(ByVal idConvention As Long) As Long

End Interface
End Namespace
