Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports Aspose.Cells
Imports Aspose.Cells.Properties

Public Class PGExcelPropertiesExtractor
    Implements IPGOfficePropertiesExtractor

    Public Sub New()
        Try
            Dim myLicense As New Aspose.Cells.License()
            ' This license file name differs from the one the .xlsx reader uses. Any failure is
            ' ignored, so construction never throws.
            Dim filename As String = "Aspose.Total.lic"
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
            If file Is Nothing Then
                ' This is caught by the general handler below and rethrown wrapped as the generic
                ' extraction failure.
                Throw New Exception("Document non valide.")
            Else
                Dim result As New List(Of OfficeProperty)
                Dim workbook As New Workbook(file)

                For Each entry As Aspose.Cells.Properties.DocumentProperty In workbook.BuiltInDocumentProperties
                    Dim extractedProperty As OfficeProperty = New OfficeProperty()
                    extractedProperty.Name = entry.Name
                    ' A property whose Value is Nothing throws here and fails the whole
                    ' extraction.
                    extractedProperty.Value = entry.Value.ToString()
                    result.Add(extractedProperty)
                Next
                Return result
            End If

        Catch ex1 As Aspose.Cells.CellsException
            ' Detection depends on the exact message text, compared in upper case to "INVALID
            ' PASSWORD." with the period. Other CellsExceptions become the generic failure.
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
