''' <summary>
''' Checks the routing keys that generateRoutingKeys builds from the seeded shop 42: the device and
''' product come from its encrypted columns, vertical 3 comes from the type marked 'Y', and roles,
''' users and the till come from the employee and login rows.
''' </summary>
Public Class RoutingKeyTests
    <Fact>
    Public Sub KeysCoverCustomerDeviceProductVerticalRolesUsersAndTill()
        Reset()
        ' _RoutingKeys is shared module state, so it is emptied first and then holds only this
        ' call's keys.
        _RoutingKeys.Clear()
        MessageListener.generateRoutingKeys()
        ' The order is compared too, and "Cashier 2" appears once per key form even though two
        ' employees have that role.
        Assert.Equal({"/all", "/customers/42", "/customers/42/devices/FW-7", "/customers/42/products/RPOS7", "/products/RPOS7",
                      "/product/RPOS7/vertical/3", "/roles/Manager", "/customers/42/roles/Manager", "/roles/Cashier 2", "/customers/42/roles/Cashier 2",
                      "/customers/42/users/admin", "/customers/42/users/user1", "/customers/42/users/user", "/customers/42/tillName/TILL1"}, _RoutingKeys)
    End Sub

    <Fact>
    Public Sub ProductDeHasNoTillKey()
        Reset()
        _RoutingKeys.Clear()
        _solbenia_prductName = "DE"
        Try
            MessageListener.generateRoutingKeys()
        Finally
            ' The product name is restored in Finally, so later tests see RPOS7 even when this
            ' call throws.
            _solbenia_prductName = "RPOS7"
        End Try
        Assert.Contains("/products/DE", _RoutingKeys)
        Assert.DoesNotContain(_RoutingKeys, Function(k) k.Contains("/tillName/"))
    End Sub

    <Fact>
    Public Sub OrderNumberKeyWhenNetTradeIsInstalled()
        Reset()
        Exec("create schema nettrade", "create table nettrade.med_shop_mast (msm_rad_lic_no varchar(50), msm_default int)",
             "insert into nettrade.med_shop_mast values ('NT-9',1)", "create table nettrade.nt_ver_update ()")
        ' The NTPATH registry value and the nettrade schema, whose default shop row holds NT-9,
        ' give the order number key; both are removed in Finally.
        Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        key.SetValue("NTPATH", "/opt/nettrade")
        _RoutingKeys.Clear()
        Try
            MessageListener.generateRoutingKeys()
        Finally
            key.DeleteValue("NTPATH")
            Exec("drop schema nettrade cascade")
        End Try
        Assert.Contains("/order_number/NT-9", _RoutingKeys)
    End Sub
End Class
