' Sends one HTTP request and returns the open response with a StreamReader over its body as a
' pair, so the caller reads the body and must then close both. The two functions are identical
' except that connectWebRequest adds an authentication token header. POST sends POSTdata as an XML
' body, and any other method sends no body. On any exception, including an HTTP error status, the
' error is logged and the function ends without a Return, so the caller gets a pair whose Key and
' Value are both Nothing.
Imports log4net
Imports System.IO
Public Class classComunication

    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


#Region "[Communication with cloud server]"
    ''' <summary>
    ''' The caller owns the returned response and reader and must check that Value is not Nothing
    ''' before reading.
    ''' </summary>
    Public Shared Function connectWebRequest(ByVal URL As String, ByVal method As String, ByVal POSTdata As String, ByVal api_auth_key As String) As KeyValuePair(Of Object, StreamReader)
        Dim req As System.Net.HttpWebRequest
        Dim _response As System.Net.HttpWebResponse
        Dim datastream As Stream
        ' POSTdata is sent as UTF-8, so non-ASCII characters reach the server whole.
        Dim encoding As New System.Text.UTF8Encoding
        Dim outdata() As Byte

        Try

            req = DirectCast(System.Net.WebRequest.Create(URL), System.Net.HttpWebRequest)

            req.Accept = "*/*"
            req.AllowAutoRedirect = True
            req.UserAgent = "http_requester/0.1"
            ' 10000 ms gives a 10 second limit for getting the request stream and for the
            ' response.
            req.Timeout = 10000
            req.Method = method

            ' The body goes out right after the headers, with no wait for a 100 Continue reply
            ' from the server.
            req.ServicePoint.Expect100Continue = False 'Not support expect 100 countinue
            req.Headers.Add("X-User-Authentication-Token", api_auth_key)

            If req.Method = "POST" Then
                req.ContentType = "application/xml"
                outdata = encoding.GetBytes(POSTdata)
                ' ContentLength is the UTF-8 byte count, not the character count: "é" is one
                ' character but 2 bytes.
                req.ContentLength = outdata.Length
                datastream = req.GetRequestStream
                Using datastream
                    datastream.Write(outdata, 0, outdata.Length)
                End Using
            End If

            _response = DirectCast(req.GetResponse, System.Net.HttpWebResponse)
            Dim str_reader As New System.IO.StreamReader(_response.GetResponseStream)
            ' Key is typed Object, so callers must cast it back to HttpWebResponse to read the
            ' status or headers.
            Return New KeyValuePair(Of Object, StreamReader)(_response, str_reader)
        Catch ex As Exception
            log.Error(ex.Message)
            ' An error status comes as a WebException that holds the response; closing it frees
            ' the connection for later requests to the host.
            TryCast(ex, System.Net.WebException)?.Response?.Close()
        End Try


    End Function

    ''' <summary>
    ''' Same steps as connectWebRequest, but no X-User-Authentication-Token header is sent.
    ''' </summary>
    Public Shared Function commonWebRequest(ByVal URL As String, ByVal method As String, ByVal POSTdata As String) As KeyValuePair(Of Object, StreamReader)
        Dim req As System.Net.HttpWebRequest
        Dim _response As System.Net.HttpWebResponse
        Dim datastream As Stream
        Dim encoding As New System.Text.UTF8Encoding
        Dim outdata() As Byte

        Try

            req = DirectCast(System.Net.WebRequest.Create(URL), System.Net.HttpWebRequest)

            req.Accept = "*/*"
            req.AllowAutoRedirect = True
            req.UserAgent = "http_requester/0.1"
            req.Timeout = 10000
            req.Method = method

            req.ServicePoint.Expect100Continue = False 'Not support expect 100 countinue

            If req.Method = "POST" Then
                req.ContentType = "application/xml"
                outdata = encoding.GetBytes(POSTdata)
                req.ContentLength = outdata.Length
                datastream = req.GetRequestStream
                Using datastream
                    datastream.Write(outdata, 0, outdata.Length)
                End Using
            End If

            _response = DirectCast(req.GetResponse, System.Net.HttpWebResponse)
            Dim str_reader As New System.IO.StreamReader(_response.GetResponseStream)
            Return New KeyValuePair(Of Object, StreamReader)(_response, str_reader)
        Catch ex As Exception
            log.Error(ex.Message)
            ' An error status comes as a WebException that holds the response; closing it frees
            ' the connection for later requests to the host.
            TryCast(ex, System.Net.WebException)?.Response?.Close()
        End Try


    End Function

#End Region

End Class
