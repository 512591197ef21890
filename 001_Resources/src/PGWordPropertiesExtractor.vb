' Reads the built-in properties of a Word-family document through Aspose.Words and returns them as
' name and value strings. The path overload opens the file read-only, keeps the result, closes the
' file, and then returns the result. The stream overload rejects a null stream, checks the format
' for encryption, loads the document, and flattens each property value to text. Password-protected
' files surface as FileLockedByPassword, and other failures surface as an Exception with a French
' message.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.IO
Imports Aspose
Imports Aspose.Words
Imports Aspose.Words.Properties
Imports Aspose.Words.FileFormatUtil
Imports System.IO.Stream

Public Class PGWordPropertiesExtractor
    Implements IPGOfficePropertiesExtractor

    ''' <summary>
    ''' License failures are swallowed, so extraction still runs if the license file cannot be
    ''' applied.
    ''' </summary>
    Public Sub New()
        Try
            Dim licence As New Aspose.Words.License
            licence.SetLicense("Aspose.Total.NET.lic")
        Catch ex As Exception

        End Try
    End Sub

    Function ExtractAllProperties(filepath As String) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        Try
            If String.IsNullOrEmpty(filepath) = True Then Throw New Exception("Chemin du document non valide.")

            ' The result is held in a local so the stream is closed at End Using before the list
            ' is returned. A FileLockedByPassword thrown inside keeps its type when rewrapped
            ' below.
            Dim toReturn As List(Of OfficeProperty)
            Using fs As New FileStream(filepath, FileMode.Open, FileAccess.Read)
                toReturn = ExtractAllProperties(fs)
            End Using

            Return toReturn

        Catch ex As FileLockedByPassword
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function

    Public Function ExtractAllProperties(file As Stream) As List(Of OfficeProperty) Implements IPGOfficePropertiesExtractor.ExtractAllProperties
        ' This check sits outside the Try, so a null stream raises this exception directly instead
        ' of the generic failure.
        If file Is Nothing Then Throw New Exception("Document non valide.")
        Try
            Dim formatInfo As FileFormatInfo = FileFormatUtil.DetectFileFormat(file)
            ' The empty message thrown here never reaches callers, because the matching Catch
            ' below replaces it with the French password message.
            If formatInfo.IsEncrypted Then Throw New FileLockedByPassword(String.Empty)

            Dim listOfficeProperties As New List(Of OfficeProperty)
            ' The Document is used only to reach its built-in property collection.
            Dim prop As BuiltInDocumentProperties = New Document(file).BuiltInDocumentProperties

            For Each docProperty As DocumentProperty In prop
                Dim extractedProperty As New OfficeProperty

                extractedProperty.Name = docProperty.Name
                ' Array items are each followed by "; ". For example, {"x","y","z"} becomes "x; y;
                ' z; ", and an empty array becomes "".
                If docProperty.Value.GetType.IsArray Then
                    Dim tabValue As Array = CType(docProperty.Value, Array)
                    extractedProperty.Value = String.Empty

                    For Each ligne As Object In tabValue
                        extractedProperty.Value = extractedProperty.Value & ligne.ToString & "; "
                    Next
                Else
                    extractedProperty.Value = docProperty.Value.ToString
                End If
                listOfficeProperties.Add(extractedProperty)
            Next

            Return listOfficeProperties
        Catch ex As IncorrectPasswordException
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As FileLockedByPassword
            Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
        Catch ex As Exception
            ' An encryption error that is recognised only by its message is still reported as a
            ' locked file. ToUpper makes the text comparison case-insensitive.
            If ex.Message IsNot Nothing Then
                Dim Exstr As String = ex.Message.ToUpper
                If Exstr.Contains("RC4 CRYPTOAPI ENCRYPTION") Then Throw New FileLockedByPassword("Impossible de faire l'extraction des métadonnées du document puisque celui est verrouillé par un mot passe.", ex)
            End If
            Throw New Exception("Échec de l’extraction des métadonnées du document.", ex)
        End Try
    End Function
End Class
