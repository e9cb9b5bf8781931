Public Class ShowMessageTests
    Private Shared Sub Show()
        Call New classShow_Message().main()
    End Sub

    ''' <summary>
    ''' Counts the pending ('P') patch entries for version 7.2.0, the version that the download link
    ''' below expects as the new one.
    ''' </summary>
    Private Shared Function PatchRows() As Long
        Return Scalar("select count(*) from solbenia_patch_history where gph_versionno='7.2.0' and gph_status='P'")
    End Function

    <Fact>
    Public Sub RowsAreOnlyMarkedShownWhenEmployeeAndMandatoryFlagsAreN()
        Reset()
        ' Both the employee's notify flag and the row's mandatory flag are N, so the MYGST row is
        ' marked shown but no alert row is queued, unlike the mandatory default further down.
        Exec("update rsm_employee_master set rem_notify_enbsts='N' where rem_emp_id=1")
        Pending("MYGST", "{}", mandatory:="N")
        Show()
        Assert.Equal(0L, Unshown())
        Assert.Equal(0L, Scalar("select count(*) from alert_product_notify"))
    End Sub

    <Fact>
    Public Sub PaymentsCompleteQueuedTransactionsAndLeaveUnknownIdsAlone()
        Reset()
        Exec("insert into mpesa_process_queue values ('NS1',null,'PENDING',null)", "insert into upi_txn_dtl values ('UPI1',null,null,'PENDING',null)",
             "insert into finja_txn_dtl values ('FJ1','PENDING',null)")
        Pending("MPESA_PAYMENT", "{""ns_trans_id"":""NS1"",""msisdn"":""254700""}")
        ' NS9 has no queued transaction, so it must change nothing; the string_agg checks below
        ' cover whole tables, so a single entry also shows that no row was added.
        Pending("MPESA_PAYMENT", "{""ns_trans_id"":""NS9"",""msisdn"":""254799""}")
        Pending("IDFC_PAYMENT", "{""idfc_trans_id"":""UPI1"",""payer_vpa"":""a@b"",""transaction_desc"":""paid"",""txn_status"":""SUCCESS""}")
        Pending("IDFC_PAYMENT", "{""idfc_trans_id"":""UPI9"",""payer_vpa"":""c@d"",""transaction_desc"":""paid"",""txn_status"":""SUCCESS""}")
        Pending("FINJA_PAYMENT", "{""finja_trans_id"":""FJ1"",""transaction_desc"":""paid"",""txn_status"":""SUCCESS""}")
        Pending("FINJA_PAYMENT", "{""finja_trans_id"":""FJ9"",""transaction_desc"":""paid"",""txn_status"":""SUCCESS""}")
        Show()
        ' The msisdn of the matching message is stored as the mobile number, and the status
        ' becomes COMPLETED.
        Assert.Equal("NS1|COMPLETED|254700", Scalar("select string_agg(mpq_ns_id||'|'||mpq_status||'|'||mpq_mobile_no, ',') from mpesa_process_queue"))
        Assert.Equal("UPI1|a@b|UPI1|SUCCESS|paid", Scalar("select string_agg(utd_pos_txnid||'|'||utd_payer_vpa||'|'||utd_idfc_txnid||'|'||utd_txn_status||'|'||utd_txn_desc, ',') from upi_txn_dtl"))
        Assert.Equal("FJ1|SUCCESS|paid", Scalar("select string_agg(ftd_txncode||'|'||ftd_status||'|'||ftd_txn_desc, ',') from finja_txn_dtl"))
        Assert.Equal(0L, Unshown())
    End Sub

    <Fact>
    Public Sub MyGstQueuesOneAlertAndLicenseSyncEmptiesHistoryAndStartsInitializer()
        Reset()
        Exec("insert into med_lic_history default values")
        Pending("MYGST", "{}")
        Pending("LICENSE_SYNC", "{}")
        Show()
        ' MYGST queues one pending alert with an empty RECEIVECUSTOMERGST element as its message.
        Assert.Equal("<RECEIVECUSTOMERGST></RECEIVECUSTOMERGST>|P", Scalar("select string_agg(apn_message||'|'||apn_status, ',') from alert_product_notify"))
        ' LICENSE_SYNC empties the licence history and starts Initializer.exe with a single
        ' comma-joined argument that begins with the product and includes the database name.
        Assert.Equal(0L, Scalar("select count(*) from med_lic_history"))
        WaitFor(Function() Launches().Count = 1)
        Assert.EndsWith("Initializer.exe", Launches()(0)(0))
        Assert.Equal({"RPOS7,.\SOLBENIA,rpos7,wns_local,0,3"}, Launches()(0).Skip(1))
        ' A second MYGST run under product DE must leave an alert row that names the database
        ' rpos7.
        _solbenia_prductName = "DE"
        Try
            Pending("MYGST", "{}")
            Show()
        Finally
            _solbenia_prductName = "RPOS7"
        End Try
        Assert.Equal("rpos7", Scalar("select apn_db_name from alert_product_notify where apn_db_name is not null"))
    End Sub

    <Fact>
    Public Sub VersionUpdateRecordsANewVersionOnce()
        Reset()
        Pending("VERSION_UPDATE", "{}")
        Show()
        Assert.Equal(1L, PatchRows())
        ' Reset seeds version 7.1.0, so 7.2.0 counts as new and is recorded once; the second run
        ' finds it recorded, and once 7.2.0 is the installed version nothing is recorded.
        Assert.Equal("http://localhost:8090/download/RPOS7_7.2.0.exe", Scalar("select gph_downloadlink from solbenia_patch_history"))
        Pending("VERSION_UPDATE", "{}")
        Show()
        Assert.Equal(1L, PatchRows())
        Exec("truncate solbenia_patch_history", "update med_shop_mast set msm_rcver='7.2.0'")
        Pending("VERSION_UPDATE", "{}")
        Show()
        Assert.Equal(0L, Scalar("select count(*) from solbenia_patch_history"))
    End Sub

    <Fact>
    Public Sub RowsAfterANewVersionAreShownInTheSameRun()
        Reset()
        ' The version row comes first, so this checks that the MYGST row after it is still handled
        ' in the same call.
        Pending("VERSION_UPDATE", "{}")
        Pending("MYGST", "{}")
        Show()
        Assert.Equal(1L, PatchRows())
        Assert.Equal(0L, Unshown())
        Assert.Equal(1L, Scalar("select count(*) from alert_product_notify"))
    End Sub

    <Fact>
    Public Sub ARowWithoutOtherDataIsShownAndDoesNotBlockTheRowsAfterIt()
        Reset()
        Pending("NOTE", "{}")
        ' The first row loses its other data (null pnl_others); it must still be marked shown, and
        ' the row after it must still queue its alert.
        Exec("update push_notify_list set pnl_others=null")
        Pending("MYGST", "{}")
        Show()
        Assert.Equal(0L, Unshown())
        Assert.Equal(1L, Scalar("select count(*) from alert_product_notify"))
    End Sub

    <Fact>
    Public Sub TaccStoresTheEmailAndLaunchesTacc()
        Reset()
        Pending("TACC", "{}")
        Show()
        ' The email given by the cloud's alert callback is stored with the auto flag 'Y'; the
        ' second run overwrites the changed row instead of adding one, and each run launches once.
        Assert.Equal("owner@shop42.example|Y", Scalar("select string_agg(tao_email_id||'|'||tao_is_auto, ',') from ta_orderno"))
        WaitFor(Function() Launches().Count = 1)
        Exec("update ta_orderno set tao_email_id='old@shop42.example', tao_is_auto='N'")
        Pending("TACC", "{}")
        Show()
        Assert.Equal("owner@shop42.example|Y", Scalar("select string_agg(tao_email_id||'|'||tao_is_auto, ',') from ta_orderno"))
        WaitFor(Function() Launches().Count = 2)
        Assert.EndsWith("RayMediTACC.exe", Launches()(1)(0))
    End Sub

    <Fact>
    Public Sub GoSecureHqDownloadAndCatalogCallTheirLocalServices()
        Reset()
        Pending("GOSECURE_ACTIVATED", "{}")
        Pending("CS_SYNC", "{}")
        Pending("CP_PRODUCTCATALOG_DOWNLOAD", "{}")
        Show()
        ' The three rows call the three local services in order: a POST with the body
        ' gosecure_activated, then two GETs with an empty body, which leaves each entry ending in
        ' a space.
        Assert.Equal({"POST http://localhost:8778/ gosecure_activated", "GET http://127.0.0.1:6565/NetTrade/req/downloadFiles ",
                      "GET http://127.0.0.1:8482/WebReporter/catalog/masterImport "}, Requests().Select(Function(r) CStr(r("method")) & " " & CStr(r("url")) & " " & CStr(r("body"))))
    End Sub

    <Fact>
    Public Sub ConnectPlusTokenIsRefused()
        Reset()
        ' The licence number holds a non-ASCII letter, and the request body must carry it with the
        ' hyphen dropped and the product appended.
        Exec("update med_shop_mast set msm_rad_lic_no='RAD-Ø042'")
        Pending("CONNECTPLUS_TOKEN", "{}")
        Show()
        ' The cloud refuses connectplusToken, so exactly one request is made, the stored token
        ' stays "old", nothing is launched, and the row is still marked shown.
        Assert.Contains("connectplusToken", CStr(Requests().Single()("body")))
        Assert.Contains("RADØ042RPOS7", CStr(Requests().Single()("body")))
        Assert.Equal("old", Scalar("select msm_api_token from med_shop_mast"))
        Assert.Empty(Launches())
        Assert.Equal(0L, Unshown())
    End Sub

    <Fact>
    Public Sub StoredProcedureGivesBackItsResult()
        Reset()
        Dim result As New Dictionary(Of String, String) From {{"@RESULT", ""}}
        ' The output parameter is read back as text, and the first "##"-separated field of the
        ' result is expected to be "1".
        Db().ExecuteStoredProcedure("SP_ENABLE_ADDON", New Dictionary(Of String, String) From {{"@ADDON_CODE", "706"}, {"@ENABLESTATE", "1"}}, result, 300)
        Assert.Equal("1", Split(result("@RESULT"), "##")(0))
    End Sub

    <Fact>
    Public Sub TextAndHtmlToastsLaunchToastTosWithFourQuotedArguments()
        Reset()
        Dim show As New classShow_Message()
        ' The toast gets title, message, button caption and link as four separate arguments;
        ' spaces and the backslash survive, and the caption is "" when the JSON has no
        ' ButtonCaption.
        show.showalert("Stock \ low at till 1", "Low stock", "{""HyperLink"":""http://shop/a b""}", "text")
        WaitFor(Function() Launches().Count = 1)
        show.showalert("<b>New</b>", "T", "{""ButtonCaption"":""Go"",""HyperLink"":""http://x""}", "html")
        WaitFor(Function() Launches().Count = 2)
        Assert.EndsWith("ToastTOS.exe", Launches()(0)(0))
        Assert.Equal({"Low stock", "Stock \ low at till 1", "", "http://shop/a b"}, Launches()(0).Skip(1))
        Assert.Equal({"T", "<b>New</b>", "Go", "http://x"}, Launches()(1).Skip(1))
    End Sub

    <Fact>
    Public Sub EmptyTextAndOtherContentTypesShowNothing()
        Reset()
        Dim show As New classShow_Message()
        ' Whitespace-only text and the "image" content type start nothing; since nothing can be
        ' polled for, the test waits a fixed second before checking.
        show.showalert(" ", "T", "{}", "text")
        show.showalert("Body", "T", "{}", "image")
        Threading.Thread.Sleep(1000)
        Assert.Empty(Launches())
    End Sub
End Class
