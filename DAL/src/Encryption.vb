Namespace Encryption
    Public Class Encryption
        ''' <summary>
        ''' The MD5 hash of the text's UTF-8 bytes as 32 lowercase hex digits, as approvers.password_md5
        ''' holds it.
        ''' </summary>
        Public Shared Function MD5(ByVal text As String) As String
            Using hasher = System.Security.Cryptography.MD5.Create()
                Return String.Concat(hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class
End Namespace
