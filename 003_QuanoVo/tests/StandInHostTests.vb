''' <summary>
''' Connects the main window to the platform stand-in as a user does: a fresh copy of the test
''' inventory for each test, so what one test changes on the host stays its own.
''' </summary>
Friend Module StandInHost
    ''' <summary>
    ''' Each call copies test-inventory.xml to a uniquely named temp file, rewritten by
    ''' sInventoryEdit when one is given. It points EVTETO_VIM_INVENTORY at that copy, then
    ''' connects, so edits never touch the shared file. The caller owns the returned form, and the
    ''' tests dispose it with Using.
    ''' </summary>
    Public Function ConnectedForm(Optional sPassword As String = "StandIn#1", Optional sInventoryEdit As Func(Of String, String) = Nothing) As frmMain
        Dim sXml As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test-inventory.xml"))
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "inventory-" & Guid.NewGuid.ToString & ".xml")
        IO.File.WriteAllText(sPath, If(sInventoryEdit Is Nothing, sXml, sInventoryEdit(sXml)))
        ' The variable is process-wide, so the latest ConnectedForm call decides the inventory for
        ' any connect made after it.
        Environment.SetEnvironmentVariable("EVTETO_VIM_INVENTORY", sPath)
        Dim f As New frmMain
        f.Show()
        ' These defaults give a connection that succeeds. Any other password, such as "wrong",
        ' fails it.
        f.cboIP.Text = "127.0.0.1" : f.txtUserName.Text = "root" : f.txtPassword.Text = sPassword
        f.cmdConnect.PerformClick()
        Return f
    End Function

    Public Function RowOf(MyList As ListView, sName As String) As String()
        ' Returns every column's text of the first row whose first column equals sName, column 0
        ' included. First throws when no row matches, which fails the test.
        Return MyList.Items.Cast(Of ListViewItem).First(Function(itm) itm.Text = sName).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
    End Function
End Module

Public Class StandInHostTests

    <Fact>
    Public Sub ConnectThenDisconnectEndsTheSession()
        Using f As frmMain = ConnectedForm()
            Assert.Equal("Done", f.lblStatus.Text)
            Assert.Equal("127.0.0.1", f.lblConnection.Text)
            f.cmdDisconnect.PerformClick()
            Assert.Equal("Disconnected.", f.lblStatus.Text)
            ' Refreshing after the disconnect must leave the VM list empty, which shows the
            ' session ended and not just the label.
            f.cmdRefreshTheList.PerformClick()
            Assert.Equal(0, f.lstVMs.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsAndFillsNothing()
        Using f As frmMain = ConnectedForm("wrong")
            Assert.Equal("Failed to Connect.", f.lblStatus.Text)
            Assert.Equal("", f.txtHostName.Text)
            Assert.Equal(0, f.lstVMs.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyShowErrorsAndTheDiskRemovalLookAtEveryRow()
        Dim sDisk As String = "<hardware kind=""storage"" name=""Unconfigured Disk 4 on RAID Controller 0"" health=""unknown"" summary=""Unconfigured""/>"
        ' A second unconfigured disk is inserted right after the first, so both the error filter
        ' and the removal must go past the first matching row.
        Using f As frmMain = ConnectedForm(sInventoryEdit:=Function(sXml) sXml.Replace(sDisk, sDisk & sDisk.Replace("Disk 4", "Disk 5")))
            f.cmdShowErrors.PerformClick()
            Assert.Equal({"System Board 1 Fan 3", "Unconfigured Disk 4 on RAID Controller 0", "Unconfigured Disk 5 on RAID Controller 0"},
                         f.lstSensors.Items.Cast(Of ListViewItem).Select(Function(itm) itm.SubItems(2).Text).OrderBy(Function(s) s))
            ' This removes the unconfigured-disk rows from the error list, leaving only the failed
            ' fan.
            f.ToolStripStatusLabel9.PerformClick()
            Assert.Equal({"System Board 1 Fan 3"}, f.lstSensors.Items.Cast(Of ListViewItem).Select(Function(itm) itm.SubItems(2).Text))
        End Using
    End Sub

    <Fact>
    Public Sub ServerInfoShowsHostSensorsAndLicences()
        Using f As frmMain = ConnectedForm()
            f.ToolStripButton1.PerformClick()
            Assert.Equal({"standin-host.local", "2", "24", "128 GB", "ES-2400 Rack Server"}, {f.txtHostName.Text, f.txtCpu.Text, f.txtCores.Text, f.txtMemory.Text, f.txtModel.Text})
            Assert.Equal("4c4c4544-0042-3510-8052-b4c04f4d3132", f.lblUuid.Text)
            Assert.Equal({"fan", "Red", "System Board 1 Fan 3", "0 RPM"}, RowOf(f.lstSensors, "fan"))
            Assert.Equal("23 degrees C", RowOf(f.lstSensors, "temperature")(3))
            Assert.Equal("2", f.lblErrorCount.Text)
            Assert.Equal({"Stand-in Hypervisor Standard", "SAMPL-E0000-STAND-IN000-00001", "2028-06-30 00:00:00"}, RowOf(f.lstLicenses, "Stand-in Hypervisor Standard"))
            Assert.Equal("3000-12-31 23:59:59", RowOf(f.lstLicenses, "Evaluation Mode")(2))
        End Using
    End Sub

    <Fact>
    Public Sub VmListHasTheFourteenColumnsColoured()
        Using f As frmMain = ConnectedForm()
            ' The list count and each cell are checked in column order. Column 11 holds the power
            ' state (On, Off or StBy) and column 12 reads Current or Old.
            f.cmdRefreshTheList.PerformClick()
            Assert.Equal("4", f.lblListCount.Text)
            Assert.Equal({"web01", "datastore1", "green", "green", "green", "Microsoft Windows Server 2019 (64-bit)", "128", "8192", "24", "4/2",
                          "Before patch 2026-11-02 21:15", "On", "Current", "564d1b2a-7c3e-4f10-9a21-3b5c6d7e8f01"}, RowOf(f.lstVMs, "web01"))
            Assert.Equal({"Off", "Old"}, RowOf(f.lstVMs, "db01").Skip(11).Take(2))
            Assert.Equal("StBy", RowOf(f.lstVMs, "test01")(11))
            ' The power cell of the first row, which reads On, is coloured light green.
            Assert.Equal(Color.LightGreen, f.lstVMs.Items(0).SubItems(11).BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub DatastoreListHasItsEightColumns()
        Using f As frmMain = ConnectedForm()
            f.ToolStripButton3.PerformClick()
            Assert.Equal("2", f.lblDataroreCount.Text)
            Assert.Equal({"datastore1", "green", "930.0", "412.5", "120.0", "VMFS", "2026-12-15 06:00:00", "datastore-1"}, RowOf(f.lstDataStore, "datastore1"))
        End Using
    End Sub

    <Fact>
    Public Sub PowerOnFromTheMenuShowsTheVmOn()
        Using f As frmMain = ConnectedForm()
            f.lstVMs.Items.Cast(Of ListViewItem).First(Function(itm) itm.Text = "db01").Selected = True
            ' The Yes answer confirms the power-on for the selected row, which is Off beforehand.
            ' The row is read again afterwards, so the command must update the list itself.
            AnswerNextDialog(DialogResult.Yes)
            f.PowerOnToolStripMenuItem.PerformClick()
            Assert.Equal("On", RowOf(f.lstVMs, "db01")(11))
        End Using
    End Sub

    <Fact>
    Public Sub ResetEvalPutsTheEvaluationLicenceInUse()
        Using f As frmMain = ConnectedForm()
            ' The Yes answer confirms the reset, after which the evaluation licence must be the
            ' first licence row.
            AnswerNextDialog(DialogResult.Yes)
            f.ResetEvalToolStripMenuItem.PerformClick()
            Assert.Equal("Evaluation Mode", f.lstLicenses.Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ResetEvalIsRefusedOnceTheEvaluationHasEnded()
        ' The evaluation end date in the inventory is moved to a past date, so the reset is
        ' refused. The status names that date, and the licence list keeps its usual first row.
        Using f As frmMain = ConnectedForm(sInventoryEdit:=Function(sXml) sXml.Replace("2099-12-31T00:00:00Z", "2020-01-01T00:00:00Z"))
            AnswerNextDialog(DialogResult.Yes)
            f.ResetEvalToolStripMenuItem.PerformClick()
            Assert.Contains("ended on 2020-01-01", f.lblStatus.Text)
            Assert.Equal("Stand-in Hypervisor Standard", f.lstLicenses.Items(0).Text)
        End Using
    End Sub
End Class
