''' <summary>Which typed characters a text box takes; backspace always passes.</summary>
Public Class Char_Validation
    Public Shared Function ValidateChar(ByVal c As String, ByVal mode As String, ByVal sender As Object, ByVal e As Windows.Forms.KeyPressEventArgs) As Boolean
        ' Backspace passes in every mode, before the character set is even built.
        If c = vbBack Then Return True
        Dim allowed As String = "0123456789"
        ' An unknown mode allows only the ten digits; each named mode adds to that set.
        Select Case mode
            Case "English with Numbers"
                allowed &= "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Case "English with Numbers for emails"
                allowed &= "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ@.-_+"
        End Select
        ' The length test rejects empty text, which Contains would match, and text longer than one
        ' character.
        Return c.Length = 1 AndAlso allowed.Contains(c)
    End Function
End Class
