Namespace SSMS.Encryption
    Public Class EncryptorDecryptor
        Private Const Key As String = "EZSSMS"

        ''' <summary>
        ''' Encodes or decodes one line of the profile file: each printable ASCII character c becomes
        ''' (k - c) mod 95 within the printable range, k running over Key, so a second call gives the
        ''' text back and an encoded line holds no line break. Other characters stay as they are.
        ''' </summary>
        Public Shared Function EncryptDecrypt(ByVal text As String) As String
            Dim chars() As Char = text.ToCharArray()
            For i As Integer = 0 To chars.Length - 1
                Dim c As Integer = AscW(chars(i)) - 32
                If c >= 0 And c < 95 Then
                    chars(i) = ChrW(32 + (AscW(Key(i Mod Key.Length)) - c + 95) Mod 95)
                End If
            Next
            Return New String(chars)
        End Function
    End Class
End Namespace
