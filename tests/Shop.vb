Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports RabbitMQ.Client

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The shop as the tests find it: its database through the program's own classConnection, the
''' broker, and what the stand-ins record. services.sh must have run.
''' </summary>
Module Shop
    Public Const WnsPath As String = "/var/lib/wns/"

    Public Function Db() As classConnection
        initializeConnectionObject("RPOS7")
        Return New classConnection("rpos7")
    End Function

    Public Sub Exec(ParamArray statements As String())
        For Each statement In statements
            Db().ExecuteQry(statement, True, Nothing, 30)
        Next
    End Sub

    Public Function Scalar(sql As String) As Object
        Return Db().GetValueFromTbl(sql, True, Nothing, 30)
    End Function

    ''' <summary>A value encrypted the way ModEncrypt.fndecript reads it.</summary>
    Public Function Encrypt(value As String, key As String) As String
        Using des As New TripleDESCryptoServiceProvider With {.Mode = CipherMode.ECB, .Padding = PaddingMode.PKCS7}
            des.Key = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
            Dim data = Encoding.UTF8.GetBytes(value)
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    ''' <summary>
    ''' Empties every table and seeds shop 42: employees admin (1, Manager, logged in on TILL1),
    ''' user1 (2) and user (3), both "Cashier 2".
    ''' </summary>
    Public Sub Reset()
        _solbenia_prductName = "RPOS7"
        initApplicationPrep("RPOS7")
        Exec("truncate med_shop_mast, med_type_master, rsm_role_master, rsm_employee_master, med_local_system, current_user_login_info, push_notify_list, push_notify_list_userwise, med_lic_history, solbenia_patch_history, ta_orderno, mpesa_process_queue, upi_txn_dtl, finja_txn_dtl, alert_product_notify restart identity",
             "insert into med_shop_mast values ('42','" & Encrypt("FW-7", "<ENCRYPTION_KEY>") & "','RAD-0042','" & Encrypt("RPOS7", "DECRYPTION_KEY_PLACEHOLDER") & "',1,'7.1.0','old')",
             "insert into med_type_master values (3,'Y'),(5,'N')",
             "insert into rsm_role_master values (1,'Manager'),(2,'Cashier 2')",
             "insert into rsm_employee_master values (1,'admin','A',1,'Y'),(2,'user1','A',2,'Y'),(3,'user','A',2,'Y')",
             "insert into med_local_system values ('TILL1')",
             "insert into current_user_login_info values (1,'TILL1')")
        File.Delete(WnsPath & "launched.log")
        File.Delete(WnsPath & "requests.log")
    End Sub

    ''' <summary>Queues a notification for the logged-in user, as manipulateMsg leaves it.</summary>
    Public Sub Pending(type As String, others As String, Optional contentType As String = "none", Optional mandatory As String = "Y")
        Exec("insert into push_notify_list (pnl_type,pnl_title,pnl_message,pnl_content_type,pnl_routing_key,pnl_manipulate_state,pnl_others,pnl_ismandatory) values ('" & type & "','Title','Body','" & contentType & "','/all','Y','" & others.Replace("'", "''") & "','" & mandatory & "')",
             "insert into push_notify_list_userwise (pnlu_userid,pnlu_pnl_id,pnlu_shown_sts) select 1,max(pnl_id),'N' from push_notify_list")
    End Sub

    Public Function Unshown() As Long
        Return Scalar("select count(*) from push_notify_list_userwise where pnlu_shown_sts='N'")
    End Function

    ''' <summary>What the launched-program stand-in recorded: path, then arguments, one array a start.</summary>
    Public Function Launches() As List(Of String())
        Dim result As New List(Of String())
        If Not File.Exists(WnsPath & "launched.log") Then Return result
        Dim current As New List(Of String)
        For Each line In File.ReadAllLines(WnsPath & "launched.log")
            If line = "--" Then
                result.Add(current.ToArray())
                current.Clear()
            Else
                current.Add(line)
            End If
        Next
        Return result
    End Function

    ''' <summary>The requests that the cloud and local-services stand-in recorded.</summary>
    Public Function Requests() As List(Of JObject)
        If Not File.Exists(WnsPath & "requests.log") Then Return New List(Of JObject)
        Return File.ReadAllLines(WnsPath & "requests.log").Select(Function(l) JObject.Parse(l)).ToList()
    End Function

    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(10)
        While Not condition() AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub

    ''' <summary>A channel on the QA broker, as another program of the vendor would open it.</summary>
    Public Function Broker() As IModel
        Dim factory As New ConnectionFactory With {.HostName = "wns-qa.vendor.example", .UserName = "client", .Password = "<QA_SERVER_PASSWORD>"}
        Return factory.CreateConnection().CreateModel()
    End Function
End Module
