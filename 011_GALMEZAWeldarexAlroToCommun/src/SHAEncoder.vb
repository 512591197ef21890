Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Classe permettant d'encoder une chaine de caractere selon l'algorithme SHA 512
''' </summary>
''' <remarks></remarks>
Public Class SHAEncoder

    Public Sub New()
    End Sub

    Public Shared Function Encode(ByVal value As String) As String
        Dim hasher As New SHA512Managed()

        ' Unicode means UTF-16LE, so "ab" hashes 4 bytes. The 64-byte digest always gives an
        ' 88-character Base64 string.
        Return Convert.ToBase64String(hasher.ComputeHash(Encoding.Unicode.GetBytes(value)))
    End Function


End Class
