Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Triple DES encryption of the values the application keeps encrypted (connection strings,
''' passwords, tokens, module values of the configuration). The key is read from the AppSetting
''' TripleDESKey; without it nothing can be encrypted or decrypted.
''' </summary>
Public NotInheritable Class CryptoUtils

    Private Const KEY_SETTING As String = "TripleDESKey"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' UTF-8 text encrypted in CBC mode under a fresh IV; the result is the IV followed by the
    ''' cipher text, in Base64. Nothing or an empty string gives an empty string.
    ''' </summary>
    Public Shared Function EncryptTripleDES(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Using algo As TripleDES = CreateAlgorithm()
            algo.GenerateIV()
            Using output As New MemoryStream()
                output.Write(algo.IV, 0, algo.IV.Length)
                Using crypto As New CryptoStream(output, algo.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim data As Byte() = Encoding.UTF8.GetBytes(value)
                    crypto.Write(data, 0, data.Length)
                    crypto.FlushFinalBlock()
                    Return Convert.ToBase64String(output.ToArray())
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The inverse of EncryptTripleDES. Nothing or an empty string gives an empty string; a value
    ''' not encrypted under the configured key throws (FormatException or CryptographicException).
    ''' </summary>
    Public Shared Function DecryptTripleDES(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Dim data As Byte() = Convert.FromBase64String(value)
        Using algo As TripleDES = CreateAlgorithm()
            Dim ivLength As Integer = algo.BlockSize \ 8
            If data.Length <= ivLength Then
                Throw New CryptographicException("Valeur chiffrée invalide.")
            End If
            Dim iv(ivLength - 1) As Byte
            Array.Copy(data, iv, ivLength)
            algo.IV = iv
            Using decryptor As ICryptoTransform = algo.CreateDecryptor()
                Dim plain As Byte() = decryptor.TransformFinalBlock(data, ivLength, data.Length - ivLength)
                Return Encoding.UTF8.GetString(plain)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Triple DES (CBC, PKCS7) keyed by the MD5 digest of the AppSetting TripleDESKey.
    ''' </summary>
    Private Shared Function CreateAlgorithm() As TripleDES
        Dim keyText As String = ConfigurationManager.AppSettings(KEY_SETTING)
        If String.IsNullOrEmpty(keyText) Then
            Throw New ConfigurationErrorsException("Le paramètre " & KEY_SETTING & " (clé de chiffrement) est absent de la configuration.")
        End If
        Dim algo As TripleDES = TripleDES.Create()
        Using md5Hash As MD5 = MD5.Create()
            algo.Key = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(keyText))
        End Using
        algo.Mode = CipherMode.CBC
        algo.Padding = PaddingMode.PKCS7
        Return algo
    End Function

End Class
