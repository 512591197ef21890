' Reads a PowerPoint presentation through Aspose.Slides and returns 18 metadata entries as name
' and value strings in a fixed order. The path overload opens the file read-only, passes the
' stream to the stream overload, and closes the file afterwards. The stream overload loads the
' presentation, copies the values, and disposes the presentation. A password problem surfaces as
' FileLockedByPassword, and other failures surface as an Exception with a French message. The
' constructor applies the license and ignores any failure.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.IO
Imports Aspose
Imports Aspose.Words
Imports Aspose.Words.Properties
Imports Aspose.Words.FileFormatUtil
Imports System.IO.Stream

Public Class PGPowerPointPropertiesExtractor
    Implements IPGOfficePropertiesExtractor

    ''' <summary>
    ''' License errors are swallowed, so the object is always created whether or not SetLicense
    ''' succeeds.
    ''' </summary>
    Public Sub New()
        Try
            Dim licence As New Aspose.Slides.License
            licence.SetLicense("Aspose.Total.NET.lic")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Path problems and stream-overload failures are wrapped in the generic failure exception.
    ''' FileLockedByPassword is caught first and rethrown with its type kept, so a locked file is
    ''' still recognisable after passing through this overload.
    ''' </summary>
    Function ExtractAllProperties(filepath As String) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            If String.IsNullOrEmpty(filepath) = True Then Throw New Exception("Chemin du document non valide.")

            Using fs As New FileStream(filepath, FileMode.Open, FileAccess.Read)
                ' The stream overload does not close the stream, so the Using block closes it.
                Return ExtractAllProperties(fs)
            End Using

        Catch ex As FileLockedByPassword
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Dates, counts and times are converted with ToString, so their text depends on the current
    ''' culture. String properties are copied exactly as the library returns them.
    ''' </summary>
    Function ExtractAllProperties(file As Stream) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        ' The check runs before the Try, so a null stream throws this exception as is rather than
        ' wrapped in the generic failure.
        If file Is Nothing Then Throw New Exception("Document non valide.")

        Try
            Dim listPptProperties As New List(Of OfficeProperty)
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
            pptProperty.Name = "CreatedTime"
            pptProperty.Value = docProperties.CreatedTime.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            ' This is the number of custom properties, not the number of slides.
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
            pptProperty.Name = "RevisionNumber"
            pptProperty.Value = docProperties.RevisionNumber.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            ' The total slide count; this class reports no separate figure for hidden slides.
            pptProperty.Name = "Slides"
            pptProperty.Value = pps.Slides.Count.ToString
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            pptProperty.Name = "Subject"
            pptProperty.Value = docProperties.Subject
            listPptProperties.Add(pptProperty)

            pptProperty = New OfficeProperty
            ' The value is read from ApplicationTemplate and exposed under the name Template.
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
            ' When this method is reached through the path overload, this exception is caught
            ' there and wrapped once more as FileLockedByPassword with the same message.
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function


End Class
