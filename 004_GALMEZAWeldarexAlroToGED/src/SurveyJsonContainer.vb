''' <summary>
''' Default single-page survey settings: French locale, numbering off, errors checked on value
''' change, no completion page.
''' </summary>
Public Class SurveyJsonContainer
    Public locale As String = "fr"
    Public name As String = "page1"
    Public elements As New List(Of GALMEZA.Weldarex.AlroTo.GED.SurveyJsonObject)()

    Public triggers As New List(Of GALMEZA.Weldarex.AlroTo.GED.SurveyTrigger)()

    Public showCompletedPage As Boolean = False
    Public showQuestionNumbers As String = "off"
    Public checkErrorsMode As String = "onValueChanged"
End Class
