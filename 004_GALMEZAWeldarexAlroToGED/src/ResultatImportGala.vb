Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Classe du résultat de l'import d'un fichier GALA
''' </summary>
Public Class ResultatImportGala

    ''' <summary>
    ''' Both start as String.Empty, so a fresh result holds no Nothing.
    ''' </summary>
    Public Property NumRegle() As String = String.Empty
    Public Property Message() As String = String.Empty

End Class
