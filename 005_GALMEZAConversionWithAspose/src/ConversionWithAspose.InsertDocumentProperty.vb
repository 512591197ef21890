Imports System.IO
Imports Aspose.Words
Imports GALMEZA.Weldarex.AlroTo.Exception
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Aspose.Words.LoadOptions
Imports Aspose.Words.Tables
Imports Aspose.Words.Drawing
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Web
Imports System.Security.Permissions
Imports System.Diagnostics.CodeAnalysis
Imports Shape = Aspose.Words.Drawing.Shape
Imports Aspose.Words.Replacing
Imports System.Text.Encoding
Imports GALMEZA.Weldarex.AlroTo.BO

Partial Public Class ConversionWithAspose

    ''' <summary>
    ''' Ajouter les metadonnes de AlroTo à un document Word, Excel ou PowerPoint
    ''' </summary>
    ''' <param name="fstream">Flux du document</param>
    ''' <param name="fileName">Nom du fichier</param>
    ''' <param name="idAlroto">Identitifiant AlroTo du document</param>
    ''' <param name="filePathWord">Chemin du fichier temporaire Word</param>
    ''' <param name="filePath">Chemin du fichier final</param>
    ''' <returns>Un flux mémoire avec les métadonnées intégrées</returns>
    Public Function InsertDocumentProperty(ByVal fstream As Stream, ByVal fileName As String, ByVal idAlroto As Long, ByVal filePathWord As String, Optional ByVal filePath As String = Nothing) As Stream
        ' When no final path is given, a fresh temporary path is used instead. The Finally block
        ' deletes whatever file sits at filePath, so this file only serves as scratch space
        ' between saving and reading back.
        If String.IsNullOrEmpty(filePath) Then
            filePath = GetTemporaryFilePath()
        End If
        ' This is declared outside the Try so that the Finally block can close it whichever branch
        ' fails.
        Dim fileStreamTemp As FileStream = Nothing
        Dim objLogger As Logger = LoggingManager.GetLogger()
        Try
            ' The extension picks both the library that loads the document and the format it is
            ' saved back in. An extension outside the listed cases leaves the stream untouched.
            Dim extension = GetExtension(fileName)
            ' The PowerPoint property holds the id as an Integer where it fits, else as a Double.
            Dim idAlrotoSlides As Object = If(idAlroto > Int32.MaxValue OrElse idAlroto < Int32.MinValue, CObj(CDbl(idAlroto)), CObj(CInt(idAlroto)))
            Select Case extension
                Case "doc", "docx", "rtf"
                    ' This empty document is always replaced by one of the two loads just below.
                    Dim doc As New Aspose.Words.Document()
                    ' When filePathWord is given, the Word document is read from that file and the
                    ' content of fstream is not used for loading.
                    If String.IsNullOrEmpty(filePathWord) Then
                        doc = New Aspose.Words.Document(fstream)
                    Else
                        doc = New Aspose.Words.Document(filePathWord)
                    End If
                    ' Each property follows the same rule. It is added when absent. When it is
                    ' present with a different value, it is removed and added again. A matching
                    ' value leaves it as it is.
                    Dim customProperties = doc.CustomDocumentProperties()
                    If customProperties("IdAlroto") Is Nothing Then
                        customProperties.Add("IdAlroto", idAlroto)
                    Else
                        ' The stored id is compared as a Double against the Long. For example, a
                        ' stored 42 and an idAlroto of 42 match, so nothing is rewritten.
                        If Not customProperties("IdAlroto").ToDouble() = idAlroto Then
                            customProperties.Remove("IdAlroto")
                            customProperties.Add("IdAlroto", idAlroto)
                        End If
                    End If
                    If customProperties("FileNameAlroto") Is Nothing Then
                        customProperties.Add("FileNameAlroto", fileName)
                    Else
                        ' The name is compared as text, so only an exact match leaves the existing
                        ' value in place.
                        If Not customProperties("FileNameAlroto").ToString() = fileName Then
                            customProperties.Remove("FileNameAlroto")
                            customProperties.Add("FileNameAlroto", fileName)
                        End If
                    End If
                    ' The document is written to disk and then read fully back into a new
                    ' MemoryStream, which becomes the returned stream. The scratch file itself is
                    ' removed in Finally.
                    fileStreamTemp = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' The docx test must come first, because "docx" also contains "doc". rtf is
                    ' the only case left for the final branch.
                    If extension.ToLower().Contains("docx") Then
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Docx)
                    ElseIf extension.ToLower.Contains("doc") Then
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Doc)
                    Else
                        ' lecture ecriture rtf
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Rtf)
                    End If
                    fileStreamTemp.Close()
                    fstream = New MemoryStream(File.ReadAllBytes(filePath))

                ' Workbooks use the same add-or-replace rule on their custom properties. Only
                ' "xls" is saved in the 97-2003 format; "xlsx" is saved as Xlsx.
                Case "xls", "xlsx"
                    Dim xlsWorkbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(fstream)
                    Dim xlsCustomProperties = xlsWorkbook.Worksheets.CustomDocumentProperties
                    If xlsCustomProperties("IdAlroto") Is Nothing Then
                        xlsCustomProperties.Add("IdAlroto", idAlroto)
                    Else
                        If Not xlsCustomProperties("IdAlroto").ToDouble() = idAlroto Then
                            xlsCustomProperties.Remove("IdAlroto")
                            xlsCustomProperties.Add("IdAlroto", idAlroto)
                        End If
                    End If
                    If xlsCustomProperties("FileNameAlroto") Is Nothing Then
                        xlsCustomProperties.Add("FileNameAlroto", fileName)
                    Else
                        If Not xlsCustomProperties("FileNameAlroto").ToString() = fileName Then
                            xlsCustomProperties.Remove("FileNameAlroto")
                            xlsCustomProperties.Add("FileNameAlroto", fileName)
                        End If
                    End If
                    fileStreamTemp = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    If extension = "xls" Then
                        xlsWorkbook.Save(fileStreamTemp, Aspose.Cells.SaveFormat.Excel97To2003)
                    Else
                        xlsWorkbook.Save(fileStreamTemp, Aspose.Cells.SaveFormat.Xlsx)
                    End If
                    fileStreamTemp.Close()
                    fstream = New MemoryStream(File.ReadAllBytes(filePath))

                ' When the lookup returns Nothing, this block writes no property. The value is set
                ' only by the mismatch branch, or by the Catch when the lookup or the conversion
                ' throws.
                Case "ppt", "pps"
                    Dim pptPresentation As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(fstream)
                    Dim pptCustomProperties = pptPresentation.DocumentProperties()
                    Try
                        If Not pptCustomProperties("IdAlroto") Is Nothing Then
                            ' CDbl turns the stored value into a Double, so an Integer or a Double
                            ' property can be compared with the Long id.
                            If Not CDbl(pptCustomProperties("IdAlroto")) = idAlroto Then
                                pptCustomProperties.RemoveCustomProperty("IdAlroto")
                                ' After removal, the value is set through the indexer with
                                ' idAlrotoSlides, so it is stored as an Integer or a Double as
                                ' chosen above.
                                pptCustomProperties("IdAlroto") = idAlrotoSlides
                            End If
                        End If
                    Catch ex As System.Exception
                        pptCustomProperties("IdAlroto") = idAlrotoSlides
                    End Try
                    Try
                        ' The file name goes through the same lookup, compare and Catch fallback
                        ' as the id, using ToString for the comparison.
                        If Not pptCustomProperties("FileNameAlroto") Is Nothing Then
                            If Not pptCustomProperties("FileNameAlroto").ToString() = fileName Then
                                pptCustomProperties.RemoveCustomProperty("FileNameAlroto")
                                pptCustomProperties("FileNameAlroto") = fileName
                            End If
                        End If
                    Catch ex As System.Exception
                        pptCustomProperties("FileNameAlroto") = fileName
                    End Try

                    fileStreamTemp = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' Only the exact extension "ppt" saves as Ppt; "pps" keeps its own Pps format.
                    If extension = "ppt" Then
                        pptPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Ppt)
                    Else
                        pptPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pps)
                    End If
                    fileStreamTemp.Close()
                    fstream = New MemoryStream(File.ReadAllBytes(filePath))

                ' This follows the same steps as the ppt branch, with the result saved as pptx or
                ' as pptm according to the extension.
                Case "pptx", "pptm"
                    Dim pptxPresentation As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(fstream)
                    Dim pptxCustomProperties = pptxPresentation.DocumentProperties()
                    Try
                        If Not pptxCustomProperties("IdAlroto") Is Nothing Then
                            If Not CDbl(pptxCustomProperties("IdAlroto")) = idAlroto Then
                                pptxCustomProperties.RemoveCustomProperty("IdAlroto")
                                pptxCustomProperties("IdAlroto") = idAlrotoSlides
                            End If
                        End If
                    Catch ex As System.Exception
                        pptxCustomProperties("IdAlroto") = idAlrotoSlides
                    End Try
                    Try
                        If Not pptxCustomProperties("FileNameAlroto") Is Nothing Then
                            If Not pptxCustomProperties("FileNameAlroto").ToString() = fileName Then
                                pptxCustomProperties.RemoveCustomProperty("FileNameAlroto")
                                pptxCustomProperties("FileNameAlroto") = fileName
                            End If
                        End If
                    Catch ex As System.Exception
                        pptxCustomProperties("FileNameAlroto") = fileName
                    End Try

                    fileStreamTemp = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    If extension = "pptx" Then
                        pptxPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pptx)
                    Else
                        pptxPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pptm)
                    End If
                    fileStreamTemp.Close()
                    fstream = New MemoryStream(File.ReadAllBytes(filePath))

                ' Returning here still runs the Finally block, which rewinds the input stream to
                ' position 0 and deletes filePath if it exists.
                Case Else
                    Return fstream
            End Select

        Catch exceptionAspose As Aspose.Words.IncorrectPasswordException
            ' Password errors are only logged, and execution then reaches the final Return. That
            ' returns fstream as it was when the error occurred, which is the input stream unless
            ' the failure came after it was replaced.
            objLogger.[Error]("Error In Sub InsertDocumentProperty: Impossible de mettres les informations AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, exceptionAspose)
        Catch exc As Aspose.Slides.InvalidPasswordException
            objLogger.[Error]("Error in sub InsertDocumentProperty: Impossible de mettres les informations AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, exc)
        Catch excAsposeExcel As Aspose.Cells.CellsException
            ' Cells signals a locked workbook only through this exact uppercased message, period
            ' included. Every other Cells error gets the general message.
            If excAsposeExcel.Message.ToUpper() = "INVALID PASSWORD." Then
                objLogger.[Error]("Error in sub InsertDocumentProperty: Impossible de mettres les informations AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, excAsposeExcel)
            Else
                objLogger.[Error]("Error in sub InsertDocumentProperty: Impossible de mettre les informations AlroTo du document. Pour le fichier : " & fileName, excAsposeExcel)
            End If
        Catch ex As System.Exception
            objLogger.[Error]("Error in sub InsertDocumentProperty: Impossible de mettre les informations AlroTo du document. Pour le fichier : " & fileName, ex)
        Finally
            ' Cleanup happens in this order: close the scratch stream, rewind the result so the
            ' caller reads from its start, then delete the scratch file.
            If Not fileStreamTemp Is Nothing Then
                fileStreamTemp.Close()
            End If
            If Not fstream Is Nothing Then
                fstream.Position = 0
            End If
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        End Try
        Return fstream
    End Function

    ''' <summary>
    ''' Enlever les métadonnées AlroTo d'un document
    ''' </summary>
    ''' <param name="filePath">Chemin du fichier</param>
    ''' <param name="fileName">Nom du fichier</param>
    ''' <returns>Un tableau de byte avec les métadonnées IdAlroto enlevées</returns>
    Public Function RemoveIdAlrotoProperty(ByVal filePath As String, ByVal fileName As String) As Byte()
        ' The scratch path always comes from Path.GetTempFileName, which creates an empty file.
        ' The Finally block removes that file.
        Dim filePathTemp As String = Path.GetTempFileName()
        Dim fileStreamTemp As FileStream = Nothing
        ' This stays Nothing when the extension is not listed or when any error occurs, so the
        ' caller gets Nothing rather than an exception.
        Dim streamResult As Byte() = Nothing
        Dim objLogger As Logger = LoggingManager.GetLogger()
        Try
            ' Documents are loaded from the file at filePath; fileName only supplies the extension
            ' and the text of the log messages.
            Dim extension = GetExtension(fileName)
            Select Case extension
                Case "doc", "docx", "rtf"
                    ' Only the Word branch also removes IdDynamicForm; the other formats drop just
                    ' the two AlroTo properties.
                    Dim doc As New Aspose.Words.Document(filePath)
                    Dim customProperties = doc.CustomDocumentProperties()
                    ' Each removal is guarded by a lookup, so a missing property is simply
                    ' skipped.
                    If Not customProperties("IdAlroto") Is Nothing Then
                        customProperties.Remove("IdAlroto")
                    End If

                    If Not customProperties("FileNameAlroto") Is Nothing Then
                        customProperties.Remove("FileNameAlroto")
                    End If

                    If Not customProperties("IdDynamicForm") Is Nothing Then
                        customProperties.Remove("IdDynamicForm")
                    End If

                    fileStreamTemp = New FileStream(filePathTemp, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' The "docx" test comes before "doc" for the same reason as in
                    ' InsertDocumentProperty.
                    If extension.ToLower().Contains("docx") Then
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Docx)
                    ElseIf extension.ToLower.Contains("doc") Then
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Doc)
                    Else
                        ' lecture ecriture rtf
                        doc.Save(fileStreamTemp, Aspose.Words.SaveFormat.Rtf)
                    End If
                    fileStreamTemp.Close()
                    streamResult = File.ReadAllBytes(filePathTemp)

                Case "xls", "xlsx"
                    ' The workbook is read from disk. Its two properties are removed only when
                    ' present, and it is saved back in the format matching its extension.
                    Dim xlsWorkbook As Aspose.Cells.Workbook = New Aspose.Cells.Workbook(filePath)
                    Dim xlsCustomProperties = xlsWorkbook.Worksheets.CustomDocumentProperties
                    If Not xlsCustomProperties("IdAlroto") Is Nothing Then
                        xlsCustomProperties.Remove("IdAlroto")
                    End If

                    If Not xlsCustomProperties("FileNameAlroto") Is Nothing Then
                        xlsCustomProperties.Remove("FileNameAlroto")
                    End If

                    fileStreamTemp = New FileStream(filePathTemp, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    If extension = "xls" Then
                        xlsWorkbook.Save(fileStreamTemp, Aspose.Cells.SaveFormat.Excel97To2003)
                    Else
                        xlsWorkbook.Save(fileStreamTemp, Aspose.Cells.SaveFormat.Xlsx)
                    End If
                    fileStreamTemp.Close()
                    streamResult = File.ReadAllBytes(filePathTemp)

                ' Any exception from looking up or removing a property is swallowed, so the
                ' presentation is still saved with whatever properties remain.
                Case "ppt", "pps"
                    Dim pptPresentation As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(filePath)
                    Try
                        If Not pptPresentation.DocumentProperties("IdAlroto") Is Nothing Then
                            pptPresentation.DocumentProperties.RemoveCustomProperty("IdAlroto")
                        End If
                    Catch ex As System.Exception

                    End Try
                    Try
                        If Not pptPresentation.DocumentProperties("FileNameAlroto") Is Nothing Then
                            pptPresentation.DocumentProperties.RemoveCustomProperty("FileNameAlroto")
                        End If
                    Catch ex As System.Exception

                    End Try

                    fileStreamTemp = New FileStream(filePathTemp, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' "ppt" saves as Ppt and "pps" as Pps, so the output keeps the input's format.
                    If extension = "ppt" Then
                        pptPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Ppt)
                    Else
                        pptPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pps)
                    End If
                    fileStreamTemp.Close()
                    streamResult = File.ReadAllBytes(filePathTemp)

                Case "pptx", "pptm"
                    ' This repeats the ppt steps, with the result saved as pptx or pptm.
                    Dim pptxPresentation As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(filePath)
                    Try
                        If Not pptxPresentation.DocumentProperties("IdAlroto") Is Nothing Then
                            pptxPresentation.DocumentProperties.RemoveCustomProperty("IdAlroto")
                        End If
                    Catch ex As System.Exception

                    End Try
                    Try
                        If Not pptxPresentation.DocumentProperties("FileNameAlroto") Is Nothing Then
                            pptxPresentation.DocumentProperties.RemoveCustomProperty("FileNameAlroto")
                        End If
                    Catch ex As System.Exception

                    End Try

                    fileStreamTemp = New FileStream(filePathTemp, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    If extension = "pptx" Then
                        pptxPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pptx)
                    Else
                        pptxPresentation.Save(fileStreamTemp, Aspose.Slides.Export.SaveFormat.Pptm)
                    End If
                    fileStreamTemp.Close()
                    streamResult = File.ReadAllBytes(filePathTemp)

            End Select

        Catch exceptionAspose As Aspose.Words.IncorrectPasswordException
            objLogger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, exceptionAspose)
        Catch exc As Aspose.Slides.InvalidPasswordException
            objLogger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, exc)
        Catch excAsposeExcel As Aspose.Cells.CellsException
            ' Only the password case is logged. Other Cells errors pass silently, like everything
            ' reaching the general Catch below, and the method then returns Nothing.
            If excAsposeExcel.Message.ToUpper() = "INVALID PASSWORD." Then
                objLogger.Error("Error in sub RemoveIdAlrotoProperty: Impossible d'enlever les propriétés AlroTo du document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, excAsposeExcel)
            End If
        Catch ex As System.Exception
        Finally
            ' The scratch stream is closed and the temp file deleted on every path, including
            ' success after its bytes were read.
            If Not fileStreamTemp Is Nothing Then
                fileStreamTemp.Close()
            End If
            If File.Exists(filePathTemp) Then
                File.Delete(filePathTemp)
            End If
        End Try
        ' These are the bytes of the rewritten copy; the file at filePath itself is never
        ' modified.
        Return streamResult
    End Function

End Class
