Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports Aspose.Cells
Imports Aspose.Cells.Properties

Public Class PGExcelExPropertiesExtractor
    Implements IPGOfficePropertiesExtractor

    ''' <summary>
    ''' The license file is found by relative name. Any failure is ignored, so construction never
    ''' throws.
    ''' </summary>
    Public Sub New()
        Try
            Dim myLicense As New License()
            Dim filename As String = "Aspose.Total.NET.lic"
            myLicense.SetLicense(filename)
        Catch ex As Exception
            'file already licensed
        End Try
    End Sub

    Public Function ExtractAllProperties(ByVal filepath As String) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            If String.IsNullOrEmpty(filepath) Then
                Throw New Exception("Chemin du document non valide.")
            End If

            Dim result As New List(Of OfficeProperty)
            ' Opened read-only. A missing file raises here and becomes the generic failure below.
            Using fs As New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
                result = Me.ExtractAllProperties(fs)
            End Using
            Return result

        Catch ex1 As FileLockedByPassword
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex1)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function

    Public Function ExtractAllProperties(ByVal file As IO.Stream) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            Dim workbook As New Aspose.Cells.Workbook(file)
            Dim result As New List(Of OfficeProperty)
            Dim extractedProperty As OfficeProperty

            For Each entry As Aspose.Cells.Properties.DocumentProperty In workbook.BuiltInDocumentProperties
                extractedProperty = New OfficeProperty()
                extractedProperty.Name = entry.Name
                ' A property whose Value is Nothing throws here and aborts the whole extraction as
                ' a generic failure.
                extractedProperty.Value = entry.Value.ToString()
                result.Add(extractedProperty)
            Next

            Return result

        Catch ex1 As Aspose.Cells.CellsException
            ' A password lock is recognised only by the message text, compared in upper case to
            ' "INVALID PASSWORD." including the period. Any other CellsException is a generic
            ' failure.
            If ex1.Message.ToUpper() = "INVALID PASSWORD." = True Then
                Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex1)
            Else
                Throw New Exception("Échec de l’extraction des métadonnées du document.", ex1)
            End If
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function

End Class
