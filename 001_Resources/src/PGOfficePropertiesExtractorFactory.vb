Public Class PGOfficePropertiesExtractorFactory
    Public Function CreateExtractor(ByVal filePath As String) As IPGOfficePropertiesExtractor
        ' A Nothing path throws NullReferenceException. The extension is whatever follows the last
        ' dot anywhere in the path, so "C:\a.b\file" yields ".b\file" and is rejected as
        ' unsupported.
        If (filePath.LastIndexOf(".") = -1) Then
            Throw New System.Exception("Fichier sans extension")
        End If
        Dim ext As String = String.Empty
        ' Lowercasing plus Trim below means "Report.XLS " selects the .xls reader.
        ext = filePath.Substring(filePath.LastIndexOf(".")).ToLower()

        If (ext.Trim().Equals(".doc")) Then
            Return New PGWordPropertiesExtractor()
        ElseIf (ext.Trim.Equals(".docx") Or ext.Trim.Equals(".docm")) Then
            Return New PGWordExPropertiesExtractor()
        ElseIf (ext.Trim.Equals(".xls")) Then
            Return New PGExcelPropertiesExtractor()
        ElseIf (ext.Trim.Equals(".xlsx") Or ext.Trim.Equals(".xlsm")) Then
            Return New PGExcelExPropertiesExtractor()
        ElseIf (ext.Trim.Equals(".ppt")) Then
            Return New PGPowerPointPropertiesExtractor()
        ElseIf (ext.Trim.Equals(".pptx") Or ext.Trim.Equals(".pptm")) Then
            Return New PGPowerPointExPropertiesExtractor()
        Else
            Throw New UnsupportedFileException("Extension du fichier non supporté")
        End If
    End Function

End Class
