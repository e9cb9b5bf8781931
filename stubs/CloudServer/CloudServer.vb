' Stand-in for the vendor cloud server (GFTSERVER, port 8090) and the shop's local services: the
' GoSecure listener (8778), NetTrade (6565) and WebReporter (8482). It records each request as one
' JSON line (method, url, body) in the file named by its first argument. The cloud's answers
' come from the request and cloud-data.json beside it; the local services answer 200. The purpose
' connectplusToken, which grants a paid add-on, is always refused.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module CloudServer
    Private Const CloudPort As Integer = 8090

    Sub Main(args As String())
        Dim data As JObject = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cloud-data.json")))
        Dim listener As New HttpListener
        For Each port In {CloudPort, 8778, 6565, 8482}
            listener.Prefixes.Add("http://*:" & port & "/")
        Next
        listener.Start()
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim record As New JObject(New JProperty("method", context.Request.HttpMethod), New JProperty("url", context.Request.Url.ToString()), New JProperty("body", body))
            File.AppendAllText(args(0), record.ToString(Formatting.None) & vbLf)
            Dim answer As String = ""
            Try
                If context.Request.Url.Port = CloudPort Then answer = CloudAnswer(context.Request, body, data)
                context.Response.StatusCode = If(answer Is Nothing, 404, 200)
            Catch ex As Exception
                answer = ex.Message
                context.Response.StatusCode = 400
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(answer, ""))
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' The cloud's answer to one request, Nothing for a page it does not have.
    ''' </summary>
    Private Function CloudAnswer(request As HttpListenerRequest, body As String, data As JObject) As String
        Select Case request.Url.AbsolutePath
            Case "/license_module/license_automation.php"
                If request.QueryString("purpose") <> "version_check" Then Return "<LICENSE_RESPONSE><STATUS>0</STATUS></LICENSE_RESPONSE>"
                Dim latest As JObject = data("latest")
                If request.QueryString("version") = CStr(latest("version")) Then Return "<LICENSE_RESPONSE><STATUS>1</STATUS></LICENSE_RESPONSE>"
                Return New XElement("LICENSE_RESPONSE", New XElement("STATUS", 2), New XElement("LATEST_VERSION", CStr(latest("version"))),
                                    New XElement("RELEASE_NOTES", CStr(latest("releaseNotes"))), New XElement("DOWNLOAD_LINK", CStr(latest("downloadLink"))),
                                    New XElement("DESCRIPTION", CStr(latest("description")))).ToString()
            Case "/license_module/callback_service.php"
                Dim ask As JObject = JObject.Parse(body)
                Dim email As String = CStr(data("emails")(CStr(ask("idendity"))))
                If CStr(ask("purpose")) = "getAlertDetail" AndAlso email IsNot Nothing Then
                    Return New JObject(New JProperty("status", "success"), New JProperty("emailId", email)).ToString()
                End If
                Return New JObject(New JProperty("status", "failure"), New JProperty("message", "Not allowed for this identity")).ToString()
        End Select
        Return Nothing
    End Function
End Module
