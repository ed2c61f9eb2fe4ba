Public Class CrmDatabaseTests

    <Fact>
    Public Sub SavingAServerAndItsVMAgainUpdatesTheSameRows()
        Dim MyServer As New Esxi_Server With {.uuid = Guid.NewGuid.ToString, .Name = "host-test", .AccountID = "a0000000-0000-4000-8000-000000000001"}
        Dim MyVM As New Esxi_VM With {.Name = "vm-test", .powerstate = "poweredOn"}
        Assert.True(InsertOrUpdateEsxiServer(MyServer))
        MyVM.ServerID = MyServer.id
        Assert.True(InsertOrUpdateEsxiVM(MyVM))

        Dim ServerAgain As New Esxi_Server With {.uuid = MyServer.uuid, .Name = "host-renamed", .AccountID = MyServer.AccountID}
        Assert.True(InsertOrUpdateEsxiServer(ServerAgain))
        Dim VMAgain As New Esxi_VM With {.Name = "vm-test", .ServerID = ServerAgain.id, .powerstate = "poweredOff"}
        Assert.True(InsertOrUpdateEsxiVM(VMAgain))

        Assert.Equal(MyServer.id, ServerAgain.id)
        Assert.Equal(MyVM.id, VMAgain.id)
        Dim Rows = RESTBigGet("SELECT `gr_esx_server`.`name`, `gr_esx_vm`.`pwr` FROM `sugarcrm`.`gr_esx_server` " &
                              "JOIN `sugarcrm`.`gr_esx_vm_gr_esx_server_c` ON (`gr_esx_vm_gr_esx_servergr_esx_server_ida` = `gr_esx_server`.`id`) " &
                              "JOIN `sugarcrm`.`gr_esx_vm` ON (`gr_esx_vm`.`id` = `gr_esx_vm_gr_esx_servergr_esx_vm_idb`) " &
                              "WHERE `gr_esx_server`.`uuid` = '" & MyServer.uuid & "'").Rows
        Assert.Equal(1, Rows.Count)
        Assert.Equal("host-renamed", Rows(0)("name"))
        Assert.Equal("poweredOff", Rows(0)("pwr"))
    End Sub
End Class
