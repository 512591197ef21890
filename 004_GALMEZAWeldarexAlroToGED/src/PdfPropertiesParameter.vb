Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass

Public Class PdfPropertiesParameter : Inherits BusinessEntity
    Public Property Name() As String
    Public Property Enabled() As Boolean
    Public Property Id_Modal() As Long

End Class

Public Class AvailablePdfProperty
    Public Property Name() As String
    Public Property DisplayName() As String
    Public Property Description() As String

    ''' <summary>
    ''' Reads the display name in French; the calling thread's cultures are left as they are.
    ''' </summary>
    Public Shared Function GetAvailableOfficeProperty(name As String) As String
        Dim Lang = "Fr"
        Return My.Resources.PdfPropertiesParameter.ResourceManager.GetString(name, New System.Globalization.CultureInfo(Lang))

    End Function
End Class
