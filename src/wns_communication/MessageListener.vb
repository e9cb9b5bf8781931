' Connects to a RabbitMQ broker chosen from a locally stored server setting, declares a durable
' per-customer queue and binds it to the "direct_logs" direct exchange under every routing key in
' modVariables._RoutingKeys. Each received JSON notification is stored once in PUSH_NOTIFY_LIST,
' then fanned out into PUSH_NOTIFY_LIST_USERWISE rows per recipient employee. generateRoutingKeys
' must run before Start because it sets _custId, which names the queue, and fills the key list.
' The shared connection and channel are used by publishMessage and Stop. A failed Start or a
' shutdown from the broker or network goes to serverDown, which waits and calls Start again.
Imports System.Text
Imports log4net
Imports RabbitMQ.Client
Imports RabbitMQ.Client.Events

Namespace wns_communication
Public NotInheritable Class MessageListener
    ''' <summary>
    ''' All members are Shared, and the private constructor stops anyone from creating an instance.
    ''' </summary>
    Private Sub New()
    End Sub
    Const live_serverName = "wns-live.vendor.example"
    Const live_serverPassword = "<LIVE_SERVER_PASSWORD>"
    Const qa_serverName = "wns-qa.vendor.example"
    Const qa_serverPassword = "<QA_SERVER_PASSWORD>"
    Private Shared _connection As IConnection
    Private Shared _channel As IModel
    ''' <summary>
    ''' Set by generateRoutingKeys from the default shop row. It stays "" when there is no such row,
    ''' which gives the queue name "_Queue".
    ''' </summary>
    Public Shared _custId As String = ""
    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Shared Sub Start()

        Try


            Dim _serverName As String = String.Empty
            Dim _serverPassword As String = String.Empty

            ' The live broker is chosen only when the stored server value contains the central
            ' host name, ignoring case. Any other value selects QA.
            If common_connection.getLocalData("GFTSERVER", "LOCAL").ToLower().Contains("central.vendor.example") Then
                _serverName = live_serverName
                _serverPassword = live_serverPassword
                log.Info("Environment : live")
            Else
                _serverName = qa_serverName
                _serverPassword = qa_serverPassword
                log.Info("Environment : qa")
            End If


            log.Info("Factory connection creation started")
            Dim factory = New ConnectionFactory() With {
               .UserName = "client",
               .Password = _serverPassword,
               .HostName = _serverName,
               .Port = 5672,
                .VirtualHost = "/"
               }
            ' If the broker cannot be reached this throws, and the catch below passes control to
            ' serverDown.
            _connection = factory.CreateConnection()
            log.Info("Factory connection creation completed")
            'for sending message channel
            _channel = _connection.CreateModel()
            _channel.ExchangeDeclare("direct_logs", "direct")

            'For receiving message: create queue and bind with rounting key to recieve message
            Dim _queueName As String = _custId & "_Queue"
            ' The arguments are durable True, exclusive False and autoDelete False, so the queue
            ' outlives broker restarts and client disconnects, and messages routed while offline
            ' wait in it.
            Dim queueNameFromServer As String = _channel.QueueDeclare(_queueName, True, False, False).QueueName
            log.Info("Binding Queue started")
            ' Binding the same key twice has no further effect in RabbitMQ, so repeated list
            ' entries do no harm here.
            For Each key As String In modVariables._RoutingKeys
                log.Info(key)
                _channel.QueueBind(queueNameFromServer, "direct_logs", key)
            Next


            Dim consumer = New EventingBasicConsumer(_channel)
            AddHandler consumer.Received, AddressOf ConsumerOnReceived
            ' A broker or network drop raises Shutdown, which starts the reconnect loop. A close
            ' that this application makes, as in Stop, does not.
            AddHandler consumer.Shutdown, Sub(sender2, e2) If e2.Initiator <> ShutdownInitiator.Application Then serverDown()


            ' Auto-acknowledge is on, so the broker counts a message as handled on delivery. A
            ' message that fails in ConsumerOnReceived is logged and is not delivered again.
            _channel.BasicConsume(queueNameFromServer, True, consumer)

        Catch ex As Exception
            log.Error(ex.Message)
            serverDown()

        End Try

    End Sub

    ''' <summary>
    ''' The message reaches only queues bound to "direct_logs" with exactly this routing key, for
    ''' example "/customers/42/users/jdoe".
    ''' </summary>
    Public Shared Function publishMessage(message As String, routingkey As String) As Boolean
        Try
            Dim body = Encoding.UTF8.GetBytes(message)
            ' Publishes on the shared channel, so Start must have succeeded first. A missing or
            ' closed channel only logs the error and gives False.
            _channel.BasicPublish("direct_logs", routingkey, Nothing, body)
            Return True


        Catch ex As Exception
            log.Error(ex.Message)

        End Try
    End Function

    Public Shared Sub [Stop]()
        Try
            ' If closing the channel fails, for example because it was never opened, the error is
            ' logged and the connection is still closed.
            _channel.Close(Constants.ReplySuccess, "Goodbye")
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
        Try
            _connection.Close()
        Catch ex As Exception
            log.Error(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Stops the current connection, then waits before retrying. While offline, it checks every 10
    ''' seconds until a connection returns. If the machine is already online, it waits 100 seconds
    ''' (100000 ms) instead. It blocks the calling thread throughout. If Start fails again, its
    ''' catch calls serverDown again, so each failed retry runs inside the previous call.
    ''' </summary>
    Private Shared Sub serverDown()
        Try
            [Stop]()

            'waiting for internet connection
            If IsInternetOn() = False Then

                While Not IsInternetOn()
                    Threading.Thread.Sleep(10000)


                End While
            Else
                Threading.Thread.Sleep(100000)
            End If
            Start()
            ' This runs only after Start returns, whether or not that call connected.
            log.Info("Due to internet or server down, RMQ channel has been preparing for restarting")
        Catch ex As Exception
            log.Error(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' The body is decoded as UTF-8, and errors are logged here so they do not escape into the
    ''' consumer's event handler.
    ''' </summary>
    Private Shared Sub ConsumerOnReceived(sender As Object, ea As BasicDeliverEventArgs)
        Dim body As Byte() = ea.Body.ToArray()
        Dim routingKey As String = ea.RoutingKey
        Dim message As String = Encoding.UTF8.GetString(body)

        Try
            log.Info(message)
            log.Info(routingKey)
            insert_received_msg(message, routingKey)
        Catch ex As Exception
            log.Error(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Declared with no return type, so it returns Object and gives back Nothing. Its result is the
    ''' keys it adds to _RoutingKeys and the value it sets in _custId. For customer 42 and product
    ''' XY, the first keys are "/all", "/customers/42", "/customers/42/devices/&lt;fwid&gt;",
    ''' "/customers/42/products/XY" and "/products/XY". These are followed by keys for order number,
    ''' vertical, role, user and till. Any exception is logged, and the keys added before it are
    ''' kept.
    ''' </summary>
    Public Shared Function generateRoutingKeys()
        Dim mtmTable As New DataTable
        Dim rrmTable As New DataTable
        Dim remTable As New DataTable
        Dim mlsTable As New DataTable
        Dim localDtTbl As New DataTable
        Dim _fwid As String = ""
        Dim _ntsftvadhid As String = ""
        Dim _appProductCode As String = _solbenia_prductName

        Try

            common_connection.initializeConnectionObject(_solbenia_prductName)
            Dim localCon As New classConnection(common_connection.getLocalData("DBName", "LOCAL"))
            localDtTbl = localCon.GetDataTable("select msm_customerid,MSM_FWID,MSM_RAD_LIC_NO from med_shop_mast where msm_default=1", Nothing)

            ' Only the first default shop row is used. With no row, _custId and _fwid stay "",
            ' giving keys such as "/customers/" and "/customers//devices/".
            If localDtTbl.Rows.Count <> 0 Then
                _custId = localDtTbl.Rows(0)("msm_customerid").ToString
                ' MSM_FWID is stored encoded and is decoded with ModEncrypt.fndecript before it is
                ' used in the device key.
                _fwid = ModEncrypt.fndecript(localDtTbl.Rows(0)("MSM_FWID").ToString, "<ENCRYPTION_KEY>")

            End If
            _RoutingKeys.Add("/all")
            _RoutingKeys.Add("/customers/" & _custId)
            _RoutingKeys.Add("/customers/" & _custId & "/devices/" & _fwid)
            _RoutingKeys.Add("/customers/" & _custId & "/products/" & _appProductCode)
            _RoutingKeys.Add("/products/" & _appProductCode)

            'If the NTPATH value exists under Software\Evvevo then we can assume NT is installed
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim strImagePath As String
            ' If the registry key is missing, strImagePath stays Nothing. VB compares Nothing
            ' equal to "", so that case takes the "NT is not available" branch.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If regKey IsNot Nothing Then
                strImagePath = regKey.GetValue("NTPATH")
            End If
            If strImagePath <> "" Then
                'If we are using database NT, we can add the orderNumber in the routingKey by checking value in NT_VER_UPDATE table in NT Db: same code in nettrade 
                If Not IsNothing(localCon.GetDataTable("SELECT * FROM SYS.DATABASES WHERE NAME LIKE '%NETTRADE%'", Nothing)) Then
                    If localCon.GetValueFromTbl("SELECT COUNT(UID) AS ID FROM SYSOBJECTS WHERE TYPE = 'U' AND NAME ='NT_VER_UPDATE'", True, Nothing, 30) > 0 Then
                        localDtTbl = localCon.GetDataTable("select MSM_RAD_LIC_NO from nettrade..med_shop_mast where msm_default=1", Nothing)
                        If localDtTbl.Rows.Count <> 0 Then
                            _ntsftvadhid = localDtTbl.Rows(0)("MSM_RAD_LIC_NO").ToString
                        End If
                        ' This key is added even when no default row was found, in which case it
                        ' is "/order_number/".
                        _RoutingKeys.Add("/order_number/" & _ntsftvadhid)
                    Else
                        log.Info("NT_VER_UPDATE table not available")
                    End If
                Else
                    log.Info("NT database not available")
                End If
            Else
                log.Info("NT is not available : In registry, path is not there")
            End If


            mtmTable = localCon.GetDataTable("SELECT MTM_TYPE_CODE FROM MED_TYPE_MASTER WHERE MTM_TYPE_ACTIVE='Y'", Nothing)
            If mtmTable.Rows.Count <> 0 Then
                For i As Integer = 0 To mtmTable.Rows.Count - 1
                    ' Adds one key per active type code. Type codes 01 and 02 give
                    ' "/product/XY/vertical/01" and "/product/XY/vertical/02".
                    _RoutingKeys.Add("/product/" & _appProductCode & "/vertical/" & mtmTable.Rows(i)("MTM_TYPE_CODE"))

                Next

            End If
            rrmTable = localCon.GetDataTable("SELECT RRM_ROLE_NAME FROM RSM_ROLE_MASTER", Nothing)
            If rrmTable.Rows.Count <> 0 Then
                For i As Integer = 0 To rrmTable.Rows.Count - 1
                    ' Each role gets a global key and a customer-scoped key. manipulateMsg later
                    ' takes the role name back out of either form.
                    _RoutingKeys.Add("/roles/" & rrmTable.Rows(i)("RRM_Role_Name"))
                    _RoutingKeys.Add("/customers/" & _custId & "/roles/" & rrmTable.Rows(i)("RRM_Role_Name"))
                Next

            End If

            remTable = localCon.GetDataTable("SELECT REM_EMP_USERID FROM RSM_EMPLOYEE_MASTER	WHERE REM_ACTIVE='A'", Nothing)
            If remTable.Rows.Count <> 0 Then
                For i As Integer = 0 To remTable.Rows.Count - 1
                    _RoutingKeys.Add("/customers/" & _custId & "/users/" & remTable.Rows(i)("REM_EMP_USERID"))

                Next

            End If
            ' The till key is skipped for the "DE" product, ignoring case, and uses only the first
            ' MED_LOCAL_SYSTEM row.
            If _solbenia_prductName.ToUpper <> "DE" Then
                mlsTable = localCon.GetDataTable("SELECT MLS_CTR_CODE FROM MED_LOCAL_SYSTEM", Nothing)
                If mlsTable.Rows.Count <> 0 Then
                    _RoutingKeys.Add("/customers/" & _custId & "/tillName/" & mlsTable.Rows(0)("mls_ctr_code").ToString)
                End If
            End If



        Catch ex As Exception
            log.Error(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal, turning O'Brien into
    ''' O''Brien. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses the notification JSON and stores it only if its notification_id is not already in
    ''' PUSH_NOTIFY_LIST, then distributes pending rows to users. A redelivered notification is
    ''' therefore not stored twice. The display step runs whether or not a row was inserted. A parse
    ''' or database error is logged, and the rest is skipped.
    ''' </summary>
    Private Shared Sub insert_received_msg(_msg As String, _rkey As String)
        Dim insert_pnl_QRY As String = ""
        Dim localCon As classConnection
        Try

            common_connection.initializeConnectionObject(_solbenia_prductName)
            localCon = New classConnection(common_connection.getLocalData("DBName", "LOCAL"))
            Dim j As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(_msg)
            Dim _type As String = CType(j("type"), String)
            Dim _title As String = CType(j("title"), String)
            Dim _body As String = CType(j("body"), String)
            Dim _content_type As String = CType(j("content_type"), String)
            Dim _notification_id As Long = CType(j("notification_id"), Long)
            Dim _other_data_class As Newtonsoft.Json.Linq.JObject = DirectCast(j("other_data"), Newtonsoft.Json.Linq.JObject)
            Dim _isMandatory As String

            Try


                ' Only a "false" value, in any case, gives "N". A missing show_msg makes
                ' j("show_msg") Nothing, so ToString throws and the catch picks "Y".
                _isMandatory = If(j("show_msg").ToString.ToLower = "false", "N", "Y")
            Catch ex As Exception
                _isMandatory = "Y" ' default value
            End Try
            log.Info("_isMandatoy " & _isMandatory)

            If localCon.GetValueFromTbl("Select count(*) from PUSH_NOTIFY_LIST where PNL_serial =" & _notification_id, True, Nothing, 30) = 0 Then

                insert_pnl_QRY = "insert into PUSH_NOTIFY_LIST (pnl_type,pnl_title,pnl_message,pnl_content_type,pnl_routing_key,PNL_MANIPULATE_STATE,PNL_serial,PNL_OTHERS,pnl_isMandatory) values('" & SqlText(_type) & "','" & SqlText(_title) & "','" & SqlText(_body) & "','" & SqlText(_content_type) & "','" & SqlText(_rkey) & "','N','" & _notification_id & "','" & SqlText(_other_data_class.ToString()) & "','" & _isMandatory & "')"

                localCon.ExecuteQry(insert_pnl_QRY, True, Nothing, 30000)

                ' This processes every row still marked 'N', not only the one just inserted.
                manipulateMsg()
            End If

            Dim _showMsg As New classShow_Message()
            _showMsg.main()

        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each unprocessed notification, finds the recipient employees from its routing key, adds
    ''' a per-user row for each one, and then marks the notification 'Y'. A notification is marked
    ''' even when no recipient is found. The catch is outside the loop, so an error ends the pass,
    ''' and that row and later ones stay 'N' for the next call.
    ''' </summary>
    Public Shared Sub manipulateMsg()
        Dim notifyTable As New DataTable
        Try
            Dim update_QRY As String
            common_connection.initializeConnectionObject(_solbenia_prductName)
            Dim localCon As New classConnection(common_connection.getLocalData("DBName", "LOCAL"))

            notifyTable = localCon.GetDataTable("select * from push_notify_list where pnl_manipulate_state='N'", Nothing)

            For i As Integer = 0 To notifyTable.Rows.Count - 1
                Dim _routerkey As String = notifyTable.Rows(i)("PNL_ROUTING_KEY")

                If _routerkey.Contains("/roles/") Then
                    Dim rolename As String
                    ' Split keeps the captured group, so "/customers/42/roles/Manager" and
                    ' "/roles/Manager" give "", "Manager", "". Each non-blank piece is used as a
                    ' name, so a key that does not match the pattern is looked up as a whole string.
                    Dim spliter = "(?:\/customers\/[0-9]+)?\/roles\/(.+)"
                    Dim str As String() = System.Text.RegularExpressions.Regex.Split(_routerkey, spliter)

                    For Each s As String In str
                        If s.Trim <> "" Then
                            rolename = s
                            Dim userTable As New DataTable
                            userTable = localCon.GetDataTable("select rem_emp_id from rsm_employee_master where rem_role_id in(select rrm_role_id from rsm_role_master  where rrm_role_name ='" & SqlText(rolename) & "')", Nothing)
                            For k As Integer = 0 To userTable.Rows.Count - 1
                                insert_user_message(userTable.Rows(k)("rem_emp_id"), notifyTable.Rows(i)("PNL_ID"), localCon)
                            Next

                        End If
                    Next
                End If
                If _routerkey.Contains("/users/") Then
                    Dim username As String
                    ' The user pattern requires the customer prefix. "/customers/42/users/jdoe"
                    ' splits into "", "jdoe" and "", and only the first employee with that user id
                    ' receives the message.
                    Dim spliter = "\/customers\/[0-9]+\/users\/(.+)"
                    Dim str As String() = System.Text.RegularExpressions.Regex.Split(_routerkey, spliter)

                    For Each s As String In str
                        If s.Trim <> "" Then
                            username = s
                            Dim userTable As New DataTable
                            userTable = localCon.GetDataTable("select rem_emp_id from rsm_employee_master where REM_EMP_USERID='" & SqlText(username) & "'", Nothing)
                            If userTable.Rows.Count <> 0 Then
                                insert_user_message(userTable.Rows(0)("rem_emp_id"), notifyTable.Rows(i)("PNL_ID"), localCon)
                            End If

                        End If
                    Next
                End If
                ' Keys with neither part, such as "/all" or "/products/XY", go to every row of
                ' rsm_employee_master, with no active filter.
                If Not (_routerkey.Contains("/users/") Or _routerkey.Contains("/roles/")) Then
                    Dim userTable As New DataTable
                    userTable = localCon.GetDataTable("select rem_emp_id from rsm_employee_master", Nothing)
                    For k As Integer = 0 To userTable.Rows.Count - 1
                        insert_user_message(userTable.Rows(k)("rem_emp_id"), notifyTable.Rows(i)("PNL_ID"), localCon)
                    Next
                End If

                update_QRY = "update PUSH_NOTIFY_LIST set PNL_MANIPULATE_STATE='Y' where PNL_ID='" & notifyTable.Rows(i)("PNL_ID") & "'"
                localCon.ExecuteQry(update_QRY, True, Nothing, 30000)

            Next


        Catch ex As Exception
            log.Error(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Adds one unshown ('N') entry for one employee and notification. Errors are logged per call,
    ''' so one failed insert does not stop the others.
    ''' </summary>
    Private Shared Sub insert_user_message(_empid As Integer, _msg_id As Integer, conobj As classConnection)
        Try
            conobj.ExecuteQry("insert into PUSH_NOTIFY_LIST_USERWISE (PNLU_USERID,PNLU_PNL_ID,PNLU_SHOWN_STS) VALUES (" & _empid & ",'" & _msg_id & "','N')", True, Nothing, 30000)
        Catch ex As Exception
            log.Error(ex.Message)
        End Try
    End Sub
End Class

End Namespace
