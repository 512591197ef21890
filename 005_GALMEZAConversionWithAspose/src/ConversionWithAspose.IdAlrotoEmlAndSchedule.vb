' Strips or reads two custom document properties (IdAlroto and FileNameAlroto) on Word, Excel and
' PowerPoint files through Aspose, builds EML messages with attachments, and generates a schedule
' document by mail merge. Each branch picks its Aspose library from the lowercase extension that
' GetExtension returns. Methods that produce a document save it to a temporary file, read that
' file back into a new MemoryStream, and delete the file in a Finally block. The returned stream
' therefore does not depend on the temporary file. GenerateSchedule relies on IsIncrementalField
' to sort merge fields, and ExtractContent copies a range of block-level nodes between two
' markers.
Imports Aspose.Cells
Imports Aspose.Email
Imports Aspose.Email.Mapi
Imports Aspose.Slides
Imports Aspose.Words
Imports Aspose.Words.Fields
Imports Aspose.Words.MailMerging
Imports Aspose.Words.Properties
Imports Aspose.Words.Reporting
Imports Aspose.Words.Saving
Imports Aspose.Words.Tables
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.IO
Imports System.Security.AccessControl
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Brushes = System.Drawing.Brushes
Imports Color = System.Drawing.Color
Imports Point = System.Drawing.Point
Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' Removes the IdAlroto and FileNameAlroto custom properties and returns the document re-saved in
    ''' its own format, positioned at 0. On a locked or unreadable file the original stream comes
    ''' back with its properties intact.
    ''' </summary>
    Public Function RemoveIdAlrotoProperty(fileStream As IO.Stream, fileName As String) As IO.Stream
        Dim outputStream As Stream = Nothing
        ' The path is taken before the Try so the Finally block can delete whatever file a branch
        ' created, even when loading or saving throws.
        Dim tempfilePath As String = GetTemporaryFilePath()
        Dim logger As Logger = LoggingManager.GetLogger()

        Try
            ' Only the exact lowercase extensions below are handled. Any other value goes to Case
            ' Else and is returned as given, though the Finally block still rewinds it to position
            ' 0.
            Dim fileExtension As String = GetExtension(fileName)

            Select Case fileExtension
                Case "doc", "docx", "rtf"


                    ' Loading consumes the caller's stream. That stream is never closed here, and
                    ' on success it is replaced by a new MemoryStream.
                    Dim doc As Aspose.Words.Document = New Aspose.Words.Document(fileStream)

                    Dim DocumentCustomProperties As Aspose.Words.Properties.CustomDocumentProperties = doc.CustomDocumentProperties
                    ' Each property is checked before removal, so a document that lacks one or
                    ' both properties is re-saved unchanged apart from the round trip.
                    If DocumentCustomProperties("IdAlroto") IsNot Nothing Then
                        DocumentCustomProperties.Remove("IdAlroto")
                    End If
                    If DocumentCustomProperties("FileNameAlroto") IsNot Nothing Then
                        DocumentCustomProperties.Remove("FileNameAlroto")
                    End If

                    outputStream = New FileStream(tempfilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

                    ' The "docx" test must come first because "docx" also contains "doc". For
                    ' example, "docx" takes the first branch, "doc" takes the second, and "rtf"
                    ' matches neither and is saved as RTF.
                    If fileExtension.ToLower.Contains("docx") Then
                        doc.Save(outputStream, Aspose.Words.SaveFormat.Docx)
                    ElseIf fileExtension.ToLower.Contains("doc") Then
                        doc.Save(outputStream, Aspose.Words.SaveFormat.Doc)
                    Else
                        doc.Save(outputStream, Aspose.Words.SaveFormat.Rtf)
                    End If
                    ' The file stream is closed before ReadAllBytes so that all saved bytes are on
                    ' disk and the file is not held open.
                    outputStream.Close()


                    ' Replacing the parameter only changes the local variable. The caller receives
                    ' this new stream through the final Return.
                    fileStream = New IO.MemoryStream(System.IO.File.ReadAllBytes(tempfilePath))

                Case "xls", "xlsx"
                    Dim workbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(fileStream)

                    ' Here the collection is reached through workbook.Worksheets, while
                    ' GetIdAlrotoProperty reads workbook.CustomDocumentProperties.
                    Dim WorkbookCustomProperties As Aspose.Cells.Properties.CustomDocumentPropertyCollection = workbook.Worksheets.CustomDocumentProperties
                    If WorkbookCustomProperties("IdAlroto") IsNot Nothing Then
                        WorkbookCustomProperties.Remove("IdAlroto")
                    End If
                    If WorkbookCustomProperties("FileNameAlroto") IsNot Nothing Then
                        WorkbookCustomProperties.Remove("FileNameAlroto")
                    End If

                    outputStream = New FileStream(tempfilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

                    ' Only the exact value "xls" gives the 97–2003 format. The one other value
                    ' that reaches this branch, "xlsx", is saved as Xlsx.
                    If fileExtension = "xls" Then
                        workbook.Save(outputStream, Aspose.Cells.SaveFormat.Excel97To2003)
                    Else
                        workbook.Save(outputStream, Aspose.Cells.SaveFormat.Xlsx)
                    End If
                    outputStream.Close()


                    fileStream = New IO.MemoryStream(System.IO.File.ReadAllBytes(tempfilePath))

                Case "ppt", "pps"
                    Dim pres As New Aspose.Slides.Presentation(fileStream)

                    ' Each removal has its own empty Catch, so a failure on IdAlroto still lets
                    ' the FileNameAlroto removal and the save go ahead.
                    Try
                        If pres.DocumentProperties("IdAlroto") IsNot Nothing Then
                            pres.DocumentProperties.RemoveCustomProperty("IdAlroto")
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        If pres.DocumentProperties("FileNameAlroto") IsNot Nothing Then
                            pres.DocumentProperties.RemoveCustomProperty("FileNameAlroto")
                        End If
                    Catch ex As Exception

                    End Try


                    outputStream = New FileStream(tempfilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' The "ppt" and "pps" values are kept separate on save, so a slideshow file
                    ' keeps its Pps format instead of becoming a plain presentation.
                    If fileExtension = "ppt" Then
                        pres.Save(outputStream, Aspose.Slides.Export.SaveFormat.Ppt)
                    Else
                        pres.Save(outputStream, Aspose.Slides.Export.SaveFormat.Pps)
                    End If
                    outputStream.Close()


                    fileStream = New IO.MemoryStream(System.IO.File.ReadAllBytes(tempfilePath))

                ' This branch mirrors the "ppt" branch, differing only in the OpenXML save
                ' formats: "pptx" maps to Pptx and "pptm" maps to Pptm.
                Case "pptx", "pptm"
                    Dim pres As New Aspose.Slides.Presentation(fileStream)
                    Try
                        If pres.DocumentProperties("IdAlroto") IsNot Nothing Then
                            pres.DocumentProperties.RemoveCustomProperty("IdAlroto")
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        If pres.DocumentProperties("FileNameAlroto") IsNot Nothing Then
                            pres.DocumentProperties.RemoveCustomProperty("FileNameAlroto")
                        End If
                    Catch ex As Exception

                    End Try

                    outputStream = New FileStream(tempfilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    If fileExtension = "pptx" Then
                        pres.Save(outputStream, Aspose.Slides.Export.SaveFormat.Pptx)
                    Else
                        pres.Save(outputStream, Aspose.Slides.Export.SaveFormat.Pptm)
                    End If
                    outputStream.Close()


                    fileStream = New IO.MemoryStream(System.IO.File.ReadAllBytes(tempfilePath))


                ' Returning from inside the Try still runs the Finally block, so the unchanged
                ' stream comes back rewound. No temporary file exists yet at this point.
                Case Else
                    Return fileStream
            End Select

        Catch ex As Aspose.Words.IncorrectPasswordException
            ' After any caught exception, execution continues to the Finally block and the final
            ' Return. The caller receives fileStream, which is still the original stream if the
            ' failure happened before the reassignment.
            logger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)

        Catch ex As Aspose.Slides.InvalidPasswordException
            logger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)

        Catch ex As Aspose.Cells.CellsException

            ' Only a message equal to "Invalid password." (compared in uppercase) is logged. Any
            ' other Cells error is swallowed without a log entry, just like the generic Catch
            ' below.
            If ex.Message.ToUpper() = "INVALID PASSWORD." Then
                logger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)
            End If

        Catch ex As Exception

        Finally

            ' Rewinding covers both cases: the new MemoryStream that ReadAllBytes produced, and an
            ' original stream that the Aspose loader partly read before it failed.
            If fileStream IsNot Nothing Then
                fileStream.Position = 0
            End If

            ' This second Close covers a throw between opening the temporary file and the explicit
            ' Close inside a branch.
            If outputStream IsNot Nothing Then
                outputStream.Close()
            End If

            If IO.File.Exists(tempfilePath) Then
                IO.File.Delete(tempfilePath)
            End If


        End Try

        Return fileStream


    End Function

    ''' <summary>
    ''' Returns the IdAlroto value, or 0 when the extension is not handled, the property is missing
    ''' or not an integer, or the file is password-protected. fileNameAlroto is only overwritten when
    ''' FileNameAlroto is read successfully.
    ''' </summary>
    Public Function GetIdAlrotoProperty(ByRef filePath As String, fileName As String, ByRef fileNameAlroto As String) As Integer

        ' ID starts at 0 and stays at 0 for any extension that none of the cases list, because
        ' Select Case has no Case Else.
        Dim fileExtension As String = GetExtension(fileName)
        Dim ID As Integer = 0
        Dim logger As Weldarex.AlroTo.Commun.Logger = Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

        Select Case fileExtension

            Case "doc", "docx", "rtf"
                Try
                    ' Errors from the Words loader other than a wrong password are not caught
                    ' here, so they propagate to the caller.
                    Dim doc As Aspose.Words.Document = New Aspose.Words.Document(filePath)
                    Try
                        ' A missing property makes the indexer return Nothing, so .Value throws. A
                        ' value such as "4.2" or "abc" makes Parse throw. In both cases the inner
                        ' Catch leaves ID at 0, while "42" gives 42.
                        ID = Integer.Parse(doc.CustomDocumentProperties("IdAlroto").Value.ToString())
                    Catch ex As Exception
                    End Try
                    Try
                        ' fileNameAlroto is ByRef. If this read fails, the caller's variable keeps
                        ' the value it had before the call.
                        fileNameAlroto = doc.CustomDocumentProperties("FileNameAlroto").Value.ToString()
                    Catch ex As Exception
                    End Try

                Catch ex As Aspose.Words.IncorrectPasswordException
                    logger.Error("Error in sub GetIdAlrotoProperty: Impossible d'aller chercher les propriétées du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)

                End Try

            Case "xls", "xlsx"

                Try
                    ' This branch reads through workbook.CustomDocumentProperties, while
                    ' RemoveIdAlrotoProperty reaches the collection through workbook.Worksheets.
                    Dim workbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(filePath)
                    Try
                        ID = Integer.Parse(workbook.CustomDocumentProperties("IdAlroto").Value.ToString())
                    Catch ex As Exception
                    End Try

                    Try
                        fileNameAlroto = workbook.CustomDocumentProperties("FileNameAlroto").Value.ToString()
                    Catch ex As Exception
                    End Try

                Catch ex As Aspose.Cells.CellsException

                    ' Unlike the Words and Slides branches, this Catch receives every
                    ' CellsException. It rethrows all except the one whose message is "Invalid
                    ' password.", so other workbook errors still reach the caller.
                    If ex.Message.ToUpper() = "INVALID PASSWORD." Then
                        logger.Error("Error in sub GetIdAlrotoProperty: Impossible d'aller chercher les propriétés du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)
                    Else
                        Throw ex
                    End If

                End Try

            Case "ppt", "pps"

                Try
                    Dim pres As New Aspose.Slides.Presentation(filePath)

                    Try
                        ' For presentations the value is read by calling ToString on the indexer
                        ' result itself, not through a .Value member as in the Words and Cells
                        ' branches.
                        ID = Integer.Parse(pres.DocumentProperties("IdAlroto").ToString())
                    Catch ex As Exception

                    End Try
                    Try
                        fileNameAlroto = pres.DocumentProperties("FileNameAlroto").ToString()
                    Catch ex As Exception

                    End Try
                Catch ex As Aspose.Slides.InvalidPasswordException

                    ' Only a wrong-password error is handled. Any other exception from the
                    ' Presentation constructor propagates to the caller.
                    logger.Error("Error in sub GetIdAlrotoProperty: Impossible d'aller chercher les propriétés du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)
                End Try



            Case "pptx", "pptm"
                Try
                    Dim pres As New Aspose.Slides.Presentation(filePath)

                    Try
                        ' The "pptx" and "pptm" branch is the same as the "ppt" and "pps" branch.
                        ' The Presentation constructor detects the format from the file, so only
                        ' the extension list differs.
                        ID = Integer.Parse(pres.DocumentProperties("IdAlroto").ToString())
                    Catch ex As Exception

                    End Try

                    Try
                        fileNameAlroto = pres.DocumentProperties("FileNameAlroto").ToString()
                    Catch ex As Exception

                    End Try
                Catch ex As Aspose.Slides.InvalidPasswordException

                    logger.Error("Error in sub GetIdAlrotoProperty: Impossible d'aller chercher les propriétés du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)
                End Try


        End Select


        ' The result is 0 in every failure case, so a caller cannot tell a missing or invalid
        ' property from a locked file or an unhandled extension.
        Return ID

    End Function

    ''' <summary>
    ''' Returns the whole file as a byte array through a BinaryReader opened with FileMode.Open, so
    ''' the file must already exist.
    ''' </summary>
    Public Function StreamAttachment(FilePath As String) As Byte()
        'Exemple de Lecture de Fichier en Stream et en Binaire
        Dim binReader As BinaryReader = New BinaryReader(File.Open(FilePath, FileMode.Open))
        ' The length goes through its string form into Int32.Parse. A file longer than
        ' 2,147,483,647 bytes makes Parse throw OverflowException.
        Dim fileBytes As Byte() = binReader.ReadBytes(Int32.Parse(binReader.BaseStream.Length.ToString()))
        binReader.Close()
        Return fileBytes

    End Function

    ''' <summary>
    ''' Builds a single MailMessage from the given fields and attachments and saves it as EML at
    ''' filePath. Any address that cannot be parsed is kept as a text line at the top of the body
    ''' instead of being dropped.
    ''' </summary>
    Public Sub ConvertEmailtoEml(objSession As DALSession, dateCourriel As DateTime, form As String, subject As String, objFrom As String, objTo As String, objCC As String, lstAttachments As AttachedFileList, filePath As String, htmlform As Boolean)

        'Créer un courriel
        Dim mailMessage As New Aspose.Email.MailMessage()

        mailMessage.Date = dateCourriel

        mailMessage.Subject = subject

        'Ajouter l'expéditeur
        Dim EmailFrom As Aspose.Email.MailAddress = Nothing

        'Ajouter destinataire      
        Dim EmailTo As Aspose.Email.MailAddress = Nothing

        'Ajouter destinataire en copie
        Dim EmailCC As Aspose.Email.MailAddress = Nothing

        Dim fromTexte As String = String.Empty
        Dim toTexte As String = String.Empty
        Dim ccTexte As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(objFrom) Then
                ' If the MailAddress constructor rejects objFrom, the Catch records a "De : " line
                ' instead, and the message keeps no From address.
                EmailFrom = New Aspose.Email.MailAddress(objFrom, True)
                mailMessage.From = EmailFrom
            End If
        Catch ex As Exception
            fromTexte = "De : " & objFrom
        End Try

        Try
            If Not String.IsNullOrEmpty(objTo) Then
                EmailTo = New Aspose.Email.MailAddress(objTo, True)
                ' Only one MailAddress is built from the whole objTo string. When that string is
                ' rejected, it is preserved as an "À : " text line.
                mailMessage.To = EmailTo
            End If
        Catch ex As Exception
            toTexte = "À : " & objTo
        End Try

        Try
            If Not String.IsNullOrEmpty(objCC) Then
                EmailCC = New Aspose.Email.MailAddress(objCC, True)
                mailMessage.CC = EmailCC
            End If
        Catch ex As Exception
            ccTexte = "CC : " & objCC
        End Try

        'doit il etre en html ?
        If htmlform Then

            ' Lines are prepended in the order CC, then To, then From, so the final body reads
            ' From, To, CC. For example, an invalid From "x" and an invalid CC "y" give "De : x",
            ' then "CC : y", then the original form.
            If Not String.IsNullOrEmpty(ccTexte) Then
                form = ccTexte & vbLf & form
            End If
            If Not String.IsNullOrEmpty(toTexte) Then
                form = toTexte & vbLf & form
            End If
            If Not String.IsNullOrEmpty(fromTexte) Then
                form = fromTexte & vbLf & form
            End If
            mailMessage.HtmlBody = form
        Else

            ' The plain-text path adds the same prefix lines as the HTML path. The only difference
            ' is that the result goes to Body instead of HtmlBody.
            If Not String.IsNullOrEmpty(ccTexte) Then
                form = ccTexte & vbLf & form
            End If
            If Not String.IsNullOrEmpty(toTexte) Then
                form = toTexte & vbLf & form
            End If
            If Not String.IsNullOrEmpty(fromTexte) Then
                form = fromTexte & vbLf & form
            End If

            mailMessage.Body = form


        End If

        Dim HTMLUbicationList As New List(Of String)
        Dim AttachmentNameList As New List(Of String)

        If lstAttachments IsNot Nothing Then
            'Parcourir tous les attachments
            For Each objAttachment As AttachedFile In lstAttachments
                'on exclu la gestion du mail texte en tant que fichier attachement
                If objAttachment.FileName <> "TEXT.htm" Then
                    With objAttachment
                        Dim strm As Stream
                        ' A non-zero RawDataID selects the stored data record. A RawDataID of 0
                        ' means the attachment is read from disk through its UniqueFileName.
                        If .RawDataID <> 0 Then
                            'Pour les fichier qui sont EN MODE RAW
                            strm = (New GALMEZA.Weldarex.AlroTo.GED.DataFichier).Get(objSession, .RawDataID).Data
                        Else
                            'Pour les fichiers qui sont en mode physique sur un disque logique
                            strm = Weldarex.AlroTo.Commun.AlroToUtils.ReadFileFromDisk(.UniqueFileName)
                        End If

                        ' The attachment takes its content from the stream and its MIME type from
                        ' ContentType. The Name set next is what the EML shows as the attachment's
                        ' file name.
                        Dim attach As New Aspose.Email.Attachment(strm, objAttachment.ContentType)

                        attach.Name = .FileName
                        mailMessage.AddAttachment(attach)
                    End With
                End If
            Next
        End If

        ' The message is written straight to filePath in EML format. Nothing is returned, so the
        ' file is the method's only output.
        mailMessage.Save(filePath, New EmlSaveOptions(Aspose.Email.MailMessageSaveType.EmlFormat))

    End Sub

    Public Function GenerateSchedule(ByVal objCouncil As CouncilSession,
                                    ByVal params As Parametres, fileStream As IO.Stream,
                                    listFieldsNotIncremental As List(Of String),
                                    listAllIncrementalFieldsToMerge As List(Of String),
                                    ByVal objSession As DALSession, ScheduleInContinuousTable As Boolean, PrintDate As String,
                                   listMembersFields As List(Of String), allMembersList As SortableBindingList(Of Councillor),
                                    language As String, removeUnusedfields As Boolean, ByRef listAllFieldsIncremental As List(Of String)) As IO.Stream

        ' The stream is rewound because a caller may already have read it, for example through
        ' RemoveIdAlrotoProperty, and Aspose reads from the current position.
        fileStream.Position = 0
        Dim templateDoc As Aspose.Words.Document = New Aspose.Words.Document(fileStream)

        Dim scheduleText As String = String.Empty

        ' All later edits go to this deep copy, so templateDoc keeps the original layout.
        Dim doc As Aspose.Words.Document = CType(templateDoc.Clone(True), Aspose.Words.Document)


        'Pour l'item il faut vérifier s'il y a un ou plusieurs marges pour le remplissage incrémental
        Dim mailMergeFields As String() = doc.MailMerge.GetFieldNames()
        ' Incremental field names are collected without duplicates, in first-seen order. For
        ' example, "Titre0", "Date", "Titre0" gives ["Titre0"].
        Dim listFieldsIncremental As New List(Of String)
        For Each fieldName As String In mailMergeFields

            If IsIncrementalField(fieldName) Then

                If listFieldsIncremental.IndexOf(fieldName) = -1 Then
                    listFieldsIncremental.Add(fieldName)
                End If
            End If
        Next

        ' The ByRef list is filled only while it is empty. Once a call has seeded it, later calls
        ' that share the list keep the first template's set.
        If listAllFieldsIncremental.Count = 0 AndAlso listFieldsIncremental.Count > 0 Then
            For Each fieldName As String In listFieldsIncremental
                listAllFieldsIncremental.Add(fieldName)
            Next
        End If

        'On va chercher le tableau
        ' Create a document builder to construct the document.
        Dim builder As New DocumentBuilder(doc)

        Dim table As Aspose.Words.Tables.Table = Nothing
        Dim currentrow As Aspose.Words.Tables.Row = Nothing


        'Adapter le format final du tableau

        Dim tempfilePath As String = GetTemporaryFilePath()
        Dim outputStream As New FileStream(tempfilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Try


        ' Rows for the schedule are built only when FindMergeField returns True. The anchor is the
        ' paragraph where the builder then stands, and objCouncil.Items.Count sets how many
        ' entries are created.
        If FindMergeField(builder) Then

            Dim currentNode As Node = builder.CurrentParagraph

            If ScheduleInContinuousTable Then
                'Le calendrier est dans le même tableau
                CreateContinuousTable(currentNode, currentrow, objCouncil.Items.Count, False)
            Else
                'Le calendrier est en format libre dans le doc
                CreateNoContinuousTable(currentNode, currentrow, table, doc, objCouncil.Items.Count)

            End If

            CreateIncrementalFields(table, currentrow, doc, listFieldsIncremental)

        End If

        Dim listFieldsName As New List(Of String)
        Dim listFieldsValue As New List(Of String)

        'Le Write est gérer avec des string il faut considerer la possibilite que les liens soit une image a inserer non un ecriture en dur pour la mise en page
        'Que les champs qui sont dans le fichier word importé (sans les marges incrémentielles)
        For Each fieldName As String In listFieldsNotIncremental
            ' Each call appends to listFieldsName and listFieldsValue, which must stay aligned
            ' index by index for the mail merge at the end.
            BindNotIncrementalField(fieldName, listFieldsName, listFieldsValue, objCouncil, allMembersList, params.ListMembersFormat, listMembersFields, PrintDate, language, params)
        Next

        If listAllFieldsIncremental.Count > 0 Then
            Dim incrementalFieldsToMerge As New List(Of String)
            'Générer seulement les champs incrémental qui sont passés dans les critères
            If listAllIncrementalFieldsToMerge.Count = 0 Then
                ' An empty filter means every incremental field is merged. This assigns the
                ' caller's list instance, not a copy, so changes to
                ' incrementalFieldsToMerge also change the caller's list.
                incrementalFieldsToMerge = listAllFieldsIncremental
            Else
                ' Filtering keeps the order of listAllFieldsIncremental. For example, all fields
                ' ["A0","B0","C0"] with a filter of ["C0","A0"] gives ["A0","C0"].
                For Each field As String In listAllFieldsIncremental
                    If listAllIncrementalFieldsToMerge.IndexOf(field) > -1 Then
                        incrementalFieldsToMerge.Add(field)
                    End If
                Next
            End If


            ' Incremental values are appended to the same two parallel lists that the
            ' non-incremental fields filled.
            BindIncrementalFieldsForSchedule(listFieldsName, listFieldsValue, incrementalFieldsToMerge, builder, objSession, objCouncil, params, allMembersList, listMembersFields, language)

        End If


        builder.MoveToDocumentStart()

        If removeUnusedfields Then
            ' Without this option, merge fields that get no value stay in the output document.
            doc.MailMerge.CleanupOptions = MailMergeCleanupOptions.RemoveUnusedFields
        End If

        ' Names and values are paired by position, so the merge depends on both lists having the
        ' same length.
        doc.MailMerge.Execute(listFieldsName.ToArray(), listFieldsValue.ToArray())
        doc.Save(outputStream, Aspose.Words.SaveFormat.Docx)
        ' The stream is closed before reading the file back, so every saved byte is on disk.
        outputStream.Close()

        ' The returned MemoryStream holds its own copy of the bytes, which lets the Finally block
        ' delete the temporary file right after.
        Return New IO.MemoryStream(System.IO.File.ReadAllBytes(tempfilePath))
        Finally
            ' The temporary file is closed and deleted even when template loading, table building
            ' or merging throws. In that case the exception still reaches the caller.
            outputStream.Close()
            If IO.File.Exists(tempfilePath) Then
                IO.File.Delete(tempfilePath)
            End If
        End Try


    End Function

    Private Function IsIncrementalField(fieldName As String) As Boolean
        ' A name counts as incremental if it contains the digit "0" anywhere, checked before
        ' lowercasing. For example, "Item0Titre" returns True at once.
        If fieldName.Contains("0") Then
            Return True
        End If

        ' Apart from names with "0", only four fixed names count as incremental, compared
        ' case-insensitively. For example, "ProposePar" becomes "proposepar" and returns True,
        ' while "Date" returns False.
        fieldName = fieldName.ToLower
        If fieldName = "proposepar" OrElse fieldName = "appuyepar" OrElse fieldName = "proposedby" OrElse fieldName = "supportedby" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns clones of the block-level nodes from startNode's paragraph or table to endNode's.
    ''' The first and last blocks go through ProcessMarker with the original marker nodes and
    ''' isInclusive. The document itself is not changed.
    ''' </summary>
    Public Function ExtractContent(startNode As Node, endNode As Node, isInclusive As Boolean) As ArrayList

        'Vérifier si les paramètres nodes sont valides
        VerifyParameterNodes(startNode, endNode)

        Dim nodes As New ArrayList
        Try


            ' The original markers are kept because the loop below moves startNode and endNode up
            ' to their enclosing blocks, while ProcessMarker still needs the exact nodes.
            Dim startNodeRef As Node = startNode
            Dim endNodeRef As Node = endNode
            'Gérer les cas où la node est dans les tableaux
            While startNode.NodeType <> Aspose.Words.NodeType.Paragraph AndAlso startNode.NodeType <> Aspose.Words.NodeType.[Table]
                startNode = startNode.ParentNode
            End While

            While endNode.NodeType <> Aspose.Words.NodeType.Paragraph AndAlso endNode.NodeType <> Aspose.Words.NodeType.[Table]
                endNode = endNode.ParentNode
            End While


            Dim isExtracting As Boolean = True

            Dim isStartingNode As Boolean = True

            Dim isEndingNode As Boolean = False


            'Boucle qui va cloner les nodes et les ajouter au array pour être ajouter après à la structure
            While isExtracting
                ' Clone la node courante et son contenu
                Dim cloneNode As CompositeNode = CType(startNode.Clone(True), CompositeNode)

                ' When both markers are in the same block, this is True on the first pass, and
                ' both ProcessMarker calls below run on the same clone before the loop ends.
                isEndingNode = startNode.Equals(endNode)

                If isStartingNode Or isEndingNode Then

                    If isStartingNode Then
                        ProcessMarker(cloneNode, nodes, startNodeRef, isInclusive, isStartingNode, isEndingNode)
                        isStartingNode = False
                    End If

                    If isEndingNode Then
                        ProcessMarker(cloneNode, nodes, endNodeRef, isInclusive, isStartingNode, isEndingNode)
                        isExtracting = False
                    End If
                Else
                    ' Blocks strictly between the two markers are copied whole, with all their
                    ' content.
                    nodes.Add(cloneNode)
                End If


                'S'il n'y a plus de frère, on passe au prochain paragraphe ou tableau dans l'ordre du document
                If startNode.NextSibling Is Nothing AndAlso isExtracting Then

                    ' With no next sibling, the walk continues in document pre-order and skips
                    ' everything that is not a Paragraph or Table. This lets the range cross cell,
                    ' row and section boundaries.
                    startNode = startNode.NextPreOrder(startNode.Document)

                    While startNode.NodeType <> Aspose.Words.NodeType.Paragraph AndAlso startNode.NodeType <> Aspose.Words.NodeType.[Table]
                        startNode = startNode.NextPreOrder(startNode.Document)
                    End While
                Else

                    ' Passe a la node sœur suivante
                    startNode = startNode.NextSibling

                End If

            End While
        Catch ex As Exception

        End Try

        ' Any exception, including reaching the end of the document before endNode, ends the walk
        ' silently, and only the clones collected so far are returned.
        Return nodes

    End Function


End Class
