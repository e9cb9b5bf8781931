''' <summary>
''' Checks which employees manipulateMsg gives a queued notification to, judged by its routing key,
''' against the shop that Reset seeds: admin (1, Manager), and user1 (2) and user (3), both in role
''' "Cashier 2".
''' </summary>
Public Class DistributionTests
    ''' <summary>The employees that manipulateMsg gives a new message on this key to.</summary>
    Private Shared Function Recipients(key As String) As String
        Reset()
        Exec("insert into push_notify_list (pnl_type,pnl_routing_key,pnl_manipulate_state) values ('NOTE','" & key & "','N')")
        MessageListener.manipulateMsg()
        Assert.Equal("Y", Scalar("select pnl_manipulate_state from push_notify_list"))
        ' The ids come back ascending and comma-joined, so "1,2,3" means every seeded employee and
        ' "" means none.
        Return String.Join(",", Db().GetDataTable("select pnlu_userid from push_notify_list_userwise order by pnlu_userid", Nothing).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub RoleUserAndOtherKeysReachTheirEmployees()
        Assert.Equal("1", Recipients("/customers/42/roles/Manager"))
        Assert.Equal("3", Recipients("/customers/42/users/user"))
        Assert.Equal("1,2,3", Recipients("/customers/42"))
    End Sub

    <Fact>
    Public Sub BareRoleKeyAndNamesWithDigitsOrSpacesReachExactlyTheirEmployees()
        Assert.Equal("1", Recipients("/roles/Manager"))
        Assert.Equal("2,3", Recipients("/customers/42/roles/Cashier 2"))
        ' "user1" must not also reach "user", and "user" must not reach "user1", so user names are
        ' matched whole and not by prefix.
        Assert.Equal("2", Recipients("/customers/42/users/user1"))
    End Sub
End Class
