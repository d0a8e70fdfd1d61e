Public Class MD5
    ''' <summary>
    ''' The lower-case hex MD5 of the string's UTF-8 bytes, e.g. "" gives d41d8cd98f00b204e9800998ecf8427e.
    ''' </summary>
    Public Shared Function CalStrMD5(ByVal Str As String) As String
        Using Hasher = System.Security.Cryptography.MD5.Create()
            Dim Bytes = Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(Str, "")))
            Return String.Concat(Bytes.Select(Function(B) B.ToString("x2")))
        End Using
    End Function
End Class
