Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encryption of one field of the XML records: AES-256-CBC with a key derived from Chiave by SHA-256,
''' a random IV before the ciphertext, the whole in Base64. Dates are written as yyyy-MM-dd HH:mm:ss and
''' numbers in the invariant culture before encryption.
''' </summary>
Public Class CryXml

    Public Const Chiave As String = "ValvaVex.CryXml"

    Public Shared Function EncryptData(value As Object) As String
        Dim testo As String
        If value Is Nothing Then
            testo = ""
        ElseIf TypeOf value Is DateTime Then
            testo = CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            testo = Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Chiave))
            aes.GenerateIV()
            Dim dati As Byte() = Encoding.UTF8.GetBytes(testo)
            Dim cifrati As Byte() = aes.CreateEncryptor().TransformFinalBlock(dati, 0, dati.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cifrati).ToArray())
        End Using
    End Function

End Class
