''' <summary>
''' Drives the main form against the CRM database that modREST opens and checks what each send
''' leaves in its tables. HostWithNewUuid gives each test a fresh host uuid, so SavedRows, which
''' looks rows up by that uuid, counts only what that test saved. PressKey delivers keys as window
''' messages instead of calling handlers. The update tests change a version row or the UpdateUrl
''' setting, run the program in a separate mono process whose HOME is a new temp folder, wait for
''' the installer's log under it, and restore the setting in Finally.
''' </summary>
Public Class CrmDatabaseTests

    ' Hands the control the key-down message the keyboard sends, as a user's key press does.
    Private Sub PressKey(MyControl As Control, MyKey As Keys)
        ' &H100 is WM_KEYDOWN, with the key code in wParam and zero in lParam; WndProc is
        ' protected, so it is found and invoked through reflection.
        Dim m As Message = Message.Create(MyControl.Handle, &H100, New IntPtr(MyKey), IntPtr.Zero)
        GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(MyControl, {m})
    End Sub

    ' The server row of the host with this uuid, and its account relations, then its VM, datastore and sensor
    ' relations as "rows/distinct rows related".
    Private Function SavedRows(sUuid As String) As Object()
        ' Each relation column is COUNT/COUNT DISTINCT, so "4/4" means four link rows to four
        ' different VMs, and linking one VM twice would show "5/4"; the second column counts every
        ' server row with the uuid, so a duplicate server shows "2".
        Dim Rows = RESTBigGet("SELECT `s`.`id`, (SELECT COUNT(*) FROM `sugarcrm`.`gr_esx_server` WHERE `uuid` = `s`.`uuid`)" &
            ", (SELECT COUNT(*) FROM `sugarcrm`.`gr_esx_server_accounts_c` WHERE `gr_esx_server_accountsgr_esx_server_idb` = `s`.`id` AND `gr_esx_server_accountsaccounts_ida` = 'a0000000-0000-4000-8000-000000000001')" &
            ", (SELECT CONCAT(COUNT(*), '/', COUNT(DISTINCT `gr_esx_vm_gr_esx_servergr_esx_vm_idb`)) FROM `sugarcrm`.`gr_esx_vm_gr_esx_server_c` WHERE `gr_esx_vm_gr_esx_servergr_esx_server_ida` = `s`.`id`)" &
            ", (SELECT CONCAT(COUNT(*), '/', COUNT(DISTINCT `gr_esx_datastore_gr_esx_servergr_esx_datastore_idb`)) FROM `sugarcrm`.`gr_esx_datastore_gr_esx_server_c` WHERE `gr_esx_datastore_gr_esx_servergr_esx_server_ida` = `s`.`id`)" &
            ", (SELECT CONCAT(COUNT(*), '/', COUNT(DISTINCT `gr_esx_sensors_gr_esx_servergr_esx_sensors_idb`)) FROM `sugarcrm`.`gr_esx_sensors_gr_esx_server_c` WHERE `gr_esx_sensors_gr_esx_servergr_esx_server_ida` = `s`.`id`)" &
            " FROM `sugarcrm`.`gr_esx_server` AS `s` WHERE `s`.`uuid` = '" & sUuid & "'").Rows
        ' No matching server gives an empty array, which Assert.Empty accepts; otherwise every
        ' value becomes a string so a whole row compares against a string array.
        Return If(Rows.Count = 0, {}, Rows(0).ItemArray.Select(Function(o) CObj(o.ToString)).ToArray())
    End Function

    ' A host of the test inventory under a uuid of its own, so its rows are this test's alone.
    Private Function HostWithNewUuid(ByRef sUuid As String) As frmMain
        Dim sNew As String = Guid.NewGuid.ToString
        sUuid = sNew
        ' Only the uuid in the inventory is swapped for the new GUID, so the rest of the host is
        ' the same in every test.
        Return ConnectedForm(sInventoryEdit:=Function(sXml) sXml.Replace("4c4c4544-0042-3510-8052-b4c04f4d3132", sNew))
    End Function

    <Fact>
    Public Sub SearchWordsListTheMatchingCustomerAndEnterConnectsToIt()
        ' Of the two searches only "north nina" lists a customer; Down moves focus into the list,
        ' and Enter on the chosen row fills the connection fields and connects, ending on "Done"
        ' with the host name loaded.
        Using f As frmMain = ConnectedForm("wrong")
            f.txtCustomer.Text = "north carl"
            PressKey(f.txtCustomer.TextBox, Keys.Enter)
            Assert.Equal(0, f.lstSearch.Items.Count)
            f.txtCustomer.Text = "north nina"
            PressKey(f.txtCustomer.TextBox, Keys.Enter)
            Assert.Equal({"Northwind Clinic"}, f.lstSearch.Items.Cast(Of ListViewItem).Select(Function(itm) itm.Text))
            PressKey(f.txtCustomer.TextBox, Keys.Down)
            Assert.True(f.lstSearch.Focused)
            f.lstSearch.Items(0).Selected = True
            PressKey(f.lstSearch, Keys.Enter)
            Assert.Equal({"127.0.0.1", "root", "StandIn#1", "a0000000-0000-4000-8000-000000000001", "Northwind Clinic"},
                         {f.cboIP.Text, f.txtUserName.Text, f.txtPassword.Text, f.txtAccountID.Text, f.txtAccountName.Text})
            Assert.Equal("Done", f.lblStatus.Text)
            Assert.Equal("standin-host.local", f.txtHostName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendNeedsTheAccountThenSavesEveryRowAndASecondSendUpdatesThem()
        Dim sUuid As String = ""
        Using f As frmMain = HostWithNewUuid(sUuid)
            ' An empty account ID stops cmdSendToServer_Click before SendToServer runs, so no
            ' server row exists yet.
            f.txtAccountID.Text = ""
            f.cmdSendToServer.PerformClick()
            Assert.Equal("Account ID is blank", f.lblStatus.Text)
            Assert.Empty(SavedRows(sUuid))
            f.txtAccountID.Text = "a0000000-0000-4000-8000-000000000001"
            ' The same counts after the second send show it updates the server, its account link
            ' and the VM, datastore and sensor links instead of adding rows; "No Updates" is the
            ' last status when no newer version is found.
            For Each iSend In {1, 2}
                f.cmdSendToServer.PerformClick()
                Assert.Equal("No Updates", f.lblStatus.Text)
                Assert.Equal({f.txtServerID.Text, "1", "1", "4/4", "2/2", "5/5"}, SavedRows(sUuid))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SendTakesOverTheServerRowSavedEarlierWithoutAnAccount()
        Dim sUuid As String = ""
        Using f As frmMain = HostWithNewUuid(sUuid)
            ' Saving without an account returns False; the later send must still end with a single
            ' server row for this uuid.
            Assert.False(InsertOrUpdateEsxiServer(New Esxi_Server With {.uuid = sUuid, .Name = f.txtHostName.Text}))
            f.txtAccountID.Text = "a0000000-0000-4000-8000-000000000001"
            f.cmdSendToServer.PerformClick()
            Assert.Equal({f.txtServerID.Text, "1", "1", "4/4", "2/2", "5/5"}, SavedRows(sUuid))
        End Using
    End Sub

    ' Pumps the window's messages, as the running program does, until bDone holds or ten seconds have passed.
    Private Function WaitFor(bDone As Func(Of Boolean)) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Each pass runs pending messages so the form's timers fire; the condition is checked once
        ' more on return, so one met at the deadline still passes.
        Do Until bDone() OrElse sw.ElapsedMilliseconds > 10000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return bDone()
    End Function

    <Fact>
    Public Sub NewerVersionListedShowsTheCountdownAndAnAutoStartFetchesAndStartsTheUpdate()
        Dim Row As DataRow = RESTBigGet("SELECT `id`, `major`, `file_to_download` FROM `sugarcrm`.`gr_addon_versions` WHERE `name` = 'QuanoVo'").Rows(0)
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sHome As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        Dim sUuid As String = ""
        Try
            ' Raising major by one makes the listed version newer than the running one, and the
            ' file URL points the download at a local installer.
            RESTUpdate("gr_addon_versions", Row("id"), New Specialized.NameValueCollection From {
                       {"major", Row("major") + 1}, {"file_to_download", "file://" & IO.Path.GetFullPath(IO.Path.Combine(sDir, "../crm/RENRAVO-ESXi-Install.exe"))}}, "id")
            Using f As frmMain = HostWithNewUuid(sUuid)
                ' The countdown at 59 shows the newer version was found; disabling TimerDoUpdate
                ' keeps this form from starting the update itself.
                Assert.True(WaitFor(Function() f.lblNewVersionText.Visible AndAlso f.lblUpdatingIn.Text = "Updating In: 59"))
                f.TimerDoUpdate.Enabled = False
            End Using
            ' The connect saved the host's details; the account completes what the scheduled task's start reads.
            WriteIni("Settings", "AccountID", "a0000000-0000-4000-8000-000000000001")
            ' The auto argument starts the program without a user; the download is then looked for
            ' under the temp HOME's Downloads folder.
            Dim Info As New ProcessStartInfo("mono", "QuanoVo.exe auto") With {.WorkingDirectory = sDir, .UseShellExecute = False}
            Info.EnvironmentVariables("HOME") = sHome
            Assert.True(Process.Start(Info).WaitForExit(60000))
            Assert.True(WaitFor(Function() IO.File.Exists(IO.Path.Combine(sHome, "Downloads", "RENRAVO-ESXi-Install.exe.log"))))
            ' Skip(1) drops the server id, which no form here shows; the counts show the auto run
            ' sent the host's VMs, datastores and sensors once each.
            Assert.Equal({"1", "1", "4/4", "2/2", "5/5"}, SavedRows(sUuid).Skip(1))
        Finally
            IO.Directory.Delete(sHome, True)
            RESTUpdate("gr_addon_versions", Row("id"), New Specialized.NameValueCollection From {{"major", Row("major")}, {"file_to_download", Row("file_to_download")}}, "id")
        End Try
    End Sub

    <Fact>
    Public Sub UpdateButtonFetchesAndStartsTheInstallerItsSettingNames()
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sHome As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        Dim oConfig = Configuration.ConfigurationManager.OpenExeConfiguration(IO.Path.Combine(sDir, "QuanoVo.exe"))
        Dim sGiven As String = oConfig.AppSettings.Settings("UpdateUrl").Value
        Try
            ' The setting is written into QuanoVo.exe.config so the program under test downloads
            ' the local installer; the old value returns in Finally.
            oConfig.AppSettings.Settings("UpdateUrl").Value = "file://" & IO.Path.GetFullPath(IO.Path.Combine(sDir, "../crm/RENRAVO-ESXi-Install.exe"))
            oConfig.Save()
            ' The update ends the program that runs it, so the window is opened in a process of its own (UpdateButtonStart).
            Dim Info As New ProcessStartInfo("mono", "QuanoVo.Tests.exe") With {.WorkingDirectory = sDir, .UseShellExecute = False}
            Info.EnvironmentVariables("HOME") = sHome
            Assert.True(Process.Start(Info).WaitForExit(60000))
            Assert.True(IO.File.Exists(IO.Path.Combine(sHome, "Downloads", "RENRAVO-ESXi-Install.exe")))
            Assert.True(WaitFor(Function() IO.File.Exists(IO.Path.Combine(sHome, "Downloads", "RENRAVO-ESXi-Install.exe.log"))))
        Finally
            oConfig.AppSettings.Settings("UpdateUrl").Value = sGiven
            oConfig.Save()
            IO.Directory.Delete(sHome, True)
        End Try
    End Sub
End Class
