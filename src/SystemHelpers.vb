''' <summary>
''' Computes the MD5 digest of a string's UTF-8 bytes as lower-case hex text, so the same text
''' always gives the same key and texts that differ only in case give different keys.
''' </summary>
Friend NotInheritable Class SystemHelpers
    Friend Shared Function ComputeMd5Text(ByVal text As String) As String
        Dim hex As New System.Text.StringBuilder
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            For Each b As Byte In md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))
                hex.Append(b.ToString("x2"))
            Next
        End Using
        Return hex.ToString()
    End Function
End Class
