Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts a text with a key into Base64 text that can be kept in a settings file, and decrypts
''' it back: AES with a key derived from the given one, a random IV before the cipher text, and an
''' HMAC after it. Anything that cannot be decrypted, bad Base64 included, raises
''' CryptographicException.
''' </summary>
Public Class Esmifra

    Private ReadOnly mKey() As Byte

    Public Sub New(ByVal sKey As String)
        Using sha As SHA256 = SHA256.Create()
            mKey = sha.ComputeHash(Encoding.UTF8.GetBytes(sKey))
        End Using
    End Sub

    Public Function EncryptData(ByVal sPlainText As String) As String
        Using aes As Aes = Aes.Create(), mac As New HMACSHA256(mKey)
            aes.Key = mKey
            aes.GenerateIV()
            Dim data() As Byte = Encoding.UTF8.GetBytes(sPlainText)
            Dim body() As Byte = aes.IV.Concat(aes.CreateEncryptor.TransformFinalBlock(data, 0, data.Length)).ToArray
            Return Convert.ToBase64String(body.Concat(mac.ComputeHash(body)).ToArray)
        End Using
    End Function

    Public Function DecryptData(ByVal sCipherText As String) As String
        Dim all() As Byte
        Try
            all = Convert.FromBase64String(sCipherText)
        Catch ex As FormatException
            Throw New CryptographicException("Texto cifrado inválido.", ex)
        End Try
        If all.Length < 64 Then Throw New CryptographicException("Texto cifrado inválido.")
        Dim body() As Byte = all.Take(all.Length - 32).ToArray
        Using aes As Aes = Aes.Create(), mac As New HMACSHA256(mKey)
            If Not mac.ComputeHash(body).SequenceEqual(all.Skip(body.Length)) Then Throw New CryptographicException("Texto cifrado inválido.")
            aes.Key = mKey
            aes.IV = body.Take(16).ToArray
            Return Encoding.UTF8.GetString(aes.CreateDecryptor.TransformFinalBlock(body, 16, body.Length - 16))
        End Using
    End Function

End Class
