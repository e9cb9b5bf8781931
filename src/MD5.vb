''' <summary>
''' MD5 digests as hex text.
''' </summary>
Public Class MD5
    ''' <summary>
    ''' The lower-case hex MD5 digest of the text's UTF-8 bytes.
    ''' </summary>
    Public Function DigestStrToHexStr(ByVal value As String) As String
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(value))).Replace("-", "").ToLower()
        End Using
    End Function
End Class
