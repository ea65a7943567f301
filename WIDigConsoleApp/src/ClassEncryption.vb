Imports System.Security.Cryptography

''' <summary>
''' TripleDES with key and IV taken from the SHA1 hash of the key text (the IV from the hash of an
''' empty text). Encrypted text is Base64 of the encrypted UTF-16 bytes.
''' </summary>
Public Class ClassEncryption

    Private ReadOnly _TripleDes As New TripleDESCryptoServiceProvider

    Public Sub New(Key As String)
        _TripleDes.Key = TruncateHash(Key, _TripleDes.KeySize \ 8)
        _TripleDes.IV = TruncateHash("", _TripleDes.BlockSize \ 8)
    End Sub

    Private Shared Function TruncateHash(Key As String, Length As Integer) As Byte()
        Dim oHash As Byte() = New SHA1CryptoServiceProvider().ComputeHash(Text.Encoding.Unicode.GetBytes(Key))
        ReDim Preserve oHash(Length - 1)
        Return oHash
    End Function

    ''' <summary>
    ''' Throws when the text is not Base64 or was not encrypted with this key.
    ''' </summary>
    Public Function DecryptData(EncryptedText As String) As String
        Dim oEncrypted As Byte() = Convert.FromBase64String(EncryptedText)
        Using oStream As New MemoryStream, oDecrypt As New CryptoStream(oStream, _TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
            oDecrypt.Write(oEncrypted, 0, oEncrypted.Length)
            oDecrypt.FlushFinalBlock()
            Return Text.Encoding.Unicode.GetString(oStream.ToArray())
        End Using
    End Function

End Class
