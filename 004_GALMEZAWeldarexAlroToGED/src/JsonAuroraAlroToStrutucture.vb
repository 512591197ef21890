''' <summary>
''' Classe utilisée pour la désérialisation de la structure venant d'Aurora
''' </summary>
Public Class JsonAuroraAlroToStrutucture

    ''' <summary>
    ''' These are public fields, and their names must match the incoming JSON keys to be filled.
    ''' </summary>
    Public Niveau As Integer

    Public TexteFixe As String

    Public Variable As String

    Public ValeurVariable As String
End Class
