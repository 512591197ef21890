Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Interfaces.Form
    Public Interface IFormFacade

        ''' <summary>
        ''' Unlike SaveVersionForm, which shares most of these parameters but returns nothing, this
        ''' member also takes idParent, idFolder and IDConfidentiality, and it yields a Long even
        ''' though the form id passes in as a String.
        ''' </summary>
        Function SaveNewForm(id As String, idParent As String, idFolder As Long, currentConv As Convention, user As String, fileStream As Stream, Attachments As SortableBindingList(Of GED.Council.Council_Attachment), AbsoluteUrl As String, ordreJour As String, ordreJour2 As String, valuesFields As String, generateNoResolution As Boolean, approuverFormulaire As Boolean, ResoFolderIDGD As Long, IDConfidentiality As Long, includeDetailFormInDiary As Boolean, CodeClassIDCSP As Long, pathOcrFiles As String, ordreJourRtf As String, ordreJourRtf2 As String) As Long

        ''' <summary>
        ''' The parameter order differs from SaveNewForm because currentConv comes after
        ''' ResoFolderIDGD here, so an argument list copied positionally from one call to the other
        ''' would shift values into the wrong slots.
        ''' </summary>
        Sub SaveVersionForm(id As String, user As String, fileStream As Stream, Attachments As SortableBindingList(Of GED.Council.Council_Attachment), AbsoluteUrl As String, ordreJour As String, ordreJour2 As String, valuesFields As String, generateNoResolution As Boolean, approuverFormulaire As Boolean, ResoFolderIDGD As Long, currentConv As Convention, includeDetailFormInDiary As Boolean, CodeClassIDCSP As Long, pathOcrFiles As String, ordreJourRtf As String, ordreJourRtf2 As String)

        Sub AppendAttachmentsToForm(Attachments As SortableBindingList(Of GED.Council.Council_Attachment), formID As String, user As String, pathOcrFiles As String)

        ''' <summary>
        ''' The returned list has the same SortableBindingList of Council_Attachment type that
        ''' AppendAttachmentsToForm and both save members accept, so it can be passed straight back
        ''' to them.
        ''' </summary>
        Function LoadAttachments(id As String, objSession As DALSession) As SortableBindingList(Of GED.Council.Council_Attachment)

        Sub TransferFileAndAttachments(idObjet As String, idFolder As Long, user As String)

        ''' <summary>
        ''' Both ids are Long here, while the other form members take the object id as a String.
        ''' </summary>
        Function IsInFormsFolder(idObject As Long, idFolder As Long) As Boolean

    End Interface
End Namespace
