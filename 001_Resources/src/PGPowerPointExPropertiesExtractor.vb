' Reads a PowerPoint presentation through Aspose.Slides and returns its metadata as a flat list of
' name and value strings. The path overload opens the file read-only and hands the stream to the
' stream overload. The stream overload loads the presentation, copies 23 entries in a fixed order,
' and disposes the presentation before returning. A password problem surfaces as
' FileLockedByPassword, and every other failure surfaces as a plain Exception with a French
' message, so callers can tell the two apart by type alone. The constructor applies the library
' license and ignores any failure while doing so.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.IO
Imports Aspose
Imports Aspose.Words
Imports Aspose.Words.Properties
Imports Aspose.Words.FileFormatUtil
Imports System.IO.Stream

Public Class PGPowerPointExPropertiesExtractor
    Implements IPGOfficePropertiesExtractor

    ''' <summary>
    ''' Applies the Aspose.Slides license from a file name. Any exception, such as a missing license
    ''' file, is swallowed, so a license problem never stops the object from being created.
    ''' </summary>
    Public Sub New()
        Try
            Dim licence As New Aspose.Slides.License
            licence.SetLicense("Aspose.Total.NET.lic")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A null or empty path throws inside the Try, so it reaches the caller wrapped in the generic
    ''' failure exception. A FileLockedByPassword from the stream overload is rewrapped with the
    ''' same message and keeps its type. Any other exception is wrapped again, which leaves the
    ''' library's original error two InnerException levels down.
    ''' </summary>
    Function ExtractAllProperties(filepath As String) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            If String.IsNullOrEmpty(filepath) = True Then Throw New Exception("Chemin du document non valide.")

            Using fs As New FileStream(filepath, FileMode.Open, FileAccess.Read)
                ' The stream overload never closes what it is given, so the Using block closes the file.
                Return ExtractAllProperties(fs)
            End Using

        Catch ex As FileLockedByPassword
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Each DocumentProperties value is read once. Dates, counts, booleans and times are turned
    ''' into text with ToString, so their format follows the current culture.
    ''' </summary>
    Function ExtractAllProperties(file As Stream) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            ' This check sits inside the Try, so a null stream is reported as the generic failure,
            ' with this message as its InnerException.
            If file Is Nothing Then Throw New Exception("Document non valide.")

            Dim listPptProperties As New List(Of OfficeProperty)
            ' The presentation is disposed at End Using only after Return has captured the list.
            ' The list holds only strings, so it stays valid after disposal.
            Using pps As New Aspose.Slides.Presentation(file)
            Dim docProperties As Aspose.Slides.DocumentProperties = pps.DocumentProperties
            Dim pptProperty As OfficeProperty

            pptProperty = New OfficeProperty
            pptProperty.Name = "Author"
            pptProperty.Value = docProperties.Author
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Category"
            pptProperty.Value = docProperties.Category
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Comments"
            pptProperty.Value = docProperties.Comments
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Company"
            pptProperty.Value = docProperties.Company
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "ContentStatus"
            pptProperty.Value = docProperties.ContentStatus
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "ContentType"
            pptProperty.Value = docProperties.ContentType
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "CreatedTime"
            pptProperty.Value = docProperties.CreatedTime.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            ' This entry is the number of custom properties, not the number of slides. Slide
            ' totals are given by the Slides and HiddenSlides entries.
            pptProperty.Name = "Count"
            pptProperty.Value = docProperties.CountOfCustomProperties.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Keywords"
            pptProperty.Value = docProperties.Keywords
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "LastPrinted"
            pptProperty.Value = docProperties.LastPrinted.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "LastSavedBy"
            pptProperty.Value = docProperties.LastSavedBy
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "LastSavedTime"
            pptProperty.Value = docProperties.LastSavedTime.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Manager"
            pptProperty.Value = docProperties.Manager
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "NameOfApplication"
            pptProperty.Value = docProperties.NameOfApplication
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "PresentationFormat"
            pptProperty.Value = docProperties.PresentationFormat
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "RevisionNumber"
            pptProperty.Value = docProperties.RevisionNumber.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "SharedDoc"
            pptProperty.Value = docProperties.SharedDoc.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Slides"
            pptProperty.Value = pps.Slides.Count.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "HiddenSlides"
            ' Counts the slides flagged Hidden. For 10 slides of which 3 are hidden, Slides is
            ' "10" and HiddenSlides is "3". With no slides the loop does not run and the value is
            ' "0".
            Dim HiddenSlides = 0
            For i = 0 To pps.Slides.Count - 1
                If pps.Slides(i).Hidden Then HiddenSlides += 1
            Next
            pptProperty.Value = HiddenSlides.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Subject"
            pptProperty.Value = docProperties.Subject
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            ' The value is read from ApplicationTemplate but exposed under the name Template,
            ' which is the name consumers must look up.
            pptProperty.Name = "Template"
            pptProperty.Value = docProperties.ApplicationTemplate
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Title"
            pptProperty.Value = docProperties.Title
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "TotalEditingTime"
            pptProperty.Value = docProperties.TotalEditingTime.ToString
            listPptProperties.Add(pptProperty)

            Return listPptProperties
            End Using

        Catch ex As Aspose.Slides.InvalidPasswordException
            ' A wrong or missing password becomes FileLockedByPassword. This clause must stay
            ' ahead of the general Exception clause, because Visual Basic uses the first matching
            ' Catch and the general clause would otherwise absorb it.
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function


End Class
