' Converts one input stream, chosen by the extension of fileName, into a PDF in a new temporary
' disk file, appends that file's path to TmpFileList and updates numberOfPage. For PDF input, each
' signature field is either replaced by a stamped picture of how it looks or flattened before
' saving. Images are laid on one zero-margin page and shrunk to fit, while Word, HTML, Excel,
' PowerPoint, Visio, text and mail formats go through the matching Aspose library's PDF export.
' Mail messages call this same method for each attachment, after the message's own path is listed
' but before its body is written. When a conversion fails, the catch blocks drop and delete the
' temporary file, add fileName to tmpFileInError when that list exists, log, and rethrow a DAL
' exception, with password-protection cases mapped to FileLockedByPassword.
Option Strict Off
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun

Partial Public Class ConversionWithAspose

#Region "Ajoute d'un fichier ( stream ) à la liste temporaire disque sous format PDF"

    ''' <summary>
    ''' Sub For Add stream to TmpFileList.
    ''' </summary>
    ''' <param name="TmpFileList"></param>
    ''' <param name="fileName"></param>
    ''' <param name="fileStream"></param>
    ''' <param name="numberOfPage"></param>
    ''' <param name="tmpFileInError"></param>
    ''' <param name="CountPage"></param>
    ''' <remarks></remarks>
    Public Sub MergeDiskFilePDF(ByRef TmpFileList As List(Of String), ByVal fileName As String, ByVal fileStream As Stream, ByRef numberOfPage As Integer, ByRef tmpFileInError As List(Of String), Optional CountPage As Boolean = False)
        ' Writes the stream as a PDF into a new temporary file and records that file's path in
        ' TmpFileList. tmpFilePath holds that path. It stays empty if the
        ' failure happens before a path is taken, so the catch blocks then remove nothing and
        ' delete nothing.
        Dim tmpFilePath As String = String.Empty
        ' Declared without a value, so it is Nothing until a branch opens the output file; the
        ' catch blocks test for Nothing before closing it, which covers failures that happen
        ' before any file is opened.
        Dim myFile As FileStream
        ' The logger is fetched before the Try so every catch block below can write to it.
        Dim log As Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()
        Try
            'L'extension du fichier passer en paramètre de la fonction
            Dim extension As String = GetExtension(fileName)
            'Le stream dans le fichier temporaire  disque
            Select Case extension
                ' Each Case compares the extension with lowercase names written without a dot; a
                ' value that matches none of them reaches Case Else and is rejected as an
                ' unsupported format.
                Case "pdf"
                    ''Si Le Fichier est en pdf on le place d'abord en sur disque
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ' FileMode.Create truncates any existing file at that path, so the PDF written
                    ' below never keeps trailing bytes from earlier content.
                    myFile = New FileStream(tmpFilePath, FileMode.Create)
                    ''Si Le Fichier est en pdf on le lit directement via PdfFileEditor
                    Dim FilesToMerge(0) As Stream
                    Dim pdfEditor As Aspose.Pdf.Facades.PdfFileEditor = New Aspose.Pdf.Facades.PdfFileEditor()
                    FilesToMerge(0) = fileStream
                    Try
                        ' Cas des champs de signature (num comme xpdf)
                        ' Les conserver comme images
                        Dim fieldsSelected As Integer = 0
                        ' A second reader over the same input stream, used to inspect and change
                        ' form fields; its result is saved only when at least one signature field
                        ' was handled.
                        Dim oDoc As Aspose.Pdf.Document = New Aspose.Pdf.Document(fileStream)
                        If oDoc.Form.Count > 0 Then
                            Dim fld As Integer = 0
                            ' The bound is read again on every pass because handled fields leave
                            ' the form and the count shrinks while the loop runs.
                            While fld < oDoc.Form.Count
                                ' TryCast yields Nothing for any field that is not a signature
                                ' field, so those are skipped and stay in the document as they
                                ' are.
                                Dim oField As Aspose.Pdf.Forms.SignatureField = TryCast(oDoc.Form.Fields(fld), Aspose.Pdf.Forms.SignatureField)
                                If oField IsNot Nothing Then
                                    Try
                                        ' The field's page and its rectangle in PDF points,
                                        ' lower-left corner (LLX, LLY) to upper-right (URX, URY),
                                        ' rounded to whole points by CInt; these same integers
                                        ' place the stamp later, so the picture lands where the
                                        ' field was drawn.
                                        Dim pageIndex As Integer = oField.PageIndex
                                        Dim x_f As Integer = CInt(oField.Rect.LLX)
                                        Dim y_f As Integer = CInt(oField.Rect.LLY)
                                        Dim xmax_f As Integer = CInt(oField.Rect.URX)
                                        Dim ymax_f As Integer = CInt(oField.Rect.URY)
                                        Dim imageSignature As System.IO.Stream = Nothing
                                        Try
                                            ' If the page cannot be fetched or rendered, the
                                            ' exception is swallowed just below and imageSignature
                                            ' stays Nothing, which sends the field down the
                                            ' flatten path instead.
                                            Dim oPdfPage As Aspose.Pdf.Page = oDoc.Pages(pageIndex)
                                            Dim resolution As Aspose.Pdf.Devices.Resolution = New Aspose.Pdf.Devices.Resolution(300)
                                            ' Renders the whole page to PNG at 300 dots per inch
                                            ' into memory; only the field's rectangle is cut out
                                            ' of it afterwards.
                                            Dim PngDevice As Aspose.Pdf.Devices.PngDevice = New Aspose.Pdf.Devices.PngDevice(resolution)
                                            Dim imagePage As System.IO.Stream = New System.IO.MemoryStream()
                                            PngDevice.Process(oPdfPage, imagePage)
                                            ' Rewound so the Bitmap constructor reads the PNG from
                                            ' its first byte rather than from the end where
                                            ' rendering left the position.
                                            imagePage.Position = 0
                                            ' Parametres fixes 
                                            Dim scale As Double = 4.166666666666667
                                            ' 300 / 72
                                            Dim xpos As Integer = CInt(x_f * scale)
                                            ' PDF y grows upward from the page bottom while bitmap
                                            ' rows grow downward from the top, so the crop's top
                                            ' edge is page height minus the field's top. On a page
                                            ' 842 points high with URY = 150, ypos = CInt(692 ×
                                            ' 4.1667) = 2883.
                                            Dim ypos As Integer = CInt((oPdfPage.Rect.Height - ymax_f) * scale)
                                            Dim WidthSignature As Integer = CInt((xmax_f - x_f) * scale)
                                            Dim HeightSignature As Integer = CInt((ymax_f - y_f) * scale)
                                            ' A field with zero or negative width or height on the
                                            ' rendered page produces no picture, so it is
                                            ' flattened instead of stamped.
                                            If WidthSignature > 0 AndAlso HeightSignature > 0 Then
                                                Dim fullImage As System.Drawing.Bitmap = New System.Drawing.Bitmap(imagePage)
                                                ' The crop bitmap is sized to the field, and
                                                ' DrawImage copies the matching source rectangle of
                                                ' the full page, pixel for pixel, into it starting
                                                ' at its top-left corner.
                                                Dim cropImage As System.Drawing.Bitmap = New System.Drawing.Bitmap(WidthSignature, HeightSignature)
                                                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(cropImage)
                                                    g.DrawImage(fullImage, New System.Drawing.Rectangle(0, 0, WidthSignature, HeightSignature), New System.Drawing.Rectangle(xpos, ypos, WidthSignature, HeightSignature), System.Drawing.GraphicsUnit.Pixel)
                                                End Using
                                                Dim streamSignature As System.IO.MemoryStream = New System.IO.MemoryStream()
                                                ' The crop is encoded as PNG into memory and rewound
                                                ' so the ImageStamp below reads it from the start;
                                                ' both bitmaps are released once the bytes are
                                                ' saved.
                                                cropImage.Save(streamSignature, System.Drawing.Imaging.ImageFormat.Png)
                                                cropImage.Dispose()
                                                fullImage.Dispose()
                                                streamSignature.Position = 0
                                                imageSignature = streamSignature
                                            End If
                                        Catch ex As Exception
                                            ' Page indisponible
                                        End Try
                                        ' A captured picture means the signature field is removed
                                        ' and replaced by a stamp of that picture; no picture
                                        ' means the field is flattened into page content instead.
                                        If imageSignature IsNot Nothing Then
                                            ' Signature valide : supprimer le champ/certificat, image permet de conserver la "trace" du visuel
                                            Dim oPdfSignatureEditor As Aspose.Pdf.Facades.PdfFileSignature = New Aspose.Pdf.Facades.PdfFileSignature()
                                            oPdfSignatureEditor.BindPdf(oDoc)
                                            oPdfSignatureEditor.RemoveSignature(oField.FullName)
                                            ' Decrementing before the shared fld += 1 makes the
                                            ' next pass read the same index, which then holds the
                                            ' field that followed this one once it is gone from
                                            ' the form.
                                            fld -= 1

                                            ' The stamp uses the field's own lower-left corner and
                                            ' size in points, so the 300 dpi picture is shrunk
                                            ' back to exactly the area the signature occupied.
                                            Dim st As Aspose.Pdf.ImageStamp = New Aspose.Pdf.ImageStamp(imageSignature)
                                            st.XIndent = x_f
                                            st.YIndent = y_f
                                            st.Width = xmax_f - x_f
                                            st.Height = ymax_f - y_f
                                            oDoc.Pages(pageIndex).AddStamp(st)
                                        Else
                                            ' Signature non reconnue : flatten, pas de fields de signature
                                            oField.Flatten()
                                            ' Same index adjustment as in the removal branch,
                                            ' since flattening also takes the field out of the
                                            ' form.
                                            fld -= 1
                                        End If
                                        ' Counts handled signature fields and is reached only when
                                        ' neither the removal nor the flatten step threw; a field
                                        ' whose processing throws is skipped by the catch below,
                                        ' uncounted, with fld unchanged so the loop moves on.
                                        fieldsSelected += 1
                                    Catch ex As Exception
                                        ' Champ de signature en erreur, passe au champ suivant
                                    End Try
                                End If
                                ' Single advance for every field, handled or not; the decrements
                                ' above cancel it when a field was taken out.
                                fld += 1
                            End While
                            ' Only a document in which some signature field was stamped or
                            ' flattened is re-saved from oDoc; otherwise the input stream itself
                            ' is written out through Concatenate.
                            If fieldsSelected > 0 Then
                                oDoc.Save(myFile)
                            Else
                                pdfEditor.Concatenate(FilesToMerge, myFile)
                            End If
                        Else
                            ' No form fields at all: the input goes through Concatenate without
                            ' being changed by oDoc.
                            pdfEditor.Concatenate(FilesToMerge, myFile)
                        End If
                        ' The page count is read back from the file just written, through the
                        ' still-open stream, so this must come before Close. With CountPage the
                        ' count is added to the running total; without it numberOfPage is replaced
                        ' by this file's count.
                        If CountPage Then
                            numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                        Else
                            numberOfPage = New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                        End If
                        myFile.Close()
                    Catch exPdf As Exception
                        ' On any failure in the PDF branch, the output file is closed, unlisted
                        ' and deleted here, and a message of INVALID PASSWORD in any letter case
                        ' becomes FileLockedByPassword. Both throws leave through the outer Try,
                        ' so the matching outer catch runs afterwards too, records fileName and
                        ' logs again.
                        If myFile IsNot Nothing Then
                            myFile.Close()
                        End If
                        TmpFileList.Remove(tmpFilePath)
                        If File.Exists(tmpFilePath) Then
                            File.Delete(tmpFilePath)
                        End If
                        If exPdf.Message.ToUpper() = "INVALID PASSWORD" Then
                            log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, exPdf)
                            Throw New DAL.FileLockedByPassword(exPdf.Message)
                        End If
                        Throw
                    End Try
                ' Bitmap images: a single-page PDF is built whose only paragraph is the image read
                ' from the input stream. The jpg/jpeg, gif, png and tif/tiff branches below repeat
                ' these steps line for line.
                Case "bmp", "dib"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en image
                    Dim PdfDoc As New Aspose.Pdf.Document()
                    Dim PdfPage As Aspose.Pdf.Page = PdfDoc.Pages.Add()
                    Dim imageP As New Aspose.Pdf.Image()
                    PdfPage.Paragraphs.Add(imageP)
                    imageP.ImageStream = fileStream
                    ' Margins on the image and on the page are all zero so the image can take the
                    ' full page area, which is what the fit test below measures against.
                    imageP.Margin.Bottom = 0
                    imageP.Margin.Top = 0
                    imageP.Margin.Left = 0
                    imageP.Margin.Right = 0
                    PdfPage.PageInfo.Margin.Bottom = 0
                    PdfPage.PageInfo.Margin.Top = 0
                    PdfPage.PageInfo.Margin.Left = 0
                    PdfPage.PageInfo.Margin.Right = 0
                    ' Rewound so System.Drawing decodes the image from its start; the Bitmap
                    ' serves only to read pixel width and height for the layout choices below.
                    ' Setting Position requires the input stream to be seekable.
                    fileStream.Position = 0
                    Dim OrigImage As New Drawing.Bitmap(fileStream)
                    ' Landscape is chosen only when the image is wider than tall and its pixel
                    ' width exceeds the page width; every other image keeps the page portrait.
                    If OrigImage.Width > OrigImage.Height AndAlso OrigImage.Width > PdfPage.PageInfo.Width Then
                        PdfPage.PageInfo.IsLandscape = True
                    Else
                        PdfPage.PageInfo.IsLandscape = False
                    End If
                    ' An image wider or taller than the page is scaled by the smaller of the two
                    ' ratios so both sides fit and the aspect ratio is kept. Example with a 600 ×
                    ' 800 page and a 1200 × 400 image: ratioW = 0.5, ratioH = 2, ratio = 0.5,
                    ' giving a fixed size of 600 × 200. Smaller images keep their own size.
                    If OrigImage.Height > PdfPage.PageInfo.Height OrElse OrigImage.Width > PdfPage.PageInfo.Width Then
                        Dim ratioW As Single = CSng(PdfPage.PageInfo.Width) / OrigImage.Width
                        Dim ratioH As Single = CSng(PdfPage.PageInfo.Height) / OrigImage.Height
                        Dim ratio As Single = If((ratioH < ratioW), ratioH, ratioW)
                        Dim SizeW As Integer = CInt(OrigImage.Width * ratio)
                        Dim SizeH As Integer = CInt(OrigImage.Height * ratio)
                        imageP.FixWidth = SizeW
                        imageP.FixHeight = SizeH
                    End If
                    ' The output file is opened only after the layout is set; its path was listed
                    ' above, so a failure from here on is still cleaned up by the outer catches.
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    PdfDoc.Save(myFile)
                    ' Without CountPage, numberOfPage keeps whatever value the caller passed,
                    ' unlike the pdf branch, which overwrites it.
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    ' The output stream and the Bitmap are released once the PDF and its page
                    ' count have been taken from disk.
                    myFile.Close()
                    myFile.Dispose()
                    OrigImage.Dispose()
                ' JPEG input, handled exactly like the bmp branch above.
                Case "jpg", "jpeg"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en image
                    Dim PdfDoc As New Aspose.Pdf.Document()
                    Dim PdfPage As Aspose.Pdf.Page = PdfDoc.Pages.Add()
                    Dim imageP As New Aspose.Pdf.Image()
                    PdfPage.Paragraphs.Add(imageP)
                    imageP.ImageStream = fileStream
                    imageP.Margin.Bottom = 0
                    imageP.Margin.Top = 0
                    imageP.Margin.Left = 0
                    imageP.Margin.Right = 0
                    PdfPage.PageInfo.Margin.Bottom = 0
                    PdfPage.PageInfo.Margin.Top = 0
                    PdfPage.PageInfo.Margin.Left = 0
                    PdfPage.PageInfo.Margin.Right = 0
                    fileStream.Position = 0
                    Dim OrigImage As New Drawing.Bitmap(fileStream)
                    If OrigImage.Width > OrigImage.Height AndAlso OrigImage.Width > PdfPage.PageInfo.Width Then
                        PdfPage.PageInfo.IsLandscape = True
                    Else
                        PdfPage.PageInfo.IsLandscape = False
                    End If
                    If OrigImage.Height > PdfPage.PageInfo.Height OrElse OrigImage.Width > PdfPage.PageInfo.Width Then
                        Dim ratioW As Single = CSng(PdfPage.PageInfo.Width) / OrigImage.Width
                        Dim ratioH As Single = CSng(PdfPage.PageInfo.Height) / OrigImage.Height
                        Dim ratio As Single = If((ratioH < ratioW), ratioH, ratioW)
                        Dim SizeW As Integer = CInt(OrigImage.Width * ratio)
                        Dim SizeH As Integer = CInt(OrigImage.Height * ratio)
                        imageP.FixWidth = SizeW
                        imageP.FixHeight = SizeH
                    End If
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    PdfDoc.Save(myFile)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                    OrigImage.Dispose()
                ' GIF input, handled exactly like the bmp branch above.
                Case "gif"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en image
                    Dim PdfDoc As New Aspose.Pdf.Document()
                    Dim PdfPage As Aspose.Pdf.Page = PdfDoc.Pages.Add()
                    Dim imageP As New Aspose.Pdf.Image()
                    PdfPage.Paragraphs.Add(imageP)
                    imageP.ImageStream = fileStream
                    imageP.Margin.Bottom = 0
                    imageP.Margin.Top = 0
                    imageP.Margin.Left = 0
                    imageP.Margin.Right = 0
                    PdfPage.PageInfo.Margin.Bottom = 0
                    PdfPage.PageInfo.Margin.Top = 0
                    PdfPage.PageInfo.Margin.Left = 0
                    PdfPage.PageInfo.Margin.Right = 0
                    fileStream.Position = 0
                    Dim OrigImage As New Drawing.Bitmap(fileStream)
                    If OrigImage.Width > OrigImage.Height AndAlso OrigImage.Width > PdfPage.PageInfo.Width Then
                        PdfPage.PageInfo.IsLandscape = True
                    Else
                        PdfPage.PageInfo.IsLandscape = False
                    End If
                    If OrigImage.Height > PdfPage.PageInfo.Height OrElse OrigImage.Width > PdfPage.PageInfo.Width Then
                        Dim ratioW As Single = CSng(PdfPage.PageInfo.Width) / OrigImage.Width
                        Dim ratioH As Single = CSng(PdfPage.PageInfo.Height) / OrigImage.Height
                        Dim ratio As Single = If((ratioH < ratioW), ratioH, ratioW)
                        Dim SizeW As Integer = CInt(OrigImage.Width * ratio)
                        Dim SizeH As Integer = CInt(OrigImage.Height * ratio)
                        imageP.FixWidth = SizeW
                        imageP.FixHeight = SizeH
                    End If
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    PdfDoc.Save(myFile)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                    OrigImage.Dispose()
                ' PNG input, handled exactly like the bmp branch above.
                Case "png"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en image
                    Dim PdfDoc As New Aspose.Pdf.Document()
                    Dim PdfPage As Aspose.Pdf.Page = PdfDoc.Pages.Add()
                    Dim imageP As New Aspose.Pdf.Image()
                    PdfPage.Paragraphs.Add(imageP)
                    imageP.ImageStream = fileStream
                    imageP.Margin.Bottom = 0
                    imageP.Margin.Top = 0
                    imageP.Margin.Left = 0
                    imageP.Margin.Right = 0
                    PdfPage.PageInfo.Margin.Bottom = 0
                    PdfPage.PageInfo.Margin.Top = 0
                    PdfPage.PageInfo.Margin.Left = 0
                    PdfPage.PageInfo.Margin.Right = 0
                    fileStream.Position = 0
                    Dim OrigImage As New Drawing.Bitmap(fileStream)
                    If OrigImage.Width > OrigImage.Height AndAlso OrigImage.Width > PdfPage.PageInfo.Width Then
                        PdfPage.PageInfo.IsLandscape = True
                    Else
                        PdfPage.PageInfo.IsLandscape = False
                    End If
                    If OrigImage.Height > PdfPage.PageInfo.Height OrElse OrigImage.Width > PdfPage.PageInfo.Width Then
                        Dim ratioW As Single = CSng(PdfPage.PageInfo.Width) / OrigImage.Width
                        Dim ratioH As Single = CSng(PdfPage.PageInfo.Height) / OrigImage.Height
                        Dim ratio As Single = If((ratioH < ratioW), ratioH, ratioW)
                        Dim SizeW As Integer = CInt(OrigImage.Width * ratio)
                        Dim SizeH As Integer = CInt(OrigImage.Height * ratio)
                        imageP.FixWidth = SizeW
                        imageP.FixHeight = SizeH
                    End If
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    PdfDoc.Save(myFile)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                    OrigImage.Dispose()
                ' TIFF input, handled exactly like the bmp branch above.
                Case "tif", "tiff"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en image
                    Dim PdfDoc As New Aspose.Pdf.Document()
                    Dim PdfPage As Aspose.Pdf.Page = PdfDoc.Pages.Add()
                    Dim imageP As New Aspose.Pdf.Image()
                    PdfPage.Paragraphs.Add(imageP)
                    imageP.ImageStream = fileStream
                    imageP.Margin.Bottom = 0
                    imageP.Margin.Top = 0
                    imageP.Margin.Left = 0
                    imageP.Margin.Right = 0
                    PdfPage.PageInfo.Margin.Bottom = 0
                    PdfPage.PageInfo.Margin.Top = 0
                    PdfPage.PageInfo.Margin.Left = 0
                    PdfPage.PageInfo.Margin.Right = 0
                    fileStream.Position = 0
                    Dim OrigImage As New Drawing.Bitmap(fileStream)
                    If OrigImage.Width > OrigImage.Height AndAlso OrigImage.Width > PdfPage.PageInfo.Width Then
                        PdfPage.PageInfo.IsLandscape = True
                    Else
                        PdfPage.PageInfo.IsLandscape = False
                    End If
                    If OrigImage.Height > PdfPage.PageInfo.Height OrElse OrigImage.Width > PdfPage.PageInfo.Width Then
                        Dim ratioW As Single = CSng(PdfPage.PageInfo.Width) / OrigImage.Width
                        Dim ratioH As Single = CSng(PdfPage.PageInfo.Height) / OrigImage.Height
                        Dim ratio As Single = If((ratioH < ratioW), ratioH, ratioW)
                        Dim SizeW As Integer = CInt(OrigImage.Width * ratio)
                        Dim SizeH As Integer = CInt(OrigImage.Height * ratio)
                        imageP.FixWidth = SizeW
                        imageP.FixHeight = SizeH
                    End If
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    PdfDoc.Save(myFile)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                    OrigImage.Dispose()
                ' Word, RTF and HTML input is loaded and rendered to PDF by Aspose.Words.
                Case "doc", "rtf", "dot", "docx", "html", "htm"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ' Encryption is detected from the stream before loading; the resulting
                    ' FileLockedByPassword is handled by the catch of that type below, which also
                    ' cleans up the path listed just above.
                    If Aspose.Words.FileFormatUtil.DetectFileFormat(fileStream).IsEncrypted Then
                        Throw New DAL.FileLockedByPassword(String.Empty)
                    End If
                    Dim wordDoc As New Aspose.Words.Document(fileStream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    wordDoc.Save(myFile, Aspose.Words.SaveFormat.Pdf)
                    If CountPage Then
                        ' PageCount comes from the Words layout of the document, not from the
                        ' saved PDF; as in the pdf branch, it is added with CountPage and
                        ' otherwise replaces numberOfPage.
                        numberOfPage = numberOfPage + wordDoc.PageCount
                    Else
                        numberOfPage = wordDoc.PageCount
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Excel workbooks go through Aspose.Cells; a CellsException from loading or
                ' saving, including a wrong password, is sorted out by the first catch below.
                Case "xls", "xlsx"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    Dim workbook As New Aspose.Cells.Workbook(fileStream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    workbook.Save(myFile, Aspose.Cells.SaveFormat.Pdf)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Presentations are loaded by Aspose.Slides and exported to PDF; a
                ' password-protected file raises InvalidPasswordException, which has its own catch
                ' below.
                Case "ppt", "pps"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    Dim pres2 As Aspose.Slides.Presentation = New Aspose.Slides.Presentation()
                    Dim pres As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(fileStream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    pres.Save(myFile, Aspose.Slides.Export.SaveFormat.Pdf)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Same steps as the ppt/pps branch above.
                Case "pptx", "pptm"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    Dim pres2 As Aspose.Slides.Presentation = New Aspose.Slides.Presentation()
                    Dim pres As Aspose.Slides.Presentation = New Aspose.Slides.Presentation(fileStream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    pres.Save(myFile, Aspose.Slides.Export.SaveFormat.Pdf)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Mail messages: each attachment is converted first through a recursive call, then
                ' the body is rendered to PDF in the file listed here, so the message's path
                ' precedes its attachments' paths in TmpFileList even though its file is written
                ' last.
                Case "msg", "eml"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    Dim msg As Aspose.Email.MailMessage
                    ' The extension is computed again to choose between the MSG and EML loaders.
                    If GetExtension(fileName) = "msg" Then
                        msg = Aspose.Email.MailMessage.Load(fileStream, New Aspose.Email.MsgLoadOptions())
                    Else
                        msg = Aspose.Email.MailMessage.Load(fileStream, New Aspose.Email.EmlLoadOptions())
                    End If
                    Dim oAttachments As Aspose.Email.AttachmentCollection = msg.Attachments
                    ' Each attachment goes through this same method with the same lists and
                    ' counter, so it gets its own temporary file and may itself be a message with
                    ' attachments. An unsupported attachment raises InvalidFileException after the
                    ' recursive call has logged it and recorded it in tmpFileInError; it is
                    ' swallowed here so the message carries on, while any other exception ends the
                    ' message as well.
                    For Each attachment As Aspose.Email.Attachment In oAttachments
                        Try
                            MergeDiskFilePDF(TmpFileList, attachment.Name, attachment.ContentStream, numberOfPage, tmpFileInError, CountPage)
                        Catch ex As DAL.InvalidFileException
                            ' Nothing here in this execption
                        End Try
                    Next
                    ' The message is saved as MHTML into memory and rewound so Aspose.Words can
                    ' load it from the start as a document and export it to PDF.
                    Dim msgstream = New MemoryStream()
                    msg.Save(msgstream, Aspose.Email.SaveOptions.DefaultMhtml)
                    msgstream.Position = 0
                    ' load the body to a document object and save it to pdf
                    Dim wordDoc As New Aspose.Words.Document(msgstream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    wordDoc.Save(myFile, Aspose.Words.SaveFormat.Pdf)
                    If CountPage Then
                        numberOfPage = numberOfPage + wordDoc.PageCount
                    End If
                    msgstream.Close()
                    msg.Dispose()
                    myFile.Close()
                    myFile.Dispose()
                ' Plain text and CSV: the whole content becomes one text fragment added to a new
                ' page, and the page count is read back from the saved file.
                Case "txt", "csv"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    ''Si Le Fichier est en csv on le lit directement 
                    Dim str As String = String.Empty
                    ' Bytes are decoded with the platform default encoding unless a byte-order
                    ' mark is present, since StreamReader detects one by default and then uses its
                    ' encoding.
                    Dim reader As New StreamReader(fileStream, System.Text.Encoding.Default)
                    Dim pdfDoc As New Aspose.Pdf.Document()
                    Dim pdfPage As Aspose.Pdf.Page = pdfDoc.Pages.Add()
                    Dim absPara As New Aspose.Pdf.Text.TextFragment(reader.ReadToEnd())
                    pdfPage.Paragraphs.Add(absPara)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    pdfDoc.Save(myFile)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Visio drawings, stencils and templates are loaded by Aspose.Diagram and exported
                ' to PDF.
                Case "vss", "vsd", "vst", "vdx", "vsx", "vtx"
                    tmpFilePath = GetTemporaryFilePath()
                    TmpFileList.Add(tmpFilePath)
                    Dim visioDiagram As Aspose.Diagram.Diagram = New Aspose.Diagram.Diagram(fileStream)
                    myFile = New FileStream(tmpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    visioDiagram.Save(myFile, Aspose.Diagram.SaveFileFormat.PDF)
                    If CountPage Then
                        numberOfPage = numberOfPage + New Aspose.Pdf.Facades.PdfFileInfo(myFile).NumberOfPages
                    End If
                    myFile.Close()
                    myFile.Dispose()
                ' Unknown extension: this InvalidFileException goes straight to the matching catch
                ' below, which records fileName and rethrows a fresh one.
                Case Else
                    Throw New DAL.InvalidFileException("Invalid Format")
            End Select
        Catch expCellAspose As Aspose.Cells.CellsException
            ' Cleanup repeated in every catch below: close the output file if one was opened, take
            ' its path back out of TmpFileList, record fileName in tmpFileInError when the caller
            ' supplied a list, then delete the file. Deletion errors are swallowed so they cannot
            ' replace the exception being reported.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex As Exception

            End Try
            ' A wrong or missing workbook password is recognised by this message, compared in
            ' upper case including the final period; any other Cells failure becomes
            ' ErrorFileInMergeAspose.
            If expCellAspose.Message.ToUpper() = "INVALID PASSWORD." Then
                log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, expCellAspose)
                Throw New DAL.FileLockedByPassword(String.Empty)
            Else
                log.Error("Error in sub MergeDiskFilePDF: L'erreur suivante est survenu pour le fichier : " & fileName, expCellAspose)
                Throw New DAL.ErrorFileInMergeAspose(String.Empty)
            End If
        Catch expFileWordLockedByPassword As Aspose.Words.IncorrectPasswordException
            ' A protected Word document detected while loading; cleaned up the same way and
            ' reported as FileLockedByPassword.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex As Exception

            End Try
            log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, expFileWordLockedByPassword)
            Throw New DAL.FileLockedByPassword(String.Empty)
        Catch expFileSlidesLockedByPassword As Aspose.Slides.InvalidPasswordException
            ' A protected presentation; same cleanup and the same FileLockedByPassword result.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex As Exception

            End Try
            log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, expFileSlidesLockedByPassword)
            Throw New DAL.FileLockedByPassword(String.Empty)
        Catch expFileLockedByPassword As DAL.FileLockedByPassword
            ' Reached by the encryption check in the Word branch and by the password throw in the
            ' pdf branch's inner catch; the exception is recreated here with the message Invalid
            ' Password.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex As Exception

            End Try
            log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, expFileLockedByPassword)
            Throw New DAL.FileLockedByPassword("Invalid Password")
        Catch ex As DAL.InvalidFileException
            ' Raised by Case Else for an unsupported extension. The mail branch catches this type
            ' around its recursive calls, so an unsupported attachment is skipped without failing
            ' the whole message.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex2 As Exception

            End Try
            log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui a un format non supporté. Pour le fichier : " & fileName, ex)
            Throw New DAL.InvalidFileException(String.Empty)
        Catch ex As Exception
            ' Every remaining failure gets the same cleanup before its message decides which DAL
            ' exception is thrown.
            If myFile IsNot Nothing Then myFile.Close()
            TmpFileList.Remove(tmpFilePath)
            If tmpFileInError IsNot Nothing Then
                tmpFileInError.Add(fileName)
            End If
            ''Supprimer le fichier temporaire en erreur
            Try
                If File.Exists(tmpFilePath) Then
                    File.Delete(tmpFilePath)
                End If
            Catch ex2 As Exception

            End Try
            ' A message containing RC4 CRYPTOAPI ENCRYPTION, in any letter case, marks an
            ' encrypted file and becomes FileLockedByPassword; the Nothing test keeps ToUpper from
            ' running on a missing message.
            If ex.Message IsNot Nothing AndAlso ex.Message.ToUpper().Contains("RC4 CRYPTOAPI ENCRYPTION") Then
                log.Error("Error in sub MergeDiskFilePDF: Impossible de créer temporairement le fichier sur disque de ce document puisque celui est verrouillé par un mot passe. Pour le fichier : " & fileName, ex)
                Throw New DAL.FileLockedByPassword(String.Empty)
            Else
                ' Anything else is logged with the original exception and rethrown as
                ' ErrorFileInMergeAspose with an empty message.
                log.Error("Error in sub MergeDiskFilePDF: L'erreur suivante est survenu pour le fichier : " & fileName, ex)
                Throw New DAL.ErrorFileInMergeAspose(String.Empty)
            End If

        End Try

    End Sub

#End Region

End Class
