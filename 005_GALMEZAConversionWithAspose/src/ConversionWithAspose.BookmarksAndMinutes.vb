Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Dal
Imports Aspose.Words
Imports Aspose.Words.MailMerging
Imports Aspose.Words.Drawing
Imports Aspose.Words.Fields
Imports Aspose.Words.Tables
Imports GALMEZA.AntiXSSProtection
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports GALMEZA.Weldarex.AlroTo.Commun

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Web

Partial Public Class ConversionWithAspose

#Region "Extract Text Bookmark from file"

    Private Sub VerifyParameterNodes(startNode As Node, endNode As Node)

        If startNode Is Nothing Then Throw New ArgumentException("Start node cannot be null")

        If endNode Is Nothing Then Throw New ArgumentException("End node cannot be null")

        If Not startNode.Document.Equals(endNode.Document) Then _
            Throw New ArgumentException("Start node and end node must belong to the same document")

        ' The sections read below exist only because of this body check.
        If startNode.GetAncestor(NodeType.Body) Is Nothing OrElse endNode.GetAncestor(NodeType.Body) Is Nothing Then _
            Throw New ArgumentException("Start node and end node must be a child or descendant of a body")

        Dim startSection = CType(startNode.GetAncestor(NodeType.Section), Section)
        Dim endSection = CType(endNode.GetAncestor(NodeType.Section), Section)

        '  Check the end node is after the start node in the body.

        Dim startSectionIndex As Integer = startSection.ParentNode.IndexOf(startSection)
        Dim endSectionIndex As Integer = endSection.ParentNode.IndexOf(endSection)

        If startSectionIndex = endSectionIndex Then

            ' The comparison uses positions among the body's direct children.
            If startSection.Body.IndexOf(startNode) > endSection.Body.IndexOf(endNode) Then _
                Throw New ArgumentException("The end node must be after the start node in the body")

        Else
            ' When the sections differ, only their order is checked, not the node positions.
            If startSectionIndex > endSectionIndex Then _
                Throw New ArgumentException("The section of end node must be after the section start node")
        End If
    End Sub

    ''' <summary>
    ''' Checks if the node is an inline node, that is a node inside a paragraph or a table
    ''' that is not itself a paragraph or a table.
    ''' </summary>
    Private Function IsInline(node As Node) As Boolean

        ' A paragraph or table nested in a table cell is not inline, but a run inside a table
        ' cell is.
        Return (node.GetAncestor(NodeType.Paragraph) IsNot Nothing OrElse node.GetAncestor(NodeType.Table) IsNot Nothing) AndAlso
               (node.NodeType <> NodeType.Paragraph AndAlso Not node.NodeType = NodeType.Table)
    End Function

    ''' <summary>
    ''' Processes a marker node (eg. BookmarkStart or BookmarkEnd).
    ''' 
    ''' The nodes of the cloned content before a start marker, or after an end marker, are removed.
    ''' </summary>
    ''' <param name="cloneNode">The clone of the parent of the marker node.</param>
    ''' <param name="nodes">The list of extracted nodes.</param>
    ''' <param name="node">The marker node in the original document.</param>
    ''' <param name="isInclusive">If true, the marker is kept in the extracted content.</param>
    ''' <param name="isStartMarker">True if node is a start marker.</param>
    ''' <param name="isEndMarker">True if node is an end marker.</param>
    Private Sub ProcessMarker(cloneNode As CompositeNode, nodes As ArrayList, node As Node, isInclusive As Boolean, isStartMarker As Boolean, isEndMarker As Boolean)
        If Not IsInline(node) Then

            ' A block level node is added only once and only if it is included.

            If Not isStartMarker OrElse Not isEndMarker Then

                If isInclusive Then nodes.Add(cloneNode)
            End If
        Else

            ' A field marker is moved to the end of the field when the field is skipped (start marker)
            ' or kept (end marker).
            If node.NodeType = NodeType.FieldStart Then
                ' The field start is moved to the field end when an exclusive start marker or
                ' an inclusive end marker is processed. The walk stops at the last sibling if
                ' no FieldEnd follows.
                If (isStartMarker AndAlso Not isInclusive) OrElse (Not isStartMarker AndAlso isInclusive) Then
                    While node.NextSibling IsNot Nothing AndAlso node.NodeType <> NodeType.FieldEnd
                        node = node.NextSibling
                    End While
                End If
            End If

            ' A comment marker is moved to the Comment node that follows the CommentRangeEnd node.
            If node.NodeType = NodeType.CommentRangeEnd Then
                ' The comment marker is moved forward to the following Comment node. The walk
                ' stops at the last sibling if there is none.
                While node.NextSibling IsNot Nothing AndAlso node.NodeType <> NodeType.Comment
                    node = node.NextSibling
                End While
            End If

            ' Find the corresponding node in the cloned node by its index.
            Dim index As Integer = node.ParentNode.GetChildNodes(NodeType.Any, False).Count - cloneNode.GetChildNodes(NodeType.Any, False).Count
            If index = 0 Then
                node = cloneNode.GetChildNodes(NodeType.Any, False)(node.ParentNode.IndexOf(node))
            Else
                node = cloneNode.GetChildNodes(NodeType.Any, False)(node.ParentNode.IndexOf(node) - index)
            End If

            Dim isEncounteredStartMarker As Boolean = False
            Dim isSkip As Boolean = True
            ' isKeep means "remove the current node". For a start marker it is true from the
            ' first child, so everything before the marker is removed. For an end marker it
            ' becomes true only at the marker, so everything after it is removed.
            Dim isKeep As Boolean = isStartMarker

            Dim curNode As Node = cloneNode.FirstChild
            ' isSkip is cleared only for a start marker, so an end marker always walks to the
            ' last child.
            While isSkip AndAlso curNode IsNot Nothing
                Dim currentNode As Node = curNode
                isEncounteredStartMarker = False

                If currentNode.Equals(node) Then

                    If isStartMarker Then

                        ' We reached the start marker: stop processing.

                        isSkip = False

                        ' If "isInclusive" is true, the start marker is kept.

                        If isInclusive Then
                            ' For an inclusive start marker removal stops before the marker,
                            ' so the marker stays. For an exclusive one the marker is removed
                            ' as well, because isKeep is still true below.
                            isKeep = False
                        End If
                    Else

                        ' We reached the end marker: all the following nodes are removed.

                        isKeep = True

                        ' If "isInclusive" is true, the end marker is kept.
                        If isInclusive Then
                            ' This flag resets on every pass, so it spares only the end marker
                            ' itself from removal, not the nodes after it.
                            isEncounteredStartMarker = True
                        End If
                    End If
                End If

                curNode = curNode.NextSibling

                If isKeep AndAlso Not isEncounteredStartMarker Then
                    currentNode.Remove()
                End If
            End While

            ' Don't add the node twice if both markers are in the same node.
            If Not isStartMarker OrElse Not isEndMarker Then
                ' A clone left with no children is not added.
                If cloneNode.HasChildNodes Then nodes.Add(cloneNode)
            End If
        End If
    End Sub

    Public Sub GenerateDocument(ByVal srcDoc As Aspose.Words.Document, ByVal nodes As ArrayList, ByRef dstDoc As Aspose.Words.Document)
        ' A new destination document gets an empty body, so the first appended node comes
        ' first. ByRef lets later calls keep appending to it.
        If dstDoc Is Nothing Then
            dstDoc = New Aspose.Words.Document()
            dstDoc.FirstSection.Body.RemoveAllChildren()
        End If

        ' One importer is used per call so that source styles are mapped consistently across
        ' the imported nodes.
        Dim importer As New NodeImporter(srcDoc, dstDoc, ImportFormatMode.KeepSourceFormatting)
        For Each node As Node In nodes
            Dim newNode As Node = importer.ImportNode(node, True)

            dstDoc.FirstSection.Body.AppendChild(newNode)

        Next

    End Sub

    ''' <summary>
    ''' Extract text from file for the bookmark
    ''' </summary>
    Public Function ExtractTextBookmark(ByRef fileStream As IO.Stream, ByVal extractFilePath As String, ByVal language As String, ByRef params As Parametres) As IO.Stream
        fileStream.Position = 0
        Dim doc As New Aspose.Words.Document(fileStream)
        Dim returnStream As IO.Stream = Nothing
        Dim tempLangString As String = String.Empty
        If params.IsBilingualCouncil Then
            ' The suffix is built from the first two letters of the language. For example,
            ' "fr-CA" gives "_FR". The language must have at least two characters.
            tempLangString = "_" & language.Substring(0, 2).ToUpper
        End If

        Try
            ' The stream is returned open, and the caller must close it.
            returnStream = New IO.FileStream(extractFilePath, FileMode.Create, FileAccess.ReadWrite)

            Dim extractedBody As Aspose.Words.Document = Nothing

            For Each bookmark As Bookmark In doc.Range.Bookmarks

                ' Word's hidden "_GoBack" bookmark is skipped in any letter case.
                If bookmark.Name.ToUpper <> "_GOBACK" Then
                    If Not String.IsNullOrEmpty(tempLangString) Then
                        Dim valueLang As String = String.Empty
                        If bookmark.Name.Length < 3 Then Continue For
                        ' Only the last two characters of the name are compared, so "Intro_EN"
                        ' and "IntroEN" both match "_EN".
                        valueLang = bookmark.Name.Substring(bookmark.Name.Length - 2, 2).ToUpper
                        ' Bookmarks whose suffix is not one of the council's two languages are
                        ' skipped, as are names of fewer than three characters.
                        If valueLang <> params.CSP_Language_1.Substring(0, 2).ToUpper AndAlso
                           valueLang <> params.CSP_Language_2.Substring(0, 2).ToUpper Then Continue For

                        valueLang = "_" & valueLang
                        If valueLang <> tempLangString Then Continue For
                    End If
                    Dim markStart As BookmarkStart = bookmark.BookmarkStart
                    Dim markEnd As BookmarkEnd = bookmark.BookmarkEnd
                    Dim nodes As New ArrayList
                    ' Bookmarks outside a body, such as those in headers and footers, are not
                    ' extracted.
                    If markStart.GetAncestor(NodeType.Body) IsNot Nothing AndAlso markEnd.GetAncestor(NodeType.Body) IsNot Nothing Then
                        nodes = Me.ExtractContent(markStart, markEnd, True)

                        ' Every matching bookmark is appended to the same document. That
                        ' document is created on the first match.
                        Me.GenerateDocument(doc, nodes, extractedBody)
                    End If
                End If
            Next

            ' When no bookmark matches, nothing is written to the file.
            If extractedBody IsNot Nothing Then
                extractedBody.Save(returnStream, SaveFormat.Docx)
            End If

        Catch ex As Exception
            If returnStream IsNot Nothing Then returnStream.Close()
            Throw
        End Try

        Return returnStream
    End Function

    Private Sub ExtractBookmarkContent(srcDoc As Aspose.Words.Document, dstDoc As Aspose.Words.Document, bookmark As Bookmark)
        Dim bookmarkStart As BookmarkStart = bookmark.BookmarkStart
        Dim bookmarkEnd As BookmarkEnd = bookmark.BookmarkEnd

        ' Ajouter une section si elle n'existe pas dans dstDoc
        If dstDoc.Sections.Count = 0 Then
            ' Only the section node with its page setup is imported, without its child
            ' content.
            Dim importedSection As Section = CType(dstDoc.ImportNode(srcDoc.FirstSection, False, ImportFormatMode.KeepSourceFormatting), Section)
            importedSection.AppendChild(New Body(dstDoc))
            dstDoc.AppendChild(importedSection)
        End If

        Dim dstBody As Body = dstDoc.FirstSection.Body

        ' Obtenir les nœuds parents de niveau supérieur pour BookmarkStart et BookmarkEnd
        Dim startParent As CompositeNode = GetTopLevelNode(bookmarkStart)
        Dim endParent As CompositeNode = GetTopLevelNode(bookmarkEnd)

        ' This is a reference comparison, so the bookmark is in a single paragraph or table
        ' only when both markers share the same top-level node.
        If startParent Is endParent Then
            ' Cas où le bookmark est contenu dans un seul nœud (par exemple, un seul paragraphe)
            ExtractFromSingleNode(srcDoc, dstDoc, dstBody, startParent, bookmarkStart, bookmarkEnd)
        Else
            ' Cas où le bookmark s'étend sur plusieurs nœuds
            ExtractFromMultipleNodes(srcDoc, dstDoc, dstBody, startParent, endParent, bookmarkStart, bookmarkEnd)
        End If
    End Sub
    Private Function GetTopLevelNode(node As Node) As CompositeNode
        While node IsNot Nothing
            ' The walk climbs until the node's parent is a Body or a HeaderFooter. It returns
            ' Nothing if there is no such ancestor.
            If TypeOf node.ParentNode Is Body OrElse TypeOf node.ParentNode Is HeaderFooter Then
                Return CType(node, CompositeNode)
            End If
            node = node.ParentNode
        End While
        Return Nothing
    End Function
    Private Sub ExtractFromSingleNode(srcDoc As Aspose.Words.Document, dstDoc As Aspose.Words.Document, dstBody As Body, parentNode As CompositeNode, bookmarkStart As BookmarkStart, bookmarkEnd As BookmarkEnd)
        ' Cloner le nœud parent pour travailler sur une copie
        Dim clonedNode As CompositeNode = CType(parentNode.Clone(True), CompositeNode)

        ' Trouver le BookmarkStart et le BookmarkEnd dans le nœud cloné
        Dim startNode As BookmarkStart = FindBookmarkStart(clonedNode, bookmarkStart.Name)
        ' Both markers belong to the same bookmark, so the start's name also finds the end.
        Dim endNode As BookmarkEnd = FindBookmarkEnd(clonedNode, bookmarkStart.Name)

        ' When the markers are missing from the clone, the whole node is copied unchanged.
        If startNode Is Nothing OrElse endNode Is Nothing Then
            ' Si les nœuds de signet ne sont pas trouvés, copier le nœud entier
            Dim importedNode As Node = dstDoc.ImportNode(parentNode, True, ImportFormatMode.KeepSourceFormatting)
            dstBody.AppendChild(importedNode)
            Return
        End If

        ' Supprimer les nœuds avant et après dans le nœud cloné
        RemoveNodesBefore(clonedNode, startNode)
        RemoveNodesAfter(clonedNode, endNode)

        ' Importer le nœud modifié dans le document de destination et l'ajouter au corps du document
        Dim importedParentNode As Node = dstDoc.ImportNode(clonedNode, True, ImportFormatMode.KeepSourceFormatting)
        dstBody.AppendChild(importedParentNode)
    End Sub
    Private Sub ExtractFromMultipleNodes(srcDoc As Aspose.Words.Document, dstDoc As Aspose.Words.Document, dstBody As Body, startParent As CompositeNode, endParent As CompositeNode, bookmarkStart As BookmarkStart, bookmarkEnd As BookmarkEnd)
        Dim currentNode As Node = startParent
        Dim isFirstNode As Boolean = True
        Dim isLastNode As Boolean = False

        ' The walk follows siblings only. If endParent is not a later sibling, it runs to the
        ' end of the start node's parent.
        While currentNode IsNot Nothing
            isLastNode = (currentNode Is endParent)

            ' Cloner le nœud courant pour travailler sur une copie
            Dim clonedNode As CompositeNode = CType(currentNode.Clone(True), CompositeNode)

            ' Only the first and last nodes are trimmed, and the nodes between them are copied
            ' whole.
            If isFirstNode Then
                ' Supprimer les nœuds avant BookmarkStart pour le premier nœud
                Dim startNode As BookmarkStart = FindBookmarkStart(clonedNode, bookmarkStart.Name)
                If startNode IsNot Nothing Then
                    RemoveNodesBefore(clonedNode, startNode)
                End If
                isFirstNode = False
            ElseIf isLastNode Then
                ' Supprimer les nœuds après BookmarkEnd pour le dernier nœud
                Dim endNode As BookmarkEnd = FindBookmarkEnd(clonedNode, bookmarkEnd.Name)
                If endNode IsNot Nothing Then
                    RemoveNodesAfter(clonedNode, endNode)
                End If
            End If

            ' Importer le nœud modifié dans le document de destination et l'ajouter au corps du document
            Dim importedNode As Node = dstDoc.ImportNode(clonedNode, True, ImportFormatMode.KeepSourceFormatting)
            dstBody.AppendChild(importedNode)

            If isLastNode Then Exit While

            currentNode = currentNode.NextSibling
        End While
    End Sub
    Private Function FindBookmarkStart(node As CompositeNode, bookmarkName As String) As BookmarkStart
        ' The search is deep and returns the first exact, case-sensitive name match.
        Dim bookmarkStarts As NodeCollection = node.GetChildNodes(NodeType.BookmarkStart, True)
        For Each bookmarkStart As BookmarkStart In bookmarkStarts
            If bookmarkStart.Name = bookmarkName Then
                Return bookmarkStart
            End If
        Next
        Return Nothing
    End Function
    Private Function FindBookmarkEnd(node As CompositeNode, bookmarkName As String) As BookmarkEnd
        Dim bookmarkEnds As NodeCollection = node.GetChildNodes(NodeType.BookmarkEnd, True)
        For Each bookmarkEnd As BookmarkEnd In bookmarkEnds
            If bookmarkEnd.Name = bookmarkName Then
                Return bookmarkEnd
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Removes all nodes in the parent node, before the specified marker node.
    ''' </summary>
    Private Sub RemoveNodesBefore(parentNode As CompositeNode, markerNode As Node)
        Dim node As Node = markerNode

        ' Find a node which is a direct child of the nominated parent.
        While node.ParentNode IsNot parentNode
            ' When the marker is not under parentNode, nothing is removed.
            node = node.ParentNode
            If node Is Nothing Then Exit Sub
        End While

        ' Remove the children of the parent from the first one up to our node.
        Dim tmpNode = parentNode.FirstChild
        While tmpNode IsNot Nothing AndAlso tmpNode IsNot node
            Dim nextNode As Node = tmpNode.NextSibling
            tmpNode.Remove()
            tmpNode = nextNode
        End While

        ' If the nominated marker is within a paragraph
        ' then we need to remove all nodes before it within the same paragraph.
        If TypeOf node Is Paragraph Then
            Dim para As Paragraph = node
            tmpNode = para.FirstChild

            While tmpNode IsNot Nothing AndAlso tmpNode IsNot markerNode
                Dim nextNode As Node = tmpNode.NextSibling

                ' Check if tmpNode contains markerNode
                Dim shouldRemove As Boolean = True
                ' Removal stops at an inline container that holds the marker, so the marker is
                ' never removed along with its wrapper.
                If TypeOf tmpNode Is CompositeNode Then
                    Dim compositeNode As CompositeNode = tmpNode
                    If ContainsNode(compositeNode, markerNode) Then
                        shouldRemove = False
                    End If
                End If

                If Not shouldRemove Then Exit While

                tmpNode.Remove()
                tmpNode = nextNode
            End While
        End If
    End Sub

    Private Function ContainsNode(parent As CompositeNode, targetNode As Node) As Boolean
        ' Check if the parent node contains the target node, directly or in a descendant
        Dim node As Node = parent.FirstChild
        While node IsNot Nothing
            If node Is targetNode Then Return True
            ' The tree is searched depth-first, so any nesting level is found.
            If TypeOf node Is CompositeNode AndAlso ContainsNode(CType(node, CompositeNode), targetNode) Then Return True
            node = node.NextSibling
        End While
        Return False
    End Function
    ''' <summary>
    ''' Removes all nodes in the parent node, after the specified marker node.
    ''' </summary>
    Private Sub RemoveNodesAfter(parentNode As CompositeNode, markerNode As Node)
        Dim node As Node = markerNode

        ' Find a node which is a direct child of the nominated parent.
        While node.ParentNode IsNot parentNode

            node = node.ParentNode

            If node Is Nothing Then Exit Sub
        End While

        ' Step forwards through the parent starting at the node after our node.
        Dim tmpNode = node.NextSibling

        While tmpNode IsNot Nothing
            Dim nextNode As Node = tmpNode.NextSibling

            tmpNode.Remove()

            tmpNode = nextNode
        End While

        ' If the marker node is within a paragraph
        ' then remove all nodes after it within the same paragraph.
        If TypeOf node Is Paragraph Then
            Dim para As Paragraph = node
            ' This trims the siblings of the marker within its own parent.
            tmpNode = markerNode.NextSibling

            While tmpNode IsNot Nothing
                Dim nextNode As Node = tmpNode.NextSibling

                tmpNode.Remove()

                tmpNode = nextNode
            End While
        End If
    End Sub
    ''' <summary>
    ''' Determines if the document has text bookmarks
    ''' </summary>
    Public Function HasBookmark(ByVal fileStream As IO.Stream) As Boolean
        fileStream.Position = 0
        Dim hasBk As Boolean
        Dim doc As New Aspose.Words.Document(fileStream)
        If doc.Range.Bookmarks.Count > 0 Then
            ' The bookmark is removed only from this loaded copy, and the stream is not
            ' changed.
            If Not doc.Range.Bookmarks.Item("_GoBack") Is Nothing Then
                doc.Range.Bookmarks.Remove("_GoBack")
            End If
            ' The result is true only when a bookmark other than "_GoBack" exists.
            If doc.Range.Bookmarks.Count > 0 Then
                hasBk = True
            Else
                hasBk = False
            End If
        Else
            hasBk = False
        End If
        Return hasBk
    End Function

#End Region

#Region "Models"

    Public Function GenerateMinutesModels(ByVal currentConv As Convention, ByVal fileStream As IO.Stream, ByVal listFieldsNotIncremental As List(Of String), ByVal firstNumPageMinutes As Integer, ByRef numberOfPages As Long, ByVal objCouncil As CouncilSession, ByRef listItemsToDisplay As List(Of CouncilSession_Item), ByVal allMembersList As SortableBindingList(Of Councillor), ByVal listMembersFields As List(Of String), ByVal resoInContinuousTable As Boolean, ByVal generateCustomReport As Boolean, ByVal lstFileCouncilTmp As List(Of String()), objSession As DALSession, ByRef fileInError As String(), ByVal printDate As String, ByVal language As String, ByVal UseRtfTitle As Boolean) As IO.Stream
        Dim fileStreamTemp As IO.Stream

        ' The template is saved to DOCX and reloaded, so it is always processed as it reads
        ' back from DOCX, whatever format the stream held.
        fileStream.Position = 0
        Dim doct As New Aspose.Words.Document(fileStream)
        Dim memStream As New IO.MemoryStream
        doct.Save(memStream, SaveFormat.Docx)
        memStream.Position = 0

        Dim doc As New Aspose.Words.Document(memStream)
        ' The document is loaded from the stream in the constructor, so the stream can be
        ' closed here.
        memStream.Close()
        Dim WordFileName As String = String.Empty
        ' All edits go to the clone and the loaded document is left unchanged.
        Dim docClone As Aspose.Words.Document = doc.Clone(True)

        ' get document merge fields
        Dim fieldNames As String() = docClone.MailMerge.GetFieldNames()

        ' filter incremental fields from fieldnames
        Dim listIncrementalFields As New List(Of String)
        For Each field As String In fieldNames
            ' Each incremental field name is kept only once, even when the template repeats
            ' it.
            If IsIncrementalField(field) AndAlso listIncrementalFields.IndexOf(field) = -1 Then
                listIncrementalFields.Add(field)
            End If
        Next

        Dim docBuilder As New Aspose.Words.DocumentBuilder(docClone)
        Dim newTable As Aspose.Words.Tables.Table = Nothing
        Dim newRow As Aspose.Words.Tables.Row = Nothing

        Dim WordTempFile As String = GetTemporaryFilePath()

        fileStreamTemp = New IO.FileStream(WordTempFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Try
        Dim hasIncrementalFields As Boolean = FindMergeField(docBuilder)

        If hasIncrementalFields Then
            ' The table is anchored at the paragraph where the builder stands after
            ' FindMergeField.
            Dim firstNode As Node = docBuilder.CurrentParagraph

            If resoInContinuousTable Then
                CreateContinuousTable(firstNode, newRow, listItemsToDisplay.Count, False)
            Else
                CreateNoContinuousTable(firstNode, newRow, newTable, docClone, listItemsToDisplay.Count)
            End If

            CreateIncrementalFields(newTable, newRow, docClone, listIncrementalFields)
        End If

        Dim Sct As Section = docBuilder.CurrentSection
        ' Numbering restarts only in the section where the builder currently stands.
        If Sct IsNot Nothing Then
            Dim pageSetup As Aspose.Words.PageSetup = Sct.PageSetup
            pageSetup.RestartPageNumbering = True
            pageSetup.PageStartingNumber = firstNumPageMinutes
        End If

        ' bind value to not incremental fields
        Dim listValuesFieldNames As New List(Of String)
        Dim listValuesFields As New List(Of String)
        ' bind values to merge fields
        For Each field As String In listFieldsNotIncremental
            BindNotIncrementalField(field, listValuesFieldNames, listValuesFields, objCouncil, allMembersList, currentConv.Params.ListMembersFormat, listMembersFields, printDate, language, currentConv.Params)
        Next

        If listValuesFieldNames IsNot Nothing AndAlso listValuesFieldNames.Count > 0 Then
            For Each fieldToFill In listValuesFieldNames

                ' A name listed twice always resolves to the value at its first position.
                Dim valueToFill As String = listValuesFields.Item(listValuesFieldNames.IndexOf(fieldToFill))

                ' Names are matched by substring in this order, so a name containing several
                ' markers takes the first branch that matches.
                If (fieldToFill.Contains("_rtf") OrElse fieldToFill.Contains("_img")) Then
                    Dim docFieldNames As String() = docClone.MailMerge.GetFieldNames()
                    Me.BuildRtfAndImgHtml(docFieldNames, fieldToFill, valueToFill, docBuilder)
                ElseIf fieldToFill.Contains("_tbl") Then
                    Dim tbls As NodeCollection = docClone.GetChildNodes(NodeType.Table, True)
                    Me.BuildAndSendTableToWord(tbls, fieldToFill, valueToFill, docClone)
                ElseIf (fieldToFill.Contains("PfApproverSignature") OrElse fieldToFill.Contains("CpSignatureApprobateur")) Then
                    Dim docbuilder2 = New DocumentBuilder(docClone)
                    If docbuilder2.MoveToMergeField(fieldToFill) Then
                        docbuilder2.InsertHtml(valueToFill, False)
                    End If
                ElseIf fieldToFill.ToLower.Contains("titredansseance") OrElse
                       fieldToFill.ToLower.Contains("titleincouncilsession") OrElse
                       fieldToFill.ToLower.Contains("titredansordredujour") OrElse
                       fieldToFill.ToLower.Contains("titleinschedule") Then
                    If UseRtfTitle Then
                        Dim builder As DocumentBuilder = New DocumentBuilder(docClone)
                        If builder.MoveToMergeField(fieldToFill) Then
                            builder.InsertHtml(valueToFill, False)
                        End If
                    Else
                        ' Entities are decoded before tags are stripped, so encoded markup is
                        ' removed too. For example, "&lt;b&gt;Budget&lt;/b&gt;" becomes
                        ' "<b>Budget</b>" and then "Budget".
                        valueToFill = AntiXSSProtectionService.DecodeHTML(valueToFill)
                        valueToFill = Regex.Replace(valueToFill, "<[^>]*>", String.Empty)
                        docClone.MailMerge.Execute(New String() {fieldToFill}, New Object() {valueToFill})
                    End If
                ElseIf fieldToFill.Contains("SignatureAuto") Then
                    Dim builder As DocumentBuilder = New DocumentBuilder(docClone)
                    builder.MoveToDocumentEnd()
                    ' This value goes at the end of the document whatever the position of its
                    ' merge field.
                    builder.InsertHtml(valueToFill, True)
                Else
                    docClone.MailMerge.Execute(New String() {fieldToFill}, New Object() {valueToFill})
                End If
            Next
        End If
        Dim docActes As Aspose.Words.Document = Nothing
        Dim docBuilderActes As Aspose.Words.DocumentBuilder = Nothing

        Dim currentTitleinSchedule As String = String.Empty

        ' The search for the schedule field starts from the top, whatever earlier steps moved
        ' the builder to. Both the French and the English field names are accepted.
        docBuilder.MoveToDocumentStart()

        Dim isInsertScheduleFile As Boolean = False

        If docBuilder.MoveToMergeField("OrdreDuJour") Then
            isInsertScheduleFile = True
        ElseIf docBuilder.MoveToMergeField("Schedule") Then
            isInsertScheduleFile = True
        End If

        If isInsertScheduleFile Then
            Dim docFile As IO.Stream = Me.GetScheduleFile(objCouncil.IdFolder, currentConv.ID, objSession, language)

            If docFile IsNot Nothing Then
                docActes = New Aspose.Words.Document(docFile)
                docBuilderActes = New Aspose.Words.DocumentBuilder(docActes)
                docBuilderActes.MoveToDocumentStart()
                If docBuilderActes.CurrentParagraph IsNot Nothing Then

                    ' GetText includes the paragraph break, which Trim removes, so an empty
                    ' first paragraph compares equal to an empty string and is dropped.
                    currentTitleinSchedule = docBuilderActes.CurrentParagraph.GetText
                    If currentTitleinSchedule IsNot Nothing AndAlso
                   currentTitleinSchedule.Trim = String.Empty Then
                        docBuilderActes.CurrentParagraph.Remove()
                    End If

                End If
                Me.InsertDocument(docBuilder.CurrentParagraph, docActes)

                ' The paragraph that held the schedule field is removed when the insertion
                ' leaves it empty.
                If Not docBuilder.CurrentParagraph.HasChildNodes Then
                    docBuilder.CurrentParagraph.Remove()
                End If
            End If
        End If

        ' The incremental fields are bound after the schedule is inserted, and the lists are
        ' reset so that values from the first pass are not merged again.
        If hasIncrementalFields Then
            listValuesFieldNames = New List(Of String)
            listValuesFields = New List(Of String)
            Me.BindIncrementalFields(listIncrementalFields, currentConv.Params, docBuilder, objSession, generateCustomReport, lstFileCouncilTmp, fileInError, listValuesFieldNames, listValuesFields, listItemsToDisplay, objCouncil, allMembersList, listMembersFields, language)

            For Each fieldToFill In listValuesFieldNames
                Dim valueToFill As String = listValuesFields.Item(listValuesFieldNames.IndexOf(fieldToFill))

                If fieldToFill.ToLower.Contains("titredansseance") OrElse
                       fieldToFill.ToLower.Contains("titleincouncilsession") OrElse
                       fieldToFill.ToLower.Contains("titredansordredujour") OrElse
                       fieldToFill.ToLower.Contains("titleinschedule") OrElse
                       fieldToFill.ToLower.Contains("titresectionordredujour") OrElse
                       fieldToFill.ToLower.Contains("titlesectionschedule") Then
                    If UseRtfTitle Then
                        Dim builder As DocumentBuilder = New DocumentBuilder(docClone)
                        If builder.MoveToMergeField(fieldToFill) Then
                            builder.InsertHtml(valueToFill, False)
                        End If
                    Else
                        valueToFill = AntiXSSProtectionService.DecodeHTML(valueToFill)
                        valueToFill = Regex.Replace(valueToFill, "<[^>]*>", String.Empty)
                        docClone.MailMerge.Execute(New String() {fieldToFill}, New Object() {valueToFill})
                    End If
                Else
                    docClone.MailMerge.Execute(New String() {fieldToFill}, New Object() {valueToFill})
                End If

            Next
        End If

        ' The cleanup option is set only after every pass. Setting it earlier would make the
        ' first Execute calls remove the incremental fields that are filled later.
        docClone.MailMerge.CleanupOptions = MailMergeCleanupOptions.RemoveUnusedFields

        If docBuilder.MoveToMergeField("NbrPages") Then
            ' The field is re-inserted at the builder's position so that the Execute call
            ' below has a NbrPages field to fill.
            docBuilder.InsertField(" MERGEFIELD NbrPages \* MERGEFORMAT ")
            listValuesFieldNames = New List(Of String)
            listValuesFields = New List(Of String)
            ' This gives the number of the last page. For example, starting at 15 with 4 pages
            ' gives 18.
            Dim pageNumber As Long = firstNumPageMinutes + docClone.PageCount - 1
            listValuesFieldNames.Add("NbrPages")
            listValuesFields.Add(pageNumber.ToString)
            docClone.MailMerge.Execute(listValuesFieldNames.ToArray, listValuesFields.ToArray)
        ElseIf docBuilder.MoveToMergeField("NumberPages") Then
            docBuilder.InsertField(" MERGEFIELD NumberPages \* MERGEFORMAT ")
            listValuesFieldNames = New List(Of String)
            listValuesFields = New List(Of String)
            Dim pageNumber As Long = firstNumPageMinutes + docClone.PageCount - 1
            listValuesFieldNames.Add("NumberPages")
            listValuesFields.Add(pageNumber.ToString)
            docClone.MailMerge.Execute(listValuesFieldNames.ToArray, listValuesFields.ToArray)
        Else
            listValuesFieldNames = New List(Of String)
            listValuesFields = New List(Of String)
            ' Executing with no names still applies the cleanup above, so merge fields that
            ' were never filled are removed.
            docClone.MailMerge.Execute(listValuesFieldNames.ToArray, listValuesFields.ToArray)
        End If

        ' This is the page count of the generated document, not the last page number computed
        ' above.
        numberOfPages = docClone.PageCount

        docClone.Save(fileStreamTemp, SaveFormat.Docx)
        Catch
            fileStreamTemp.Close()
            IO.File.Delete(WordTempFile)
            Throw
        End Try
        fileStreamTemp.Close()

        ' The result is an in-memory copy at position 0, so the temporary file can be deleted
        ' before returning.
        Dim myFileStream As New IO.MemoryStream(IO.File.ReadAllBytes(WordTempFile))
        IO.File.Delete(WordTempFile)

        Return myFileStream

    End Function

#End Region

End Class
