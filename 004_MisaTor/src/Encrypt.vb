Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts the licence file's text with a key string (Triple DES, key and IV derived
''' from the key string's hash). The cipher text is Base64.
''' </summary>
Public Class Encrypt
    Private ReadOnly TripleDes As New TripleDESCryptoServiceProvider

    Public Sub New(ByVal key As String)
        Dim hash() As Byte
        Using sha As New SHA256Managed
            hash = sha.ComputeHash(Encoding.Unicode.GetBytes(If(key, "")))
        End Using
        TripleDes.Key = hash.Take(24).ToArray()
        TripleDes.IV = hash.Skip(24).Take(8).ToArray()
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plainBytes() As Byte = Encoding.Unicode.GetBytes(plaintext)
        Using encryptor = TripleDes.CreateEncryptor()
            Return Convert.ToBase64String(encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length))
        End Using
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        Using decryptor = TripleDes.CreateDecryptor()
            Return Encoding.Unicode.GetString(decryptor.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length))
        End Using
    End Function
End Class
