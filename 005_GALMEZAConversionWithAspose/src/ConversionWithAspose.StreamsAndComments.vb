' Concatenates PDF files through temporary files, loads stored content from a database raw-data
' record or from disk, lists the attachments linked to an object, and builds the "before" and
' "after" notes of council session items. GenerateComment scans every item and uses
' ChargeNoteToItem to copy each ApplyTo 2 or 3 note onto the sibling items, in a dictionary keyed
' by the target's IdTemp string. ApplyComment then builds one item's notes from three sources: its
' own notes, the running ApplyTo 4 text that the caller passes by reference from item to item, and
' that item's dictionary entry, read through GetNoteForItem. So GenerateComment must fill a
' dictionary before ApplyComment reads it, and the items must be processed in display order for
' the running text to grow correctly. All joined texts are separated by "<br />".
Imports Aspose.Words
Imports Aspose.Words.Drawing
Imports GALMEZA.Weldarex.AlroTo
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.IO

Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' outputFilePdf is ByRef, so repeated calls chain: each call points it to the new concatenated
    ''' file. The previous output is added to listOfTempFiles for the caller to delete, and only the
    ''' intermediate copy is deleted here. retSucces receives the editor's return value.
    ''' </summary>
    Private Sub ConcatenateTwoFilesStream(ByRef listOfTempFiles As List(Of String), ByRef outputFilePdf As String, ByRef fileToConcat As String, ByRef pdfEditor As Aspose.Pdf.Facades.PdfFileEditor, ByRef retSucces As Boolean)
        Dim tempConcatenateFileResult As String = GetTemporaryFilePath()
        ' The streams read a copy of the current result, so the file that outputFilePdf named is
        ' never opened for reading. The True argument overwrites any file already at the copy's
        ' path.
        File.Copy(outputFilePdf, tempConcatenateFileResult, True)
        Dim tempConcatenateFileOutput As String = GetTemporaryFilePath()
        Using tmpFileResult = New FileStream(tempConcatenateFileResult, FileMode.Open, FileAccess.Read)
            Using fileToConcatStream = New FileStream(fileToConcat, FileMode.Open, FileAccess.Read)
                Using tmpFileOutput = New FileStream(tempConcatenateFileOutput, FileMode.Create, FileAccess.Write)
                    retSucces = pdfEditor.Concatenate(tmpFileResult, fileToConcatStream, tmpFileOutput)
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End Using
            End Using
        End Using
        ' The old output is recorded before outputFilePdf is reassigned, because the reassignment
        ' loses its path.
        listOfTempFiles.Add(outputFilePdf)
        outputFilePdf = tempConcatenateFileOutput
        If File.Exists(tempConcatenateFileResult) Then
            File.Delete(tempConcatenateFileResult)
        End If

    End Sub


    ''' <summary>
    ''' The content comes from the raw-data record when IdRawData is positive and from the disk file
    ''' named NomFichierUnique otherwise. It is handed back only when the caller passed a
    ''' non-Nothing stream. Any exception is caught and ignored, which leaves fileStream unchanged.
    ''' </summary>
    Private Sub GetData(objVersion As VersionFichier, session As DALSession, Optional ByRef fileStream As Stream = Nothing)
        Try
            Dim objDataFile = New DataFichier
            If objVersion.IdRawData > 0 Then
                objDataFile = objDataFile.Get(session, objVersion.IdRawData)
            Else
                objDataFile.Data = AlroToUtils.ReadFileFromDisk(objVersion.NomFichierUnique)
            End If

            If Not fileStream Is Nothing Then
                fileStream = objDataFile.Data
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uses the same source rule as GetData, applied to the file's current version. The stream is
    ''' returned as loaded, and the caller uses and disposes it.
    ''' </summary>
    Private Shared Function GetStream(ByRef objFile As Fichier, ByRef objSession As DALSession) As Stream
        Dim strm As Stream = Nothing
        If objFile.VersionCourrante.IdRawData > 0 Then
            strm = New DataFichier().Get(objSession, objFile.VersionCourrante.IdRawData).Data
        Else
            strm = AlroToUtils.ReadFileFromDisk(objFile.VersionCourrante.NomFichierUnique)
        End If
        Return strm
    End Function
    ''' <summary>
    ''' Returns Nothing when IdRawData is not positive and UniqueFileName is empty.
    ''' </summary>
    Private Shared Function GetStream(ByRef objEmail As Email, ByRef objSession As DALSession) As Stream
        Dim strm As Stream = Nothing
        If objEmail.IdRawData > 0 Then
            strm = New DataFichier().Get(objSession, objEmail.IdRawData).Data
        ElseIf Not String.IsNullOrEmpty(objEmail.UniqueFileName) Then
            strm = AlroToUtils.ReadFileFromDisk(objEmail.UniqueFileName)
        End If
        Return strm
    End Function

    Private Function GetTemporaryFilePath() As String
        Return AlroToUtils.GetTemporaryFilesFolder()
    End Function
    ''' <summary>
    ''' Builds the spread notes for one note type: the keys are the IdTemp strings of the receiving
    ''' items, and the values are new note objects holding the merged text in both languages.
    ''' </summary>
    Public Function GenerateComment(objCouncilSession As GED.Council.CouncilSession, noteType As Enums.NoteTypeEnum) As Dictionary(Of String, GED.Council.CouncilSession_ItemNote)
        Dim notesDic As New Dictionary(Of String, GED.Council.CouncilSession_ItemNote)

        For Each objItem As GED.Council.CouncilSession_Item In objCouncilSession.Items
            If Not objItem.LstComments Is Nothing AndAlso objItem.LstComments.Count > 0 Then
                For Each itemNote As GED.Council.CouncilSession_ItemNote In objItem.LstComments
                    ' When the requested type is ByItemBefore, only ByItemBefore notes count. Any
                    ' other requested type selects ByItemAfter notes. A note is skipped when both
                    ' of its texts are empty.
                    If noteType = Enums.NoteTypeEnum.ByItemBefore Then
                        If itemNote.NoteType = Enums.NoteTypeEnum.ByItemBefore AndAlso (Not String.IsNullOrEmpty(itemNote.Note) OrElse Not String.IsNullOrEmpty(itemNote.Note2)) Then
                            ' Only ApplyTo 2 and 3 spread to other items here. ApplyTo 4 notes are
                            ' handled by ApplyComment through the running text.
                            If itemNote.ApplyTo = 3 OrElse itemNote.ApplyTo = 2 Then
                                ChargeNoteToItem(objItem, itemNote.ApplyTo, itemNote.Note, itemNote.Note2, objCouncilSession.Items, notesDic, noteType)
                            End If
                        End If
                    ElseIf itemNote.NoteType = Enums.NoteTypeEnum.ByItemAfter Then
                        If Not String.IsNullOrEmpty(itemNote.Note) OrElse Not String.IsNullOrEmpty(itemNote.Note2) Then
                            If itemNote.ApplyTo = 3 OrElse itemNote.ApplyTo = 2 Then
                                ChargeNoteToItem(objItem, itemNote.ApplyTo, itemNote.Note, itemNote.Note2, objCouncilSession.Items, notesDic, noteType)
                            End If

                        End If
                    End If

                Next
            End If
        Next


        Return notesDic
    End Function


    ''' <summary>
    ''' Copies one item's note onto every other item with the same IDParent. For ApplyTo 2 every
    ''' sibling receives it. For any other value, master-section siblings are skipped. A note is
    ''' appended to an existing entry or starts a new one.
    ''' </summary>
    Private Sub ChargeNoteToItem(entity As GED.Council.CouncilSession_Item, applyTo As Integer, note As String, note2 As String,
                                                  councilSessionItems As SortableBindingList(Of GED.Council.CouncilSession_Item), ByRef notesDic As Dictionary(Of String, GED.Council.CouncilSession_ItemNote),
                                                  noteType As Enums.NoteTypeEnum)
        ' An empty second-language text falls back to the first text, so the second-language
        ' output is not left blank. If only note2 is set, note stays empty.
        If Not String.IsNullOrEmpty(note) AndAlso String.IsNullOrEmpty(note2) Then note2 = note

        For Each objItem As GED.Council.CouncilSession_Item In councilSessionItems
            ' The source item never receives its own note.
            If objItem.IdTemp <> entity.IdTemp Then
                If applyTo = 2 Then
                    If objItem.IDParent = entity.IDParent Then
                        ' Example: siblings A, B and C each have an ApplyTo 2 note, "a", "b" and
                        ' "c". C's entry becomes "a<br />b", A's becomes "b<br />c", and B's
                        ' becomes "a<br />c".
                        If notesDic.ContainsKey(objItem.IdTemp.ToString()) Then
                            If Not String.IsNullOrEmpty(notesDic(objItem.IdTemp.ToString()).Note) Then
                                notesDic(objItem.IdTemp.ToString()).Note = notesDic(objItem.IdTemp.ToString()).Note & "<br />" & note
                            Else notesDic(objItem.IdTemp.ToString()).Note = note
                            End If

                            If Not String.IsNullOrEmpty(notesDic(objItem.IdTemp.ToString()).Note2) Then
                                notesDic(objItem.IdTemp.ToString()).Note2 = notesDic(objItem.IdTemp.ToString()).Note2 & "<br />" & note2
                            Else notesDic(objItem.IdTemp.ToString()).Note2 = note2
                            End If
                        Else
                            Dim _itemNote As New GED.Council.CouncilSession_ItemNote
                            ' The entry has no item link. Its dictionary key is the only thing
                            ' that identifies the target.
                            _itemNote.CouncilSession_Item = Nothing
                            _itemNote.Note = note
                            _itemNote.Note2 = note2
                            _itemNote.NoteType = noteType
                            notesDic.Add(objItem.IdTemp.ToString(), _itemNote)
                        End If

                    End If
                Else
                    ' Same merge as the ApplyTo 2 branch, except that sections marked
                    ' IsMasterSection get nothing.
                    If objItem.IDParent = entity.IDParent AndAlso objItem.IsMasterSection = False Then
                        If notesDic.ContainsKey(objItem.IdTemp.ToString()) Then
                            If Not String.IsNullOrEmpty(notesDic(objItem.IdTemp.ToString()).Note) Then
                                notesDic(objItem.IdTemp.ToString()).Note = notesDic(objItem.IdTemp.ToString()).Note & "<br />" & note
                            Else notesDic(objItem.IdTemp.ToString()).Note = note
                            End If

                            If Not String.IsNullOrEmpty(notesDic(objItem.IdTemp.ToString()).Note2) Then
                                notesDic(objItem.IdTemp.ToString()).Note2 = notesDic(objItem.IdTemp.ToString()).Note2 & "<br />" & note2
                            Else notesDic(objItem.IdTemp.ToString()).Note2 = note2
                            End If
                        Else
                            Dim _itemNote As New GED.Council.CouncilSession_ItemNote
                            _itemNote.CouncilSession_Item = Nothing
                            _itemNote.Note = note
                            _itemNote.Note2 = note2
                            _itemNote.NoteType = noteType
                            notesDic.Add(objItem.IdTemp.ToString(), _itemNote)
                        End If

                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the undeleted objects linked to the given id, sorted by Rank and then by ID. An id
    ''' that is not numeric makes Convert.ToInt64 throw.
    ''' </summary>
    Public Function LoadAttachments(id As String, objSession As DALSession) As SortableBindingList(Of GED.Council.Council_Attachment)
        Dim result = New SortableBindingList(Of GED.Council.Council_Attachment)

        ' Links are read in both directions, so the given id may sit at either end of each
        ' ObjetRef.
        Dim attachementsObjects As GED.ObjetRefList = ObjetRef.GetObjetRefBiDirection(objSession, Convert.ToInt64(id))
        If attachementsObjects.Count > 0 Then
            For Each objectRef As GED.ObjetRef In attachementsObjects
                Dim objectId As Int64
                ' The attachment is whichever end of the link is not the given id.
                If objectRef.IdObjet1 = Convert.ToInt64(id) Then
                    objectId = objectRef.IdObjet2
                Else
                    objectId = objectRef.IdObjet1
                End If
                Dim obj As GED.GEDObjet = ObjetSysteme.GetObjet(objectId, objSession)
                ' Objects whose Supprime flag equals "O" are left out.
                If Not obj.Supprime = "O" Then
                    Dim attachment As New GED.Council.Council_Attachment
                    attachment.FileName = obj.Titre
                    ' A new Guid is made on every load, so IdTemp values differ between two loads
                    ' of the same attachments.
                    attachment.IdTemp = System.Guid.NewGuid()
                    attachment.Id = obj.ID
                    attachment.IncludeInDiary = objectRef.IsIncludeInDiary
                    attachment.Rank = objectRef.Rank
                    result.Add(attachment)
                End If

            Next
            If result.Count > 0 Then
                Dim listCriteria As New List(Of SortCriteria)
                listCriteria.Add(New SortCriteria("Rank", 0))
                listCriteria.Add(New SortCriteria("ID", 0))
                result.SortList(listCriteria)
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Appends the item's spread note from the dictionary to note with "&lt;br /&gt;", or sets note
    ''' to it when note is empty. Nothing happens when the dictionary is Nothing or has no entry for
    ''' the item.
    ''' </summary>
    Private Sub GetNoteForItem(ByRef note As String, notesDic As Dictionary(Of String, GED.Council.CouncilSession_ItemNote), item As GED.Council.CouncilSession_Item, language As String, ByRef params As GED.DAL.Parametres)
        If (Not notesDic Is Nothing) Then
            If notesDic.ContainsKey(item.IdTemp.ToString()) Then

                If language = params.CSP_Language_2 Then
                    If Not String.IsNullOrEmpty(notesDic(item.IdTemp.ToString()).Note2) Then
                        ' This overwrites the entry's Note in the shared dictionary. Later calls
                        ' for the same item therefore read the second-language text from Note as
                        ' well.
                        notesDic(item.IdTemp.ToString()).Note = notesDic(item.IdTemp.ToString()).Note2
                    End If
                End If
                If Not String.IsNullOrEmpty(note) Then
                    note = note & "<br />" & notesDic(item.IdTemp.ToString()).Note
                Else
                    note = notesDic(item.IdTemp.ToString()).Note
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds noteBefore and noteAfter for one item. noteForAllItemBefore and noteForAllItemAfter
    ''' collect the ApplyTo 4 texts and are passed by reference, so every later item the caller
    ''' processes inherits them.
    ''' </summary>
    Public Sub ApplyComment(item As GED.Council.CouncilSession_Item, ByRef noteForAllItemBefore As String, ByRef noteForAllItemAfter As String,
                            ByRef noteBefore As String, ByRef noteAfter As String, notesDicBefore As Dictionary(Of String, GED.Council.CouncilSession_ItemNote), notesDicAfter As Dictionary(Of String, GED.Council.CouncilSession_ItemNote), language As String, ByRef params As GED.DAL.Parametres)
        If Not item.LstComments Is Nothing AndAlso item.LstComments.Count > 0 Then

            Dim spreadBeforeAdded As Boolean = False
            Dim spreadAfterAdded As Boolean = False
            For Each itmNote As GED.Council.CouncilSession_ItemNote In item.LstComments
                Dim addedTothisItem As Boolean = False
                Dim addedTothisItemAfter As Boolean = False
                Dim itemNote = itmNote.Note
                ' The second-language text is used only when the language matches and Note2 is not
                ' empty. Otherwise Note is used.
                If language = params.CSP_Language_2 AndAlso (Not String.IsNullOrEmpty(itmNote.Note2)) Then
                    itemNote = itmNote.Note2
                End If
                If itmNote.NoteType = Enums.NoteTypeEnum.ByItemBefore AndAlso Not String.IsNullOrEmpty(itemNote) Then
                    ' An ApplyTo 4 note is added to the running text, and noteBefore is reset to
                    ' that whole text, which replaces whatever this item had built so far.
                    If Not String.IsNullOrEmpty(noteForAllItemBefore) AndAlso itmNote.ApplyTo = 4 Then
                        noteForAllItemBefore = noteForAllItemBefore & "<br />" & itemNote
                        noteBefore = noteForAllItemBefore
                        addedTothisItem = True
                    ElseIf itmNote.ApplyTo = 4 Then
                        noteForAllItemBefore = itemNote
                        noteBefore = noteForAllItemBefore
                        addedTothisItem = True
                    Else
                        ' For a local note, noteBefore starts from the inherited running text only
                        ' when it is still empty.
                        If Not String.IsNullOrEmpty(noteForAllItemBefore) AndAlso String.IsNullOrEmpty(noteBefore) Then noteBefore = noteForAllItemBefore
                    End If

                    ' The spread note is merged on the first before-note, and again after each
                    ' ApplyTo 4 reset, because the reset drops it. Example: inherited "G", spread
                    ' note "S", local ApplyTo 1 note "L" gives "G<br />S<br />L".
                    If addedTothisItem OrElse Not spreadBeforeAdded Then GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                    spreadBeforeAdded = True
                    If addedTothisItem = False Then
                        If String.IsNullOrEmpty(noteBefore) Then
                            noteBefore = itemNote
                        Else
                            noteBefore = noteBefore & "<br />" & itemNote
                        End If
                    End If

                ElseIf itmNote.NoteType = Enums.NoteTypeEnum.ByItemAfter AndAlso Not String.IsNullOrEmpty(itemNote) Then
                    ' Mirrors the before-note logic, using the after accumulators and
                    ' notesDicAfter.
                    If Not String.IsNullOrEmpty(noteForAllItemAfter) AndAlso itmNote.ApplyTo = 4 Then
                        noteForAllItemAfter = noteForAllItemAfter & "<br />" & itemNote
                        noteAfter = noteForAllItemAfter
                        addedTothisItemAfter = True
                    ElseIf itmNote.ApplyTo = 4 Then
                        noteForAllItemAfter = itemNote
                        noteAfter = noteForAllItemAfter
                        addedTothisItemAfter = True
                    Else
                        If Not String.IsNullOrEmpty(noteForAllItemAfter) AndAlso String.IsNullOrEmpty(noteAfter) Then noteAfter = noteForAllItemAfter
                    End If

                    If addedTothisItemAfter OrElse Not spreadAfterAdded Then GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
                    spreadAfterAdded = True
                    If addedTothisItemAfter = False Then
                        If String.IsNullOrEmpty(noteAfter) Then
                            noteAfter = itemNote
                        Else
                            noteAfter = noteAfter & "<br />" & itemNote
                        End If
                    End If

                End If

            Next
            ' If no local after or before text was built, the inherited running text still applies
            ' to this item.
            If String.IsNullOrEmpty(noteAfter) AndAlso Not String.IsNullOrEmpty(noteForAllItemAfter) Then noteAfter = noteForAllItemAfter
            If String.IsNullOrEmpty(noteBefore) AndAlso Not String.IsNullOrEmpty(noteForAllItemBefore) Then noteBefore = noteForAllItemBefore

        Else
            ' For an item without comments, both branches merge the spread notes. This branch
            ' first seeds the outputs with any non-empty running text.
            If Not String.IsNullOrEmpty(noteForAllItemBefore) OrElse Not String.IsNullOrEmpty(noteForAllItemAfter) Then
                If Not String.IsNullOrEmpty(noteForAllItemBefore) Then noteBefore = noteForAllItemBefore
                If Not String.IsNullOrEmpty(noteForAllItemAfter) Then noteAfter = noteForAllItemAfter
                GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
            Else
                GetNoteForItem(noteBefore, notesDicBefore, item, language, params)
                GetNoteForItem(noteAfter, notesDicAfter, item, language, params)
            End If
        End If
    End Sub
End Class
