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
    ''' Sets the calling thread's UI culture and culture to French and leaves them set after return.
    ''' Later formatting and resource lookups on this thread therefore use French.
    ''' </summary>
    Public Shared Function GetAvailableOfficeProperty(name As String) As String
        Dim Lang = "Fr"
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(Lang)
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Lang)
        Return My.Resources.PdfPropertiesParameter.ResourceManager.GetString(name)

    End Function
End Class
