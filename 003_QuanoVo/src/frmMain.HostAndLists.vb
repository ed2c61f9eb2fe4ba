Imports EvteTo.Vim

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Logs in to the host at cboIP with the user name and password of the text boxes, after ending
    ''' any session still open. On failure moClient stays Nothing.
    ''' </summary>
    Private Function ConnectToServer() As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try
            ' Any earlier session is ended first, so repeated connects never leave an old client
            ' logged in. DisConnectFromServer also resets lblConnection to NA, which is
            ' overwritten below only when the login succeeds.
            DisConnectFromServer()
            moClient = New VimClientImpl
            ' The endpoint is always https, the text of cboIP, then /sdk; nothing checks the host
            ' text, so a bad entry fails in Connect and ends in the catch.
            moClient.Connect("https://" & cboIP.Text & "/sdk")
            moClient.Login(txtUserName.Text, txtPassword.Text)
            ' The label shows the host only after both Connect and Login return without throwing.
            lblConnection.Text = cboIP.Text
            bReturn = True
        Catch ex As Exception
            ' Clearing the client on failure means later calls such as GetServerInfo or
            ' LoadTheList throw on moClient and log the error instead of using a half-open
            ' session.
            moClient = Nothing
            WriteToErrorLog(msModuleName, "ConnectToServer", ex.Message, Erl)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Ends the session; returns False when there was none.
    ''' </summary>
    Private Function DisConnectFromServer() As Boolean
        Dim bReturn As Boolean
        bReturn = False
        Try
            ' Returns True only when a client existed and Disconnect did not throw.
            If moClient IsNot Nothing Then
                moClient.Disconnect()
                bReturn = True
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DisConnectFromServer", ex.Message, Erl)
        Finally
            ' Finally drops the client even when Disconnect threw, so a broken session is never
            ' reused.
            moClient = Nothing
            lblConnection.Text = "NA"
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Fills the host's details, its sensors (numeric ones by their type, hardware ones as HARDWARE)
    ''' with the error count, and its licences; MyServer gets sockets, cores per socket and memory in GB.
    ''' </summary>
    Private Sub GetServerInfo(ByRef MyServer As EsxiServer_Structure)
        Try
            lstSensors.Items.Clear()
            SetStatus("Loading Server Info...", Color.Yellow)

            ' Only the first HostSystem returned is shown; if none comes back, the index throws
            ' and the catch logs it, leaving the sensor list empty.
            Dim oHost As HostSystem = moClient.FindEntityViews(GetType(HostSystem), Nothing, Nothing, Nothing)(0)
            With oHost.Summary.Hardware
                txtHostName.Text = oHost.Name
                txtEsxiVersion.Text = oHost.Summary.Config.Product.FullName
                txtCpuDescription.Text = .CpuModel
                txtCpu.Text = CStr(.NumCpuPkgs)
                txtCores.Text = CStr(.NumCpuCores)
                ' MemorySize is divided by 1024^3 and rounded to whole units, e.g. 68719476736
                ' becomes "64 GB".
                txtMemory.Text = Format(.MemorySize / 1024 ^ 3, "0") & " GB"
                txtModel.Text = .Model
                lblUuid.Text = .Uuid
                MyServer.NumberOfCPU = .NumCpuPkgs
                ' Integer division gives cores per socket: 2 packages with 16 cores give 8. Zero
                ' packages would throw, and the catch would stop the rest of the load.
                MyServer.NumberOfCoresPerCPU = .NumCpuCores \ .NumCpuPkgs
                ' Kept as a number so LoadTheList can repeat the host memory on every VM row.
                MyServer.MemorySize = Math.Round(.MemorySize / 1024 ^ 3)
            End With

            With oHost.Runtime.HealthSystemRuntime
                For Each oSensor As HostNumericSensorInfo In .SystemHealthInfo.NumericSensorInfo
                    ' The reading is scaled by 10^UnitModifier: a reading of 4500 with modifier -2
                    ' is divided by 10^2 and shows "45" followed by its base unit.
                    lstSensors.Items.Add(New ListViewItem({oSensor.SensorType, oSensor.HealthState.Label, oSensor.Name,
                                                           oSensor.CurrentReading / 10 ^ -oSensor.UnitModifier & " " & oSensor.BaseUnits}))
                Next
                ' The CPU, memory and storage status arrays are chained into one pass, and every
                ' element gets the fixed type HARDWARE.
                For Each oElement As HostHardwareElementInfo In .HardwareStatusInfo.CpuStatusInfo.Concat(.HardwareStatusInfo.MemoryStatusInfo).Concat(.HardwareStatusInfo.StorageStatusInfo)
                    lstSensors.Items.Add(New ListViewItem({"HARDWARE", oElement.Status.Label, oElement.Name, oElement.Status.Summary}))
                Next
            End With
            lblListCountSystem.Text = CStr(lstSensors.Items.Count)
            ' Every row whose Health text is not "green" counts as an error, in any letter case,
            ' so yellow, red and unknown states all count. The count is taken before any later
            ' filtering of the list.
            lblErrorCount.Text = CStr(lstSensors.Items.Cast(Of ListViewItem).Count(Function(itm) itm.SubItems(ListCol_Sensor.Health).Text.ToLower <> "green"))
            ColorTheList(lstSensors)

            ' The licence list is refreshed with every host reload, so it always matches the
            ' current session.
            LoadLicenseInfo()
            SetStatus("Loaded Server Info")
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GetServerInfo", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' One row per VM in the order of ListCol_VM; bColorTheList colours the rows.
    ''' </summary>
    Private Sub LoadTheList(MyServer As EsxiServer_Structure, bColorTheList As Boolean)
        Dim oVMs As List(Of EntityViewBase)
        Dim lvi As ListViewItem
        Try
            lstVMs.Items.Clear()
            SetStatus("Loading VM Info...", Color.Yellow)

            oVMs = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each oVM As VirtualMachine In oVMs
                lvi = New ListViewItem With {.Text = oVM.Name}
                ' Each datastore reference is resolved with its own GetView call, so a VM on three
                ' datastores costs three lookups. The names are joined with ", ".
                lvi.SubItems.Add(String.Join(", ", oVM.Datastore.Select(Function(ds) CType(moClient.GetView(ds, Nothing), ManagedEntity).Name)))
                lvi.SubItems.Add(oVM.GuestHeartbeatStatus.ToString)
                lvi.SubItems.Add(oVM.OverallStatus.ToString)
                lvi.SubItems.Add(oVM.ConfigStatus.ToString)
                lvi.SubItems.Add(oVM.Config.GuestFullName)
                ' The host memory and the host core total come from MyServer, not from the VM, so
                ' GetServerInfo must have filled it for these two columns to mean anything.
                lvi.SubItems.Add(CStr(MyServer.MemorySize))
                lvi.SubItems.Add(CStr(oVM.Config.Hardware.MemoryMB))
                lvi.SubItems.Add(CStr(MyServer.NumberOfCPU * MyServer.NumberOfCoresPerCPU))
                ' Shown as virtual CPUs over cores per socket, e.g. "4/2".
                lvi.SubItems.Add(oVM.Config.Hardware.NumCPU & "/" & oVM.Config.Hardware.NumCoresPerSocket)
                ' The oldest snapshot, the one a host keeps longest.
                If oVM.Snapshot Is Nothing Then
                    lvi.SubItems.Add("")
                Else
                    lvi.SubItems.Add(oVM.Snapshot.RootSnapshotList(0).Name & " " & Format(oVM.Snapshot.RootSnapshotList(0).CreateTime, "yyyy-MM-dd HH:mm"))
                End If
                ' Suspended shows as StBy, and any state other than the three listed shows as
                ' UnKn.
                Select Case oVM.Runtime.PowerState
                    Case VirtualMachinePowerState.poweredOn : lvi.SubItems.Add("On")
                    Case VirtualMachinePowerState.poweredOff : lvi.SubItems.Add("Off")
                    Case VirtualMachinePowerState.suspended : lvi.SubItems.Add("StBy")
                    Case Else : lvi.SubItems.Add("UnKn")
                End Select
                Select Case oVM.Guest.ToolsVersionStatus2
                    Case "guestToolsBlacklisted" : lvi.SubItems.Add("BlkLst")
                    Case "guestToolsCurrent" : lvi.SubItems.Add("Current")
                    Case "guestToolsNotInstalled" : lvi.SubItems.Add("NotInst")
                    Case "guestToolsSupportedNew" : lvi.SubItems.Add("New")
                    Case "guestToolsSupportedOld" : lvi.SubItems.Add("Old")
                    Case "guestToolsTooNew" : lvi.SubItems.Add("TooNew")
                    Case "guestToolsTooOld" : lvi.SubItems.Add("TooOld")
                    Case "guestToolsUnmanaged" : lvi.SubItems.Add("UnMng")
                    Case "guestToolsNeedUpgrade" : lvi.SubItems.Add("Need Uprg")
                    ' Status strings not listed above are shown unchanged, so new values still
                    ' appear.
                    Case Else : lvi.SubItems.Add(oVM.Guest.ToolsVersionStatus2)
                End Select
                ' The order of the SubItems.Add calls must match ListCol_VM, because sorting and
                ' colouring read the columns by index.
                lvi.SubItems.Add(oVM.Config.Uuid)
                lstVMs.Items.Add(lvi)
            Next
            lblListCount.Text = CStr(lstVMs.Items.Count)
            If bColorTheList Then ColorTheList(lstVMs)
            SetStatus("Loaded VM Info")

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LoadTheList", ex.Message, Erl)
        Finally
            ' Runs in Finally, so the cursor is reset even when loading fails.
            MouseGo(Me)
        End Try
    End Sub

    ''' <summary>
    ''' One row per datastore in the order of ListCol_DataStore, sizes in GB.
    ''' </summary>
    Private Sub LoadListOfDataStore()
        Dim lvi As ListViewItem
        Try
            lstDataStore.Items.Clear()
            SetStatus("Loading DataStores...", Color.Yellow)

            For Each oDS As EvteTo.Vim.Datastore In moClient.FindEntityViews(GetType(EvteTo.Vim.Datastore), Nothing, Nothing, Nothing)
                lvi = New ListViewItem With {.Text = oDS.Name}
                lvi.SubItems.Add(oDS.OverallStatus.ToString)
                ' Capacity and free space are shown in GB with one decimal, e.g. 536870912000
                ' becomes "500.0".
                lvi.SubItems.Add(Format(oDS.Summary.Capacity / 1024 ^ 3, "0.0"))
                lvi.SubItems.Add(Format(oDS.Summary.FreeSpace / 1024 ^ 3, "0.0"))
                ' Uncommitted may be missing; GetValueOrDefault turns that into 0.0.
                lvi.SubItems.Add(Format(oDS.Summary.Uncommitted.GetValueOrDefault / 1024 ^ 3, "0.0"))
                lvi.SubItems.Add(oDS.Summary.Type)
                lvi.SubItems.Add(Format(oDS.Info.Timestamp, "yyyy-MM-dd HH:mm:ss"))
                ' The last column holds the datastore's managed object id.
                lvi.SubItems.Add(oDS.MoRef.Value)
                lstDataStore.Items.Add(lvi)
            Next
            lblDataroreCount.Text = CStr(lstDataStore.Items.Count)
            ColorTheList(lstDataStore)
            SetStatus("Loaded DataStore Info")

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LoadListOfDataStore", ex.Message, Erl)
        End Try
    End Sub

    Private Sub cmdRefreshTheList_Click(sender As Object, e As EventArgs) Handles cmdRefreshTheList.Click
        LoadTheList(Srv, True)
    End Sub

    ''' <summary>
    ''' Asks the host's licence manager to use its evaluation licence again. The host keeps the end of
    ''' its evaluation period and refuses once it has passed; the refusal shows in the status bar.
    ''' </summary>
    Private Sub ResetEvalToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetEvalToolStripMenuItem.Click
        Try
            ' Only Yes proceeds; No, Cancel and closing the box change nothing.
            If MsgBox("Are you sure you want to put the host back in evaluation mode?", vbYesNoCancel) = vbYes Then
                Dim oLicMgr As LicenseManager = moClient.GetView(moClient.ServiceContent.LicenseManager, Nothing)
                ' First throws when no licence has the edition key eval. The catch then shows the
                ' message in pink in the status bar and logs it.
                oLicMgr.UpdateLicense(oLicMgr.Licenses.First(Function(lic) lic.EditionKey = "eval").LicenseKey, Nothing)
                ' Reloaded so the licence rows show what the host now reports.
                LoadLicenseInfo()
                SetStatus("Host is in evaluation mode.")
            End If
        Catch ex As Exception
            SetStatus("Error: " & ex.Message, Color.LightPink)
            WriteToErrorLog(msModuleName, "ResetEvalToolStripMenuItem_Click", ex.Message, Erl)
        End Try
    End Sub
End Class
