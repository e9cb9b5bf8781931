' Polls the local database for push notifications pending for the current user, runs the action
' each notification type calls for, shows it as a desktop toast and marks it shown. main prepares
' the application, reads the database name and server base URL into conobj and serverpath, then
' calls PendingMessages, so serverpath must be set before PatchUpdate, ConnectPlusProvision or
' Tacc_provision build their request URLs. PendingMessages routes each row's type through
' performAction to handlers that sync licences, record patches, provision services, update payment
' transaction rows or trigger local web services. Many handlers replace conobj with a new
' connection, which later rows then use. Errors are mostly logged by message and swallowed per
' method.
Imports Newtonsoft.Json.Linq
Imports System.ServiceProcess
Imports System.Reflection

Public Class classShow_Message
    ''' <summary>
    ''' Connection shared by every method; first built in main and rebuilt by most handlers, so the
    ''' marking UPDATE in PendingMessages may run on a connection a handler just created.
    ''' </summary>
    Private conobj As classConnection
    ''' <summary>
    ''' Base URL for license module requests; it is set only in main, so handlers reached another
    ''' way would build URLs from an empty value.
    ''' </summary>
    Private serverpath As String
    ''' <summary>
    ''' Logger shared by all instances and by the Shared StartService method.
    ''' </summary>
    Private Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' The preparation and connection-initialisation calls run before the local settings are read
    ''' and the connection is built; an exception in any of these steps is logged by message only,
    ''' and PendingMessages is then skipped.
    ''' </summary>
    Public Sub main()
        Try

            Call modApplicationPropertyInit_dotNet.initApplicationPrep(_solbenia_prductName)
            Call initializeConnectionObject(_solbenia_prductName)
            conobj = New classConnection(getLocalData("DBName", "LOCAL"))
            serverpath = getLocalData("GFTSERVER", "LOCAL")
            Call PendingMessages()

        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the unshown rows for the current user, decides between suppressing and showing them
    ''' from two flags, then handles every row and sets its PNLU_SHOWN_STS to 'Y' either way.
    ''' </summary>
    Private Sub PendingMessages()
        Try
            Dim dt As New DataTable
            Dim _optionalShow As String
            Dim _isMandatory As String
            ' Exact, case-insensitive match on "DE"; that variant filters on user id 1, while
            ' other products take the user of the first login row whose counter code matches a
            ' local system row.
            If _solbenia_prductName.ToUpper = "DE" Then
                dt = conobj.GetDataTable("SELECT PNL_TYPE,PNL_MESSAGE,PNL_TITLE,PNLU_ID,PNL_OTHERS,PNL_CONTENT_TYPE FROM PUSH_NOTIFY_LIST INNER JOIN PUSH_NOTIFY_LIST_USERWISE ON  PNL_ID = PNLU_PNL_ID WHERE PNLU_SHOWN_STS='N' AND PNLU_USERID=  1 ", Nothing)
            Else
                dt = conobj.GetDataTable("SELECT PNL_TYPE,PNL_MESSAGE,PNL_TITLE,PNLU_ID,PNL_OTHERS,PNL_CONTENT_TYPE,pnl_isMandatory FROM PUSH_NOTIFY_LIST INNER JOIN PUSH_NOTIFY_LIST_USERWISE ON  PNL_ID = PNLU_PNL_ID WHERE PNLU_SHOWN_STS='N' AND PNLU_USERID=  ( select top 1 CULI_USER_ID from CURRENT_USER_LOGIN_INFO inner join med_local_system on CULI_COUNTER_CODE = mls_ctr_code) ", Nothing)
            End If
            _optionalShow = ""
            _isMandatory = ""
            ' A failure anywhere in this block is swallowed and leaves _optionalShow or _isMandatory
            ' as set so far. The DE query does not select pnl_isMandatory, so for DE the lookup
            ' fails and _isMandatory stays empty.
            Try
                ' Reads the notification-enabled flag for employee id 1; it decides together with
                ' the mandatory flag whether messages are shown.
                _optionalShow = CStr(conobj.GetValueFromTbl("select rem_notify_enbsts from rsm_employee_master where rem_emp_id = 1", True, Nothing, 30))
                ' _isMandatory ends up holding the flag of the last row that has a non-null
                ' pnl_isMandatory, not a per-row value.
                For Each row_Pending As DataRow In dt.Rows
                    If row_Pending("pnl_isMandatory") <> Nothing Then
                        _isMandatory = row_Pending("pnl_isMandatory").ToString()
                    End If
                Next
            Catch ex As Exception

            End Try
            ' A missing or empty setting defaults to "Y", meaning show; for example, flag "N" with
            ' an empty mandatory value gives mandatory "Y", so the messages are still shown.
            If _optionalShow = Nothing Or _optionalShow = "" Then
                _optionalShow = "Y"
                log.Info("optional show nothing " & _optionalShow)
            End If
            If _isMandatory = Nothing Or _isMandatory = "" Then
                log.Info("isMandatory is nothing. " & _isMandatory)
                _isMandatory = "Y"
            End If
            log.Info("isMandatory " & _isMandatory & " optionalShow " & _optionalShow)
            ' Suppression needs both flags to be "N" in any case; the rows are then marked shown
            ' without running their action or toast, so they will not come back on the next run.
            If _optionalShow.ToUpper = "N" And _isMandatory.ToUpper = "N" Then
                For row_count As Integer = 0 To dt.Rows.Count - 1
                    conobj.ExecuteQry("UPDATE PUSH_NOTIFY_LIST_USERWISE SET PNLU_SHOWN_STS='Y' WHERE PNLU_ID = " & dt.Rows(row_count)("PNLU_ID"), True, Nothing, 30000)
                Next
                log.Info("Optional Message blocked.")
            Else
                ' Order per row is: run the action, show the toast, mark as shown. Both calls
                ' catch and log their own errors, so a row is marked shown even if its action or
                ' toast failed. A null PNL_OTHERS is handed on as empty text. A failure outside
                ' them ends the loop and leaves the remaining rows as 'N' for the next run.
                For row_count As Integer = 0 To dt.Rows.Count - 1

                    Dim _otherinfo As String = dt.Rows(row_count)("PNL_OTHERS").ToString

                    Call performAction(dt.Rows(row_count)("PNL_TYPE").ToString, _otherinfo)
                    Call showalert(dt.Rows(row_count)("PNL_MESSAGE"), dt.Rows(row_count)("PNL_TITLE"), _otherinfo, dt.Rows(row_count)("PNL_CONTENT_TYPE"))
                    conobj.ExecuteQry("UPDATE PUSH_NOTIFY_LIST_USERWISE SET PNLU_SHOWN_STS='Y' WHERE PNLU_ID = " & dt.Rows(row_count)("PNLU_ID"), True, Nothing, 30000)
                Next
                log.Info("optional message shown.")
            End If


        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the upper-cased type; an unmatched type does nothing, yet the caller still
    ''' marks the row shown. Exceptions from handlers without their own Try, such as the payment
    ''' JSON parsing, are caught and logged here.
    ''' </summary>
    Private Sub performAction(ByVal _Type As String, ByVal _otherinfo As String)
        Try
            log.Info(_Type)
            Select Case _Type.ToUpper
                Case "LICENSE_SYNC", "ADDON_SYNC"
                    ' Clears the licence history before the initializer is launched for both sync
                    ' types.
                    conobj.ExecuteQry("DELETE FROM MED_LIC_HISTORY", True, Nothing, 30000)
                    Call Call_Init()
                Case "VERSION_UPDATE"
                    Call PatchUpdate()
                Case "TACC"
                    Tacc_provision()
                Case "GOSECURE_ACTIVATED", "GOSECURE_UNSUBSCRIBE"
                    log.Info(_Type)
                    ' Posts the lower-cased type name as the body to a local listener on port
                    ' 8778; the returned pair carries the HTTP response in Key.
                    Dim res = classComunication.connectWebRequest("Http://localhost:8778", "POST", _Type.ToLower, "")
                    If res.Key.StatusCode = Net.HttpStatusCode.OK Then
                        log.Info("Successfully pushed")
                    Else
                        log.Info(res.Key.ToString)
                    End If
                Case "CONNECTPLUS_TOKEN"
                    Call ConnectPlusProvision()
                Case "MPESA_PAYMENT"
                    ReceiveMPesa(_otherinfo)
                Case "IDFC_PAYMENT"
                    ReceiveUPI(_otherinfo)
                Case "FINJA_PAYMENT"
                    ReceiveFINJA(_otherinfo)
                Case "CS_SYNC"
                    ' The argument is ignored by InvokeHQDownload; only the download request is
                    ' sent.
                    InvokeHQDownload("")
                Case "MYGST"
                    invoke_receivegst()
                Case "CP_PRODUCTCATALOG_DOWNLOAD"
                    InitWebReporterService()

            End Select
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Launches the initializer with the product, instance, database, password, a 0 and the active
    ''' type code, comma-separated in one argument; Shell does not wait for it to finish.
    ''' </summary>
    Private Sub Call_Init()
        Try
            Call initializeConnectionObject(_solbenia_prductName)
            Dim dbname As String = getLocalData("DBName", "LOCAL")
            ' CInt fails if no active type row exists, which ends the method through the logged
            ' catch without launching anything.
            Dim _verticalid As Integer = CInt(conobj.GetValueFromTbl("SELECT TOP 1 MTM_TYPE_CODE FROM MED_TYPE_MASTER WHERE MTM_TYPE_ACTIVE='Y'", True, Nothing, 30))
            log.Info("Vertical Id  " & _verticalid)
            ' Dir returns an empty string when the file is absent, so the launch is skipped
            ' silently.
            If Dir(getGFTappData.getAppPath() & "\Initializer.exe") <> "" Then
                Shell(getGFTappData.getAppPath() & "\Initializer.exe " & _solbenia_prductName & ",.\SOLBENIA," & dbname & "," & pSqlpassword & ",0," & _verticalid & "", AppWinStyle.Hide)
            End If
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows a toast through the helper executable under wns, only for content types exactly "text"
    ''' or "html"; any other value, including different casing, shows nothing.
    ''' </summary>
    Public Sub showalert(ByVal _msg As String, ByVal _title As String, ByVal _others As String, ByVal _contenttype As String)
        Try

            Select Case _contenttype
                Case "text"
                    ' _others must be JSON with ButtonCaption and HyperLink; empty or invalid text
                    ' makes Parse throw, which is logged and no toast appears.
                    Dim JImageObject As JObject = JObject.Parse(_others)
                    Dim _ButtonCaption As String = CStr(JImageObject("ButtonCaption"))
                    Dim _HyperLink As String = CStr(JImageObject("HyperLink"))

                    ' Only the text variant skips blank messages; the html variant launches the
                    ' toast even with an empty body.
                    If _msg.Trim = "" Then
                        Exit Sub
                    End If
                    If System.IO.File.Exists(getGFTappData.getAppPath() & "\wns\ToastTOS.exe") Then
                        ' Each value is quoted separately so titles or messages with spaces,
                        ' quotes or backslashes arrive as single arguments; the helper is started
                        ' without waiting.
                        Shell(getGFTappData.getAppPath() & "\wns\ToastTOS.exe " & QuoteArgument(_title) & " " & QuoteArgument(_msg) & " " & QuoteArgument(_ButtonCaption) & " " & QuoteArgument(_HyperLink), AppWinStyle.MinimizedFocus)
                    End If
                Case "html"
                    Dim JImageObject As JObject = JObject.Parse(_others)
                    Dim _ButtonCaption As String = CStr(JImageObject("ButtonCaption"))
                    Dim _HyperLink As String = CStr(JImageObject("HyperLink"))

                    If System.IO.File.Exists(getGFTappData.getAppPath() & "\wns\ToastTOS.exe") Then
                        Shell(getGFTappData.getAppPath() & "\wns\ToastTOS.exe " & QuoteArgument(_title) & " " & QuoteArgument(_msg) & " " & QuoteArgument(_ButtonCaption) & " " & QuoteArgument(_HyperLink), AppWinStyle.MinimizedFocus)
                    End If
            End Select

        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Quotes one value for a Windows command line: backslashes before a quote are doubled plus
    ''' one, trailing backslashes are doubled so the closing quote stays unescaped, other
    ''' backslashes are kept. Example a"b\ becomes "a\"b\\". Nothing becomes "".
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' Pending backslashes are doubled and one more escapes the quote itself; for
                ' example \" in the input becomes \\\".
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(""""c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are held back in the loop and doubled here, otherwise the last one
        ' would escape the closing quote.
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Asks the license server for a version check using identity, eidentity and version from
    ''' lic_info, and records the latest version once in the patch history with status 'P'.
    ''' </summary>
    Private Sub PatchUpdate()
        Try

            Dim _license As New lic_info
            Call initializeConnectionObject(_solbenia_prductName)

            conobj = New classConnection(getLocalData("DBName", "LOCAL"))

            Dim XMLResp = classComunication.connectWebRequest(serverpath & "/license_module/license_automation.php?idendity=" & _license.identity & "&eidendity=" & _license.eidentity & "&version=" & _license.version & "&purpose=version_check", "GET", "", "")

            If XMLResp.Key.StatusCode = Net.HttpStatusCode.OK Then
                Dim firstresp As String = XMLResp.Value.ReadToEnd()
                Dim xmldoc As New Xml.XmlDocument
                xmldoc.LoadXml(firstresp)

                ' A non-numeric STATUS makes CDbl throw, which is logged; any status other than 1
                ' leads to reading the version details.
                Dim respstatus = CDbl(parseXML.ReadXmlNode(xmldoc, "LICENSE_RESPONSE/STATUS"))
                If respstatus <> 1 Then
                    Dim latestversion = parseXML.ReadXmlNode(xmldoc, "LICENSE_RESPONSE/LATEST_VERSION")
                    Dim relnotes = parseXML.ReadXmlNode(xmldoc, "LICENSE_RESPONSE/RELEASE_NOTES")
                    Dim downloadlink = parseXML.ReadXmlNode(xmldoc, "LICENSE_RESPONSE/DOWNLOAD_LINK")

                    If latestversion <> "" Then
                        ' The count check keeps repeated notifications from inserting the same
                        ' version twice.
                        If conobj.GetValueFromTbl("SELECT COUNT(*) FROM  SOLBENIA_PATCH_HISTORY WHERE GPH_VERSIONNO = '" & Replace(latestversion, "'", "''") & "'", True, Nothing, 30) = 0 Then
                            conobj.ExecuteQry("insert into SOLBENIA_patch_history(GPH_VersionNo,GPH_downloadlink,GPH_releasenoteslink,GPH_status) values ('" & Replace(latestversion, "'", "''") & "','" & Replace(downloadlink, "'", "''") & "','" & Replace(relnotes, "'", "''") & "','P')", True, Nothing, 30000)
                        End If
                    End If
                End If
            End If

            _license = Nothing
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Requests a token from the license callback service; on success it installs the sync service
    ''' if absent, stores the token on the default shop, enables add-on 706 and starts the service.
    ''' </summary>
    Private Sub ConnectPlusProvision()
        Try
            Dim postdata As String
            Dim _license As New lic_info
            Call initializeConnectionObject(_solbenia_prductName)
            conobj = New classConnection(getLocalData("DBName", "LOCAL"))

            Dim _prodstr As String = ""

            ' Only three product names map to a path setting key; any other product leaves the key
            ' empty.
            If _solbenia_prductName = "RPOS7" Then
                _prodstr = "RPOS7PATH"
            ElseIf _solbenia_prductName = "RPOS6" Then
                _prodstr = "RPOSPATH"
            ElseIf _solbenia_prductName = "DE" Then
                _prodstr = "DEPATH"
            End If
            Dim rposPath As String = getLocalData(_prodstr, "LOCAL")

            Dim reqUrl As String = serverpath & "/license_module/callback_service.php"

            postdata = New JObject(New JProperty("purpose", "connectplusToken"), New JProperty("idendity", _license.identity), New JProperty("eidendity", _license.eidentity)).ToString

            Dim JSONResp = classComunication.connectWebRequest(reqUrl, "POST", postdata, "")

            If JSONResp.Key.StatusCode = Net.HttpStatusCode.OK Then
                Dim daemonResult As String = JSONResp.Value.ReadToEnd()
                Dim responseJson As JObject
                responseJson = JObject.Parse(daemonResult)

                If CStr(responseJson("status")) = "success" Then
                    log.Info("Backup & restore provisioning started")
                    ' A return of 0 means the service was not found or the lookup failed, and
                    ' either case runs the silent installer.
                    If IswindowServiceAvilable("websync") = 0 Then
                        Dim websyncparam As String = "/VERYSILENT /PRODUCT=" & _solbenia_prductName
                        Dim websynchProcess As Process = Process.Start(rposPath & "\ConnectPlusWebSync.exe", websyncparam)
                        ' Polls every 100 ms until the installer exits; a nonzero exit code shows
                        ' a message box but provisioning continues.
                        Do Until websynchProcess.HasExited
                            System.Threading.Thread.Sleep(100)
                        Loop

                        If websynchProcess.ExitCode <> 0 Then
                            log.Info(" Exit Code : " & websynchProcess.ExitCode & "Backup & Restore service installation failed. Please check setup log")
                            MsgBox("Backup & Restore service installation failed. Please check setup log", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Websync Installation...")
                        End If
                    End If
                    Dim CP_token As String = CStr(responseJson("connectplusToken"))

                    conobj.ExecuteQry("UPDATE MED_SHOP_MAST SET MSM_API_TOKEN='" & Replace(CP_token, "'", "''") & "' WHERE MSM_DEFAULT =1", True, Nothing, 30000)

                    Dim param As New Dictionary(Of String, String)
                    param.Add("@ADDON_CODE", "706")
                    param.Add("@ENABLESTATE", "1")

                    Dim result As New Dictionary(Of String, String)
                    result.Add("@RESULT", "")
                    conobj.ExecuteStoredProcedure("SP_ENABLE_ADDON", param, result, 300)

                    ' The output is expected as status##message; for example "0##reason" shows
                    ' "reason". A result without ## makes the index 1 lookup throw, which the
                    ' outer catch logs.
                    Dim mbresult() As String = Split(result("@RESULT"), "##")

                    If mbresult(0) = "1" Then
                        log.Info("Stored Procedure SP_ENABLE_ADDON Executed Successfully")
                        ' Waits up to 10 seconds for the service to reach Running.
                        StartService("websync", 10000)
                    Else
                        log.Info("Stored Procedure SP_ENABLE_ADDON Not Executed Successfully - " & mbresult(1))
                        MsgBox(mbresult(1))
                    End If

                End If
            End If
            _license = Nothing
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Has no Try, so errors go to performAction's catch. The test is a case-sensitive Contains,
    ''' unlike the exact case-insensitive check in PendingMessages.
    ''' </summary>
    Public Sub invoke_receivegst()
        ' The queued message is a fixed empty element; no data from the notification is passed on.
        Dim msg As String = "<RECEIVECUSTOMERGST></RECEIVECUSTOMERGST>"
        Call initializeConnectionObject(_solbenia_prductName)
        conobj = New classConnection(getLocalData("DBName", "LOCAL"))
        If _solbenia_prductName.Contains("DE") Then
            ' The DE variant also fills APN_DB_NAME with the configured database name. Both
            ' variants queue the message with status 'P'.
            conobj.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status,APN_DB_NAME) values('" & msg & "',getdate(),'P','" & Replace(getLocalData("DBName", "LOCAL"), "'", "''") & "')", True, Nothing, 30000)
            Exit Sub
        End If
        conobj.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status) values('" & msg & "',getdate(),'P')", True, Nothing, 30000)
    End Sub


    ''' <summary>
    ''' Sends a catalog import request to port 8482; the host is localhost when the decrypted
    ''' install type is "SERVER", otherwise the decrypted data source name.
    ''' </summary>
    Public Sub InitWebReporterService()
        Call initializeConnectionObject(_solbenia_prductName)

        Dim post_url As String
        Dim serverconnection As String

        serverconnection = ModEncrypt.fndecript(getLocalData("instype", "LOCAL"), "YOUR_DECRYPTION_KEY")
        If serverconnection = "SERVER" Then
            post_url = "localhost"
        Else
            post_url = ModEncrypt.fndecript(getLocalData("datasourcename", "LOCAL"), "YOUR_DECRYPTION_KEY")
        End If

        classComunication.commonWebRequest("http://" & post_url & ":8482/WebReporter/catalog/masterImport", "GET", "")

    End Sub

    ''' <summary>
    ''' Returns 1 when a service with exactly this name exists and 0 when it does not; on an
    ''' exception the function ends without a Return and yields 0.
    ''' </summary>
    Public Function IswindowServiceAvilable(ByVal _name As String) As Int16
        Try
            If ServiceProcess.ServiceController.GetServices().FirstOrDefault(Function(s) s.ServiceName = _name) Is Nothing Then

                Return 0

            End If
            Return 1
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Starting a service that is already running throws, and a wait that times out throws as well;
    ''' both are only logged, and the controller is disposed in every case.
    ''' </summary>
    Public Shared Sub StartService(ByVal serviceName As String, ByVal timeoutMilliseconds As Integer)
        Dim service As New ServiceController(serviceName)
        Try
            Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(timeoutMilliseconds)
            service.Start()
            service.WaitForStatus(ServiceControllerStatus.Running, timeout)
        Catch ex As Exception
            log.Error(ex.Message)
        Finally
            service.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Fetches alert details from the license callback service and, on success, stores the returned
    ''' email with auto mode 'Y', then launches the helper under Binn if present.
    ''' </summary>
    Private Sub Tacc_provision()
        Try
            Dim _license As New lic_info
            Dim postdata As String
            Call initializeConnectionObject(_solbenia_prductName)
            conobj = New classConnection(getLocalData("DBName", "LOCAL"))

            Dim reqUrl As String = serverpath & "/license_module/callback_service.php"

            postdata = New JObject(New JProperty("purpose", "getAlertDetail"), New JProperty("idendity", _license.identity), New JProperty("eidendity", _license.eidentity)).ToString

            Dim JSONResp = classComunication.connectWebRequest(reqUrl, "POST", postdata, "")

            If JSONResp.Key.StatusCode = Net.HttpStatusCode.OK Then
                Dim daemonResult As String = JSONResp.Value.ReadToEnd()
                Dim responseJson As JObject
                responseJson = JObject.Parse(daemonResult)

                If CStr(responseJson("status")) = "success" Then
                    Dim email_id = CStr(responseJson("emailId"))

                    ' TA_ORDERNO is kept as one logical record: the first email is inserted, later
                    ' ones update every row since the UPDATE has no filter.
                    If conobj.GetValueFromTbl("SELECT COUNT(*) FROM TA_ORDERNO", True, Nothing, 30) = 0 Then
                        conobj.ExecuteQry("INSERT INTO TA_ORDERNO (TAO_EMAIL_ID,TAO_IS_AUTO) values ('" & Replace(email_id, "'", "''") & "','Y')", True, Nothing, 30000)
                    Else
                        conobj.ExecuteQry("update TA_ORDERNO set TAO_EMAIL_ID='" & Replace(email_id, "'", "''") & "',TAO_IS_AUTO='Y'", True, Nothing, 30000)
                    End If

                    If System.IO.File.Exists(getGFTappData.getAppPath() & "\Binn\RayMediTACC.exe") Then
                        Shell(getGFTappData.getAppPath() & "\Binn\RayMediTACC.exe", AppWinStyle.MinimizedFocus)
                    End If

                End If
            End If
            _license = Nothing
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Requests a file download from port 6565 on the same host choice as InitWebReporterService;
    ''' the _info argument is unused.
    ''' </summary>
    Private Sub InvokeHQDownload(ByVal _info As String)

        Call initializeConnectionObject(_solbenia_prductName)
        conobj = New classConnection(getLocalData("DBName", "LOCAL"))
        Dim post_url As String
        Dim serverconnection As String

        serverconnection = ModEncrypt.fndecript(getLocalData("instype", "LOCAL"), "YOUR_DECRYPTION_KEY")
        If serverconnection = "SERVER" Then
            post_url = "localhost"
        Else
            post_url = ModEncrypt.fndecript(getLocalData("datasourcename", "LOCAL"), "YOUR_DECRYPTION_KEY")
        End If

        classComunication.commonWebRequest("http://" & post_url & ":6565/NetTrade/req/downloadFiles", "GET", "")

    End Sub
    ''' <summary>
    ''' The JSON is parsed outside the Try, so bad input is caught by performAction. Only an
    ''' existing queue row with the notification id is updated, storing the full JSON and marking it
    ''' COMPLETED.
    ''' </summary>
    Private Sub ReceiveMPesa(ByVal _info As String)
        Dim jobject As JObject = JObject.Parse(_info)
        Dim ibnum As String = CStr(jobject("ns_trans_id"))
        Dim mobile_no As String = CStr(jobject("msisdn"))

        Call initializeConnectionObject(_solbenia_prductName)
        conobj = New classConnection(getLocalData("DBName", "LOCAL"))

        Try
            ' Unknown ids are only logged; no row is inserted for them.
            If conobj.GetValueFromTbl("SELECT COUNT(MPQ_NS_ID) FROM MPESA_PROCESS_QUEUE WHERE MPQ_NS_ID='" & Replace(ibnum, "'", "''") & "'", True, Nothing, 30) <> 0 Then
                conobj.ExecuteQry("UPDATE MPESA_PROCESS_QUEUE SET MPQ_JSON_MSG ='" & Replace(_info, "'", "''") & "',MPQ_STATUS='COMPLETED',MPQ_MOBILE_NO='" & Replace(mobile_no, "'", "''") & "'  WHERE MPQ_NS_ID='" & Replace(ibnum, "'", "''") & "'", True, Nothing, 30000)
            Else
                log.Error("Unknown notification id" & ibnum)
            End If
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The incoming transaction id is both matched against the POS transaction id column and
    ''' written into the bank-side id column, along with payer, status and description.
    ''' </summary>
    Private Sub ReceiveUPI(ByVal _info As String)
        Dim jobject As JObject = JObject.Parse(_info)
        Dim TxnId As String = CStr(jobject("idfc_trans_id"))
        Dim payervpa As String = CStr(jobject("payer_vpa"))
        Dim desc As String = CStr(jobject("transaction_desc"))
        Dim status As String = CStr(jobject("txn_status"))


        Call initializeConnectionObject(_solbenia_prductName)
        conobj = New classConnection(getLocalData("DBName", "LOCAL"))

        Try
            If conobj.GetValueFromTbl("SELECT count(*) FROM UPI_TXN_DTL where UTD_POS_TXNID='" & Replace(TxnId, "'", "''") & "'", True, Nothing, 30) <> 0 Then
                conobj.ExecuteQry("UPDATE UPI_TXN_DTL SET UTD_PAYER_VPA='" & Replace(payervpa, "'", "''") & "',UTD_IDFC_TXNID='" & Replace(TxnId, "'", "''") & "',UTD_TXN_STATUS='" & Replace(status, "'", "''") & "',UTD_TXN_DESC='" & Replace(desc, "'", "''") & "' WHERE UTD_POS_TXNID ='" & Replace(TxnId, "'", "''") & "'", True, Nothing, 30000)
            Else
                log.Error("Unknown notification id" & TxnId)
            End If
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Updates status and description of the matching transaction code; parsing happens before the
    ''' Try, so parse errors reach performAction's catch.
    ''' </summary>
    Private Sub ReceiveFINJA(ByVal _info As String)
        Dim jobject As JObject = JObject.Parse(_info)
        Dim TxnId As String = CStr(jobject("finja_trans_id"))
        Dim desc As String = CStr(jobject("transaction_desc"))
        Dim status As String = CStr(jobject("txn_status"))
        Call initializeConnectionObject(_solbenia_prductName)
        conobj = New classConnection(getLocalData("DBName", "LOCAL"))

        Try
            If conobj.GetValueFromTbl("SELECT count(*) FROM FINJA_TXN_DTL where FTD_TXNCODE='" & Replace(TxnId, "'", "''") & "'", True, Nothing, 30) <> 0 Then
                conobj.ExecuteQry("UPDATE FINJA_TXN_DTL SET FTD_STATUS = '" & Replace(status, "'", "''") & "', FTD_TXN_DESC='" & Replace(desc, "'", "''") & "' WHERE FTD_TXNCODE ='" & Replace(TxnId, "'", "''") & "'", True, Nothing, 30000)
            Else
                log.Error("Unknown notification id" & TxnId)
            End If
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
End Class
