Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The shop stores some values encrypted: Base64 of TripleDES (ECB, PKCS7) under the MD5 of the
''' key's UTF-8 bytes.
''' </summary>
Public Module ModEncrypt
    Private ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' The UTF-8 text of an encrypted value; "" for an empty or undecryptable value, which is logged.
    ''' </summary>
    Public Function fndecript(ByVal value As String, ByVal key As String) As String
        Try
            Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create(), des As New TripleDESCryptoServiceProvider
                des.Key = hasher.ComputeHash(Encoding.UTF8.GetBytes(key))
                des.Mode = CipherMode.ECB
                des.Padding = PaddingMode.PKCS7
                Dim data As Byte() = Convert.FromBase64String(value)
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
            End Using
        Catch ex As Exception
            log.Error("Cannot decrypt the value: " & ex.Message)
            Return ""
        End Try
    End Function
End Module
