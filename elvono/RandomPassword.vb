Imports System.Security.Cryptography

Public Class RandomPassword
    ''' <summary>
    ''' Fifty-six characters: all letters and digits except l, o, I, O, 0 and 1.
    ''' </summary>
    Private Const Characters As String = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"

    ''' <summary>length characters from a cryptographic random source, letters and digits.</summary>
    Public Shared Function Generate(ByVal length As Integer) As String
        Dim bytes(length - 1) As Byte
        Using rng As New RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        Dim password As New Text.StringBuilder
        For Each b As Byte In bytes
            ' Each random byte picks a character by remainder, so byte 200 gives index 32 of 56,
            ' which is J.
            password.Append(Characters(b Mod Characters.Length))
        Next
        Return password.ToString
    End Function
End Class
