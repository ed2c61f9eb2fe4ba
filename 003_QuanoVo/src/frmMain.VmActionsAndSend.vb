' Handles the main form's VM actions, list colouring and the upload of the shown host data. Each
' VM action looks up its target by name: it fetches every VirtualMachine view through moClient and
' acts on every one whose Name equals the list row's text. SendToServer saves the host record
' first, then uses the id that save leaves in MyServer as ServerID for the VM, datastore and
' sensor rows it reads from the list views. It checks for a new version only after that host save
' succeeds. Most routines catch their own exceptions and write them to the error log instead of
' raising them.
Imports EvteTo.Vim

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paints each cell's background from its text. Colour words are matched in any case after
    ''' trimming, but the short states only match case-sensitively after trimming. For example "
    ''' Green " and "On" both give LightGreen, while "on" gets the default window colour. An item
    ''' with fewer subitems than the list has columns throws when it is indexed, which ends the pass
    ''' for the remaining items, and the error is logged.
    ''' </summary>
    Private Sub ColorTheList(ByRef MyList As ListView)
        Try
            For Each myItem As ListViewItem In MyList.Items
                myItem.UseItemStyleForSubItems = False   ' This allows color in sub items, when false it makes it the same color as the main column which is the first one.
                For n As Integer = 0 To MyList.Columns.Count - 1
                    ' The If/ElseIf order decides the colour, and a cell matching none of the
                    ' words gets the window colour. That reset matters when the list is recoloured
                    ' after its values change.
                    If myItem.SubItems(n).Text.ToLower.Trim = "green" Or myItem.SubItems(n).Text.Trim = "On" Then
                        myItem.SubItems(n).BackColor = Color.LightGreen
                    ElseIf myItem.SubItems(n).Text.ToLower.Trim = "yellow" Or myItem.SubItems(n).Text.Trim = "StBy" Then
                        myItem.SubItems(n).BackColor = Color.Yellow
                    ElseIf myItem.SubItems(n).Text.ToLower.Trim = "gray" Or myItem.SubItems(n).Text.Trim = "UnKn" Then
                        myItem.SubItems(n).BackColor = Color.LightGray
                    ElseIf myItem.SubItems(n).Text.ToLower.Trim = "red" Or myItem.SubItems(n).Text.Trim = "Off" Then
                        myItem.SubItems(n).BackColor = Color.LightPink
                    Else
                        myItem.SubItems(n).BackColor = SystemColors.Window
                    End If
                Next

                ' Only the VM list (13 columns, 14 with the UUID) gets the tools-state pass. It
                ' overrides whatever colour the first pass gave column 12, and a state not listed
                ' below stays uncoloured.
                If MyList.Columns.Count > ListCol_VM.Tools_e Then
                    ' The reset clears any colour the first pass gave this column, so a tools text
                    ' outside the cases below shows no colour at all.
                    myItem.SubItems(ListCol_VM.Tools_e).BackColor = SystemColors.Window                             'Default vm ware tools state to no color
                    Select Case myItem.SubItems(ListCol_VM.Tools_e).Text
                        Case "BlkLst"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightPink
                        Case "Current"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightGreen
                        Case "NotInst"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightPink
                        Case "New"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.Yellow
                        Case "Old"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.Yellow
                        Case "TooNew"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightPink
                        Case "TooOld"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightPink
                        Case "UnMng"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.LightGreen
                        Case "Need Uprg"
                            myItem.SubItems(ListCol_VM.Tools_e).BackColor = Color.Yellow
                    End Select

                End If

            Next
        Catch ex As Exception
            ' Erl is the last numbered line label reached before the error. It is passed along so
            ' the log can place the failure.
            WriteToErrorLog(msModuleName, "ColorTheList", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the window position and size on every close. Nothing here cancels the close.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveFormPosition(Me)
    End Sub

    ''' <summary>
    ''' Gets the full VM view list on each call and compares names exactly and case-sensitively. If
    ''' several VMs share the name, each of them is powered off or asked to shut down.
    ''' </summary>
    Private Sub ShutDownVM(sName As String, bForcefully As Boolean)
        Try
            Dim vms As List(Of EntityViewBase) = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each _vm As VirtualMachine In vms
                If _vm.Name = sName Then
                    ' PowerOffVM cuts power at once. ShutdownGuest asks the guest OS to shut down
                    ' and needs EvteTo Tools running.
                    If bForcefully Then
                        _vm.PowerOffVM()
                    Else
                        _vm.ShutdownGuest()
                    End If

                End If
            Next

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ShutDownVM", ex.Message, Erl)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only on the first selected row, even when several are selected. A create makes a
    ''' snapshot with fixed name and description text, so repeated creates add snapshots with the
    ''' same name. A delete removes all of the VM's snapshots, not only the ones made here.
    ''' </summary>
    Private Sub DoSomething(WhatToDo As DoSomething_e)
        Try
            If lstVMs.SelectedItems.Count > 0 Then
                Dim VmName As String = lstVMs.SelectedItems(0).Text
                Dim vms As List(Of EntityViewBase) = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
                For Each _vm As VirtualMachine In vms
                    If _vm.Name = VmName Then
                        Select Case WhatToDo
                            Case frmMain.DoSomething_e.CreateSnapshot_e
                                _vm.CreateSnapshot("QuanoVo", "Snapshot From QuanoVo", True, False)
                            Case frmMain.DoSomething_e.DeleteSnapshot_e
                                _vm.RemoveAllSnapshots(True)
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ShutDownVM", ex.Message, Erl)
        End Try
    End Sub
    ''' <summary>
    ''' Powers on every VM whose name matches exactly. An unmatched name does nothing and raises no
    ''' error.
    ''' </summary>
    Private Sub PowerUpVM(sName As String)
        Try
            Dim vms As List(Of EntityViewBase) = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each _vm As VirtualMachine In vms
                If _vm.Name = sName Then _vm.PowerOnVM(Nothing)
            Next
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "Button2_Click", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' Polls TimerOnTimer on each tick and mirrors its state. The divider and the seconds label are
    ''' shown, and the button turns green, only while that timer runs.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If TimerOnTimer.Enabled Then
            DividerOnTimer.Visible = True : lblOnTimerSeconds.Visible = True : cmdTimer.BackColor = Color.LightGreen
        Else
            DividerOnTimer.Visible = False : lblOnTimerSeconds.Visible = False : cmdTimer.BackColor = SystemColors.Control
        End If
    End Sub
    ''' <summary>
    ''' Only a Yes answer proceeds; No and Cancel both leave the VMs alone. Each selected row
    ''' triggers its own ShutDownVM call, which fetches the whole VM list again. Three selected rows
    ''' therefore mean three lookups.
    ''' </summary>
    Private Sub DoTheShutDown(bForcefully As Boolean)
        Try
            If MsgBox("Are you sure you want to SHUT DOWN?", vbYesNoCancel) = vbYes Then
                If lstVMs.SelectedItems.Count > 0 Then
                    For Each selecteditem As ListViewItem In lstVMs.SelectedItems
                        ShutDownVM(selecteditem.Text, bForcefully)
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ShutdownGracefullyToolStripMenuItem_Click", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' The power and shutdown menu items all go through DoSomethingWithSelectedRow with an
    ''' ActionToDo value, not through the ShutDownVM or PowerUpVM helpers above.
    ''' </summary>
    Private Sub PowerOnToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PowerOnToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.PowerOn_VM)
    End Sub

    Private Sub PowerOFFToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PowerOFFToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.PowerOff_VM)
    End Sub

    Private Sub ShutdownGracefullyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShutdownGracefullyToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.GracefulShutDown_VM)
    End Sub

    Private Sub cmdDisconnect_Click(sender As Object, e As EventArgs) Handles cmdDisconnect.Click
        ' On success the yellow "Disconnecting" status is at once replaced by "Disconnected.". The
        ' form is cleared in both branches, so stale host data goes away even when there was no
        ' connection.
        If DisConnectFromServer() Then
            SetStatus("Disconnecting From server...", Color.Yellow)
            SetStatus("Disconnected.", Nothing)
        Else
            SetStatus("Already Disconnected.", Color.LightPink)
        End If
        ClearTheForm()
    End Sub

    Private Sub CloneVMToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloneVMToolStripMenuItem.Click
        Try
            InputBox("Name of New VM")
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "CloneVMToolStripMenuItem_Click", ex.Message, Erl)
        End Try

    End Sub

    ''' <summary>
    ''' Both snapshot menu items use DoSomething, which acts only on the first selected VM row.
    ''' </summary>
    Private Sub CreateSnapshotToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateSnapshotToolStripMenuItem.Click
        DoSomething(DoSomething_e.CreateSnapshot_e)
    End Sub

    Private Sub DeleteAllSnapshotsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteAllSnapshotsToolStripMenuItem.Click
        DoSomething(DoSomething_e.DeleteSnapshot_e)
    End Sub

    ''' <summary>
    ''' The sensor list is sorted by the clicked column. The third argument is passed as False on
    ''' every click.
    ''' </summary>
    Private Sub lstSensors_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstSensors.ColumnClick
        SortMyListViewByColumn(lstSensors, e.Column, False)
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        ' Reloads the host details for Srv without reloading the VM, datastore or event lists.
        GetServerInfo(Srv)
    End Sub

    Private Sub cmdShowErrors_Click(sender As Object, e As EventArgs) Handles cmdShowErrors.Click
        ShowOrHideInError(True)
    End Sub

    Private Sub cmdShowAll_Click(sender As Object, e As EventArgs) Handles cmdShowAll.Click
        ShowOrHideInError(False)
    End Sub
    ''' <summary>
    ''' Order matters: the host is saved first because every VM, datastore and sensor row needs the
    ''' id that save returns. If the host save fails, nothing else is sent and the update check is
    ''' skipped. The numeric labels 10 to 60 set Erl, so a logged error shows which stage failed.
    ''' </summary>
    Private Sub SendToServer()
        Try
10:         SetStatus("Sending to Server...", Color.Yellow)


            Dim MyServer As Esxi_Server
            ' Sends the running program's version with the host, so the server side can tell which
            ' build reported it.
            MyServer.QuanoVo_Version = My.Application.Info.Version.ToString
            MyServer.cpu_name = txtCpuDescription.Text
            MyServer.version = txtEsxiVersion.Text
            ' Every server field is copied as text straight from the form. No conversion or
            ' validation happens here, so blank boxes are sent as blank strings.
            MyServer.ip_address = cboIP.Text

            MyServer.uuid = lblUuid.Text
            MyServer.model = txtModel.Text
20:         MyServer.socket_cores = txtCpu.Text
            MyServer.memory = txtMemory.Text
            MyServer.Name = txtHostName.Text
            MyServer.total_cores = txtCores.Text
            MyServer.AccountID = txtAccountID.Text

            ' Only the first license row is sent. With no license rows, the fixed "None", "0" and
            ' 1999 date values are sent instead of blanks.
            If lstLicenses.Items.Count > 0 Then
                MyServer.License_Name = lstLicenses.Items(0).SubItems(0).Text
                MyServer.License_Number = lstLicenses.Items(0).SubItems(1).Text
                MyServer.License_Expiration = lstLicenses.Items(0).SubItems(2).Text
            Else
                MyServer.License_Name = "None"
                MyServer.License_Number = "0"
                MyServer.License_Expiration = "1999-01-01 00:00:00"
            End If
            ' Save this to the database.
30:         If InsertOrUpdateEsxiServer(MyServer) Then
40:             txtAccountID.Text = MyServer.AccountID                                  ' In case it was updated.
                ' The server id is read back from MyServer after the save, so the save call is
                ' expected to fill it in.
                txtServerID.Text = MyServer.id
                ' Forces a repaint so the returned IDs show before the longer row uploads begin.
                Me.Refresh()
                'Here we iterate and send over the VMs
                If lstVMs.Items.Count > 0 Then
                    SetStatus("Sending VMs to Server...", Color.Yellow)
                    ' Each VM row becomes one record that carries the server id, with every column
                    ' copied as its displayed text. The UUID comes from the ListCol_VM.Uuid
                    ' column, so that column must be present in the list.
                    For Each myItem As ListViewItem In lstVMs.Items
                        Dim MyVM As New Esxi_VM
                        MyVM.Name = myItem.SubItems(ListCol_VM.Name).Text
                        MyVM.ServerID = MyServer.id
                        MyVM.configstat = myItem.SubItems(ListCol_VM.ConfigStatus).Text
                        MyVM.cpu_core = myItem.SubItems(ListCol_VM.CpuCores).Text
                        MyVM.heartbeat = myItem.SubItems(ListCol_VM.GuestHeartBeatStatus).Text
                        MyVM.memory = myItem.SubItems(ListCol_VM.Memory).Text
                        MyVM.operatingsystem = myItem.SubItems(ListCol_VM.OperatingSystem).Text
                        MyVM.overall = myItem.SubItems(ListCol_VM.OverallStatus).Text
                        MyVM.powerstate = myItem.SubItems(ListCol_VM.Power_e).Text
                        MyVM.snapshot = myItem.SubItems(ListCol_VM.SnapshotInfo).Text
                        MyVM.vmwaretools = myItem.SubItems(ListCol_VM.Tools_e).Text
                        MyVM.uuid = myItem.SubItems(ListCol_VM.Uuid).Text
                        InsertOrUpdateEsxiVM(MyVM)
                    Next
                End If
                ' Here we will send the DataStore
50:             If lstDataStore.Items.Count > 0 Then
                    SetStatus("Sending DataStores to Server...", Color.Yellow)
                    ' Each datastore row is sent the same way, one insert-or-update call per row,
                    ' tied to the same server id.
                    For Each myItem As ListViewItem In lstDataStore.Items
                        Dim Myds As New Esxi_DataStore
                        Myds.Name = myItem.SubItems(ListCol_DataStore.Name).Text
                        Myds.Health = myItem.SubItems(ListCol_DataStore.Health).Text
                        Myds.Capacity = myItem.SubItems(ListCol_DataStore.Capacity).Text
                        Myds.Free = myItem.SubItems(ListCol_DataStore.Free).Text
                        Myds.UnUsed = myItem.SubItems(ListCol_DataStore.UnUsed).Text
                        Myds.Type_e = myItem.SubItems(ListCol_DataStore.Type_e).Text
                        Myds.LasUpdate = myItem.SubItems(ListCol_DataStore.LastUpdate).Text
                        Myds.DataStore_ID = myItem.SubItems(ListCol_DataStore.DataStore_ID).Text
                        Myds.ServerID = MyServer.id
                        InsertOrUpdateEsxiDataStore(Myds)
                    Next
                End If
                ' This is where we send the sensors.
60:             If lstSensors.Items.Count > 0 Then
                    SetStatus("Sending Sensors to Server...", Color.Yellow)
                    For Each myItem As ListViewItem In lstSensors.Items
                        ' Only sensors whose type upper-cases to "HARDWARE" are sent. For example,
                        ' "Hardware" is sent and any other type is skipped.
                        If myItem.SubItems(ListCol_Sensor.Type).Text.ToUpper = "HARDWARE" Then
                            Dim MySensor As New Esxi_Sensor
                            MySensor.Type = myItem.SubItems(ListCol_Sensor.Type).Text
                            MySensor.Health = myItem.SubItems(ListCol_Sensor.Health).Text
                            MySensor.Name = myItem.SubItems(ListCol_Sensor.Name).Text
                            MySensor.Value = myItem.SubItems(ListCol_Sensor.Value).Text
                            MySensor.ServerID = MyServer.id
                            InsertOrUpdateEsxiSensor(MySensor)
                        End If
                    Next

                End If
                SetStatus("Done.", Nothing)
                SetStatus("Checking for updates...", Color.LightYellow)
                ' The update check runs only after a successful upload. When a newer version is
                ' found, DownloadAndRunUpdate is called straight away.
                If CheckForNewVersion() Then
                    ' We need to download a new version.
                    SetStatus("Downloading New Version...", Color.Yellow)
                    DownloadAndRunUpdate()
                Else
                    SetStatus("No Updates", Nothing)

                End If
            Else
                SetStatus("Failed To Save On Server", Color.LightPink)
            End If
        Catch ex As Exception
            ' The message is shown in the status bar as well as logged, because this routine is
            ' started directly by the user.
            SetStatus("Error: " & ex.Message, Color.LightPink)
            WriteToErrorLog(msModuleName, "SendToServer", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' The check is an exact comparison with an empty string, so an account ID of only spaces still
    ''' goes through to SendToServer.
    ''' </summary>
    Private Sub cmdSendToServer_Click(sender As Object, e As EventArgs) Handles cmdSendToServer.Click
        ' After we make changes to server info we need to save it to the LorveDor DB.
        If txtAccountID.Text = "" Then
            ' Must have an account ID.
            SetStatus("Account ID is blank", Color.LightPink)

        Else
            SendToServer()
        End If
    End Sub

    ''' <summary>
    ''' The form is cleared before the chosen record's address, credentials and account are written
    ''' into it. A full connect then runs, so choosing a record has the same effect as pressing
    ''' Connect.
    ''' </summary>
    Private Sub moSearchList_RecordHasBeenSelected(ByRef IP As String, User As String, Password As String, AccountID As String, AccountName As String) Handles moSearchList.RecordHasBeenSelected
        ClearTheForm()
        cboIP.Text = IP
        txtUserName.Text = User
        txtPassword.Text = Password
        txtAccountID.Text = AccountID
        txtAccountName.Text = AccountName
        DoTheFullConnect()
    End Sub

    Private Sub cboIP_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboIP.SelectedIndexChanged
    End Sub

    Private Sub cboIP_TextChanged(sender As Object, e As EventArgs) Handles cboIP.TextChanged
    End Sub

    Private Sub txtCustomer_Click(sender As Object, e As EventArgs) Handles txtCustomer.Click
    End Sub

    Private Sub cboIP_DropDownClosed(sender As Object, e As EventArgs) Handles cboIP.DropDownClosed
    End Sub

    Private Sub lstSearch_DoubleClick(sender As Object, e As EventArgs) Handles lstSearch.DoubleClick
    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        LoadListOfDataStore()
    End Sub

    Private Sub cmdConnect_Click(sender As Object, e As EventArgs) Handles cmdConnect.Click
        DoTheFullConnect()
    End Sub
    ''' <summary>
    ''' The connection details are saved only after a successful connect. Host info, then VMs, then
    ''' datastores, then events are loaded, and the panels are resized last, once all the lists are
    ''' filled.
    ''' </summary>
    Private Sub DoTheFullConnect()
        SetStatus("Connecting to server...", Color.Yellow)
        If ConnectToServer() Then
            SaveInfo()

            SetStatus("Connected.", Nothing)
            GetServerInfo(Srv)
            LoadTheList(Srv, True)
            LoadListOfDataStore()
            LoadListOfEvents()
            SetStatus("Done", Nothing)
            ResizePanels()              ' Added to avoid panel popping out off place
        Else
            SetStatus("Failed to Connect.", Color.LightPink)
        End If
    End Sub
    Private Sub MountOrUnMountEvteToTools(bDoMount As Boolean)
        Try
            ' IIf builds the verb for the prompt. With bDoMount False it reads "Are you sure you
            ' want to UnMount EvteTo Tools?". Only Yes proceeds, and each selected row is handled
            ' on its own.
            If MsgBox("Are you sure you want to " & IIf(bDoMount, "", "Un") & "Mount EvteTo Tools?", vbYesNoCancel) = vbYes Then
                If lstVMs.SelectedItems.Count > 0 Then
                    For Each selecteditem As ListViewItem In lstVMs.SelectedItems
                        MountEvteToTools(selecteditem.Text, bDoMount)
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MountOrUnMountEvteToTools", ex.Message, Erl)
        End Try
    End Sub
    ''' <summary>
    ''' Mounts or unmounts the tools installer on every VM whose name matches exactly, fetching the
    ''' full VM list on each call.
    ''' </summary>
    Private Sub MountEvteToTools(sName As String, bDoMount As Boolean)
        Try
            Dim vms As List(Of EntityViewBase) = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each _vm As VirtualMachine In vms
                If _vm.Name = sName Then
                    If bDoMount Then
                        _vm.MountToolsInstaller()
                    Else
                        _vm.UnmountToolsInstaller()
                    End If

                End If
            Next
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MountEvteToTools", ex.Message, Erl)
        End Try
    End Sub
    Private Sub MountEvteToToolsInstallerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MountEvteToToolsInstallerToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.MountEvteToTools_VM)
    End Sub

    Private Sub UnMountEvteToToolsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UnMountEvteToToolsToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.UnMountEvteToTools_VM)
    End Sub
    ''' <summary>
    ''' Runs one ActionToDo on every VM with a matching name. The list is reloaded after each
    ''' matching VM, so a name shared by two VMs reloads the list twice. If the action throws, the
    ''' reload is skipped and only the log records it.
    ''' </summary>
    Private Sub DoSomethingToVM(sName As String, WhatToDo As ActionToDo)
        Try
            Dim vms As List(Of EntityViewBase) = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each _vm As VirtualMachine In vms
                If _vm.Name = sName Then
                    Select Case WhatToDo
                        ' Power on, power off and cold boot use the _Task calls, while the guest
                        ' actions and the tools mounts use the plain calls.
                        Case ActionToDo.PowerOff_VM                         'Cause power on/off here for error correlation.
                            _vm.PowerOffVM_Task()
                        Case ActionToDo.PowerOn_VM                          'Cause power on/off here for error correlation.
                            _vm.PowerOnVM_Task(Nothing)
                        Case ActionToDo.Reboot_VM
                            ' RebootGuest, ShutdownGuest and StandbyGuest ask the guest OS through
                            ' EvteTo Tools. Without running tools they fail, and the error is only
                            ' logged.
                            _vm.RebootGuest()
                        Case ActionToDo.GracefulShutDown_VM
                            _vm.ShutdownGuest()
                        Case ActionToDo.MountEvteToTools_VM
                            _vm.MountToolsInstaller()
                        Case ActionToDo.UnMountEvteToTools_VM
                            _vm.UnmountToolsInstaller()
                        Case ActionToDo.Standby_VM
                            _vm.StandbyGuest()
                        Case ActionToDo.ColdBoot_VM
                            _vm.ResetVM_Task()
                    End Select
                    ' The reload runs only when a VM was matched. An unknown name leaves the list
                    ' as it was.
                    LoadTheList(Srv, True)          ' This reloads the list
                End If
            Next

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DoSomethingToVM", ex.Message, Erl)
        End Try
    End Sub
End Class
