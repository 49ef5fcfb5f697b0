Imports System.Security.Cryptography

''' <summary>Triple DES of UTF-8 text, keyed by the MD5 of the key text, as Base64.</summary>
Public Class TrippleDes
    Private Shared Function Provider(ByVal key As String) As TripleDESCryptoServiceProvider
        Dim des As New TripleDESCryptoServiceProvider
        Using md5 As New MD5CryptoServiceProvider
            ' MD5 yields 16 bytes, so the key is two-key Triple DES, and the same key text always
            ' gives the same key.
            des.Key = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
        End Using
        ' ECB uses no IV, so equal text and key always give equal output; the default padding
        ' fills out 8-byte blocks.
        des.Mode = CipherMode.ECB
        Return des
    End Function

    Public Shared Function EncryptTripleDES(ByVal plain As String, ByVal key As String) As String
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes(plain)
        Using des As TripleDESCryptoServiceProvider = Provider(key)
            ' Five bytes of text pad to one 8-byte block, which Base64 writes as 12 characters.
            Return Convert.ToBase64String(des.CreateEncryptor.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Shared Function DecryptTripleDES(ByVal encrypted As String, ByVal key As String) As String
        Dim data As Byte() = Convert.FromBase64String(encrypted)
        Using des As TripleDESCryptoServiceProvider = Provider(key)
            Return Text.Encoding.UTF8.GetString(des.CreateDecryptor.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Class
