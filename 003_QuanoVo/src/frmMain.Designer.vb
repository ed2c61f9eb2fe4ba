Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Sample Blinds Co", "Esxi Server", "172.16.122.70", "root", "<password>"}, -1)
        Me.lstVMs = New System.Windows.Forms.ListView()
        Me.Name_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Datastore = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.GuestHeartbeatStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.OverallStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ConfigStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.OperatingSystem = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SrvMemory = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Memory_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SrvCores = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.CpuCore = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SnapShowInfo = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Pwr = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Tools_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.UUid_VM = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.rcVM_List = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MountEvteToToolsInstallerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnMountEvteToToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.PowerOnToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestartVMToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShutdownGracefullyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PutInStandbySleepToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ColdBootHardRebootToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PowerOFFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.CloneVMToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateSnapshotToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteAllSnapshotsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.txtCustomer = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdConnect = New System.Windows.Forms.ToolStripButton()
        Me.cmdDisconnect = New System.Windows.Forms.ToolStripButton()
        Me.cmdClear = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.cmdRefreshTheList = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdSendToServer = New System.Windows.Forms.ToolStripButton()
        Me.cmdUpdate = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdAutoSend = New System.Windows.Forms.ToolStripButton()
        Me.cmdErrorLog = New System.Windows.Forms.ToolStripButton()
        Me.cmdTimer = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblListCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblConnection = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lstLicenses = New System.Windows.Forms.ListView()
        Me.LicenseName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.LicenseNumber = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.LicenseExpiration = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.rcLicense = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ResetEvalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtEsxiVersion = New System.Windows.Forms.TextBox()
        Me.txtModel = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtMemory = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtCpu = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtCores = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtHostName = New System.Windows.Forms.TextBox()
        Me.txtCpuDescription = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboIP = New System.Windows.Forms.ComboBox()
        Me.txtServerID = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtAccountID = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtAccountName = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.lstDataStore = New System.Windows.Forms.ListView()
        Me.Name_ds = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Health_cc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Capacity = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Free_ = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.UnUsed_ = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Type_ = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.LastUpdate_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.DataStore_ID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.StatusStrip3 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel10 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblDataroreCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.lstSensors = New System.Windows.Forms.ListView()
        Me.Type_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Health_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.name_col = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Value_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.rcSensors_List = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EnterLockDownModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel9 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblListCountSystem = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel6 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel7 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblErrorCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel8 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdShowErrors = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdShowAll = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel12 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel14 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblUuid = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblNewVersionSeperator = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblNewVersionText = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblUpdatingIn = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DividerOnTimer = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblOnTimerSeconds = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pbDownload = New System.Windows.Forms.ToolStripProgressBar()
        Me.lstEvents = New System.Windows.Forms.ListView()
        Me.Date_Event = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Description_Event = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.StatusStrip4 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel11 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblEvenCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel13 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdRefreshEventList = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lstSearch = New System.Windows.Forms.ListView()
        Me.Customer = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Station = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.IP_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.UserName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Password = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.AccountID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerAutoSend = New System.Windows.Forms.Timer(Me.components)
        Me.TimerVersion = New System.Windows.Forms.Timer(Me.components)
        Me.TimerOnTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TimerDoUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.rcVM_List.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.rcLicense.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.StatusStrip3.SuspendLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.rcSensors_List.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.StatusStrip4.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstVMs
        '
        Me.lstVMs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Name_c, Me.Datastore, Me.GuestHeartbeatStatus, Me.OverallStatus, Me.ConfigStatus, Me.OperatingSystem, Me.SrvMemory, Me.Memory_c, Me.SrvCores, Me.CpuCore, Me.SnapShowInfo, Me.Pwr, Me.Tools_c, Me.UUid_VM})
        Me.lstVMs.ContextMenuStrip = Me.rcVM_List
        Me.lstVMs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstVMs.FullRowSelect = True
        Me.lstVMs.HideSelection = False
        Me.lstVMs.Location = New System.Drawing.Point(0, 0)
        Me.lstVMs.Name = "lstVMs"
        Me.lstVMs.Size = New System.Drawing.Size(950, 122)
        Me.lstVMs.TabIndex = 1
        Me.lstVMs.UseCompatibleStateImageBehavior = False
        Me.lstVMs.View = System.Windows.Forms.View.Details
        '
        'Name_c
        '
        Me.Name_c.Text = "Name"
        Me.Name_c.Width = 103
        '
        'Datastore
        '
        Me.Datastore.Text = "Datastore Name"
        Me.Datastore.Width = 0
        '
        'GuestHeartbeatStatus
        '
        Me.GuestHeartbeatStatus.Text = "Heartbeat"
        Me.GuestHeartbeatStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.GuestHeartbeatStatus.Width = 69
        '
        'OverallStatus
        '
        Me.OverallStatus.Text = "Overall"
        Me.OverallStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.OverallStatus.Width = 56
        '
        'ConfigStatus
        '
        Me.ConfigStatus.Text = "Config Stat"
        Me.ConfigStatus.Width = 68
        '
        'OperatingSystem
        '
        Me.OperatingSystem.Text = "Operating System"
        Me.OperatingSystem.Width = 212
        '
        'SrvMemory
        '
        Me.SrvMemory.Text = "Srv. Mem."
        Me.SrvMemory.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.SrvMemory.Width = 0
        '
        'Memory_c
        '
        Me.Memory_c.Text = "Memory"
        Me.Memory_c.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Memory_c.Width = 68
        '
        'SrvCores
        '
        Me.SrvCores.Text = "Srv Cores"
        Me.SrvCores.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.SrvCores.Width = 0
        '
        'CpuCore
        '
        Me.CpuCore.Text = "CPU/Core"
        Me.CpuCore.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.CpuCore.Width = 75
        '
        'SnapShowInfo
        '
        Me.SnapShowInfo.Text = "SnapShot"
        Me.SnapShowInfo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.SnapShowInfo.Width = 130
        '
        'Pwr
        '
        Me.Pwr.Text = "Pwr"
        Me.Pwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Tools_c
        '
        Me.Tools_c.Text = "Tools"
        Me.Tools_c.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Tools_c.Width = 69
        '
        'UUid_VM
        '
        Me.UUid_VM.Text = "UUID"
        Me.UUid_VM.Width = 0
        '
        'rcVM_List
        '
        Me.rcVM_List.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MountEvteToToolsInstallerToolStripMenuItem, Me.UnMountEvteToToolsToolStripMenuItem, Me.ToolStripMenuItem1, Me.PowerOnToolStripMenuItem, Me.RestartVMToolStripMenuItem, Me.ShutdownGracefullyToolStripMenuItem, Me.PutInStandbySleepToolStripMenuItem, Me.ToolStripMenuItem3, Me.ColdBootHardRebootToolStripMenuItem, Me.PowerOFFToolStripMenuItem, Me.ToolStripMenuItem2, Me.CloneVMToolStripMenuItem, Me.CreateSnapshotToolStripMenuItem, Me.DeleteAllSnapshotsToolStripMenuItem})
        Me.rcVM_List.Name = "ContextMenuStrip1"
        Me.rcVM_List.Size = New System.Drawing.Size(233, 264)
        '
        'MountEvteToToolsInstallerToolStripMenuItem
        '
        Me.MountEvteToToolsInstallerToolStripMenuItem.Name = "MountEvteToToolsInstallerToolStripMenuItem"
        Me.MountEvteToToolsInstallerToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.MountEvteToToolsInstallerToolStripMenuItem.Text = "Mount EvteTo Tools Installer"
        '
        'UnMountEvteToToolsToolStripMenuItem
        '
        Me.UnMountEvteToToolsToolStripMenuItem.Name = "UnMountEvteToToolsToolStripMenuItem"
        Me.UnMountEvteToToolsToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.UnMountEvteToToolsToolStripMenuItem.Text = "UnMount EvteTo Tools"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(229, 6)
        '
        'PowerOnToolStripMenuItem
        '
        Me.PowerOnToolStripMenuItem.Name = "PowerOnToolStripMenuItem"
        Me.PowerOnToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.PowerOnToolStripMenuItem.Text = "Power On"
        '
        'RestartVMToolStripMenuItem
        '
        Me.RestartVMToolStripMenuItem.Name = "RestartVMToolStripMenuItem"
        Me.RestartVMToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.RestartVMToolStripMenuItem.Text = "Gracefully Restart VM"
        '
        'ShutdownGracefullyToolStripMenuItem
        '
        Me.ShutdownGracefullyToolStripMenuItem.Name = "ShutdownGracefullyToolStripMenuItem"
        Me.ShutdownGracefullyToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.ShutdownGracefullyToolStripMenuItem.Text = "Gracefully Shutdown VM"
        '
        'PutInStandbySleepToolStripMenuItem
        '
        Me.PutInStandbySleepToolStripMenuItem.Name = "PutInStandbySleepToolStripMenuItem"
        Me.PutInStandbySleepToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.PutInStandbySleepToolStripMenuItem.Text = "Put In Standby (Sleep)"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(229, 6)
        '
        'ColdBootHardRebootToolStripMenuItem
        '
        Me.ColdBootHardRebootToolStripMenuItem.Name = "ColdBootHardRebootToolStripMenuItem"
        Me.ColdBootHardRebootToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.ColdBootHardRebootToolStripMenuItem.Text = "Cold Boot (Hard Reboot)"
        '
        'PowerOFFToolStripMenuItem
        '
        Me.PowerOFFToolStripMenuItem.Name = "PowerOFFToolStripMenuItem"
        Me.PowerOFFToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.PowerOFFToolStripMenuItem.Text = "Power OFF"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(229, 6)
        '
        'CloneVMToolStripMenuItem
        '
        Me.CloneVMToolStripMenuItem.Name = "CloneVMToolStripMenuItem"
        Me.CloneVMToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.CloneVMToolStripMenuItem.Text = "Clone VM"
        '
        'CreateSnapshotToolStripMenuItem
        '
        Me.CreateSnapshotToolStripMenuItem.Name = "CreateSnapshotToolStripMenuItem"
        Me.CreateSnapshotToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.CreateSnapshotToolStripMenuItem.Text = "Create Snapshot"
        '
        'DeleteAllSnapshotsToolStripMenuItem
        '
        Me.DeleteAllSnapshotsToolStripMenuItem.Name = "DeleteAllSnapshotsToolStripMenuItem"
        Me.DeleteAllSnapshotsToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.DeleteAllSnapshotsToolStripMenuItem.Text = "Delete All Snapshots"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtCustomer, Me.ToolStripSeparator3, Me.cmdConnect, Me.cmdDisconnect, Me.cmdClear, Me.ToolStripSeparator1, Me.ToolStripButton1, Me.ToolStripButton3, Me.cmdRefreshTheList, Me.ToolStripSeparator2, Me.cmdSendToServer, Me.cmdUpdate, Me.ToolStripSeparator4, Me.cmdAutoSend, Me.cmdErrorLog, Me.cmdTimer})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(950, 25)
        Me.ToolStrip1.TabIndex = 4
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'txtCustomer
        '
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(150, 25)
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'cmdConnect
        '
        Me.cmdConnect.Image = CType(resources.GetObject("cmdConnect.Image"), System.Drawing.Image)
        Me.cmdConnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(72, 22)
        Me.cmdConnect.Text = "Connect"
        '
        'cmdDisconnect
        '
        Me.cmdDisconnect.Image = CType(resources.GetObject("cmdDisconnect.Image"), System.Drawing.Image)
        Me.cmdDisconnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdDisconnect.Name = "cmdDisconnect"
        Me.cmdDisconnect.Size = New System.Drawing.Size(86, 22)
        Me.cmdDisconnect.Text = "Disconnect"
        '
        'cmdClear
        '
        Me.cmdClear.Image = CType(resources.GetObject("cmdClear.Image"), System.Drawing.Image)
        Me.cmdClear.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(54, 22)
        Me.cmdClear.Text = "Clear"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(68, 22)
        Me.ToolStripButton1.Text = " System"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.Image = CType(resources.GetObject("ToolStripButton3.Image"), System.Drawing.Image)
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(82, 22)
        Me.ToolStripButton3.Text = "Datastores"
        '
        'cmdRefreshTheList
        '
        Me.cmdRefreshTheList.Image = CType(resources.GetObject("cmdRefreshTheList.Image"), System.Drawing.Image)
        Me.cmdRefreshTheList.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdRefreshTheList.Name = "cmdRefreshTheList"
        Me.cmdRefreshTheList.Size = New System.Drawing.Size(50, 22)
        Me.cmdRefreshTheList.Text = "VMs"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'cmdSendToServer
        '
        Me.cmdSendToServer.Image = CType(resources.GetObject("cmdSendToServer.Image"), System.Drawing.Image)
        Me.cmdSendToServer.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdSendToServer.Name = "cmdSendToServer"
        Me.cmdSendToServer.Size = New System.Drawing.Size(103, 22)
        Me.cmdSendToServer.Text = "Send To Server"
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cmdUpdate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdUpdate.Image = CType(resources.GetObject("cmdUpdate.Image"), System.Drawing.Image)
        Me.cmdUpdate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(23, 22)
        Me.cmdUpdate.Text = "Update"
        Me.cmdUpdate.ToolTipText = "Update RENRAVO-Esxi"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'cmdAutoSend
        '
        Me.cmdAutoSend.Enabled = False
        Me.cmdAutoSend.Image = CType(resources.GetObject("cmdAutoSend.Image"), System.Drawing.Image)
        Me.cmdAutoSend.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdAutoSend.Name = "cmdAutoSend"
        Me.cmdAutoSend.Size = New System.Drawing.Size(84, 22)
        Me.cmdAutoSend.Text = "Auto-Send"
        '
        'cmdErrorLog
        '
        Me.cmdErrorLog.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cmdErrorLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdErrorLog.Image = CType(resources.GetObject("cmdErrorLog.Image"), System.Drawing.Image)
        Me.cmdErrorLog.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdErrorLog.Name = "cmdErrorLog"
        Me.cmdErrorLog.Size = New System.Drawing.Size(23, 22)
        Me.cmdErrorLog.Text = "ToolStripButton2"
        Me.cmdErrorLog.ToolTipText = "Open Error Log"
        '
        'cmdTimer
        '
        Me.cmdTimer.Image = CType(resources.GetObject("cmdTimer.Image"), System.Drawing.Image)
        Me.cmdTimer.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdTimer.Name = "cmdTimer"
        Me.cmdTimer.Size = New System.Drawing.Size(76, 22)
        Me.cmdTimer.Text = "On Timer"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel3, Me.lblListCount, Me.ToolStripStatusLabel4, Me.ToolStripStatusLabel5, Me.lblConnection, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel1, Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 122)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(950, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(61, 17)
        Me.ToolStripStatusLabel3.Text = "VM Count"
        '
        'lblListCount
        '
        Me.lblListCount.Name = "lblListCount"
        Me.lblListCount.Size = New System.Drawing.Size(13, 17)
        Me.lblListCount.Text = "0"
        '
        'ToolStripStatusLabel4
        '
        Me.ToolStripStatusLabel4.Name = "ToolStripStatusLabel4"
        Me.ToolStripStatusLabel4.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel4.Text = "|"
        '
        'ToolStripStatusLabel5
        '
        Me.ToolStripStatusLabel5.Name = "ToolStripStatusLabel5"
        Me.ToolStripStatusLabel5.Size = New System.Drawing.Size(72, 17)
        Me.ToolStripStatusLabel5.Text = "Connection:"
        '
        'lblConnection
        '
        Me.lblConnection.Name = "lblConnection"
        Me.lblConnection.Size = New System.Drawing.Size(24, 17)
        Me.lblConnection.Text = "NA"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel2.Text = "|"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(39, 17)
        Me.ToolStripStatusLabel1.Text = "Status"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(24, 17)
        Me.lblStatus.Text = "NA"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 25)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(950, 586)
        Me.SplitContainer1.SplitterDistance = 173
        Me.SplitContainer1.TabIndex = 6
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lstLicenses)
        Me.GroupBox2.Controls.Add(Me.txtEsxiVersion)
        Me.GroupBox2.Controls.Add(Me.txtModel)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.txtMemory)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.txtCpu)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.txtCores)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.txtHostName)
        Me.GroupBox2.Controls.Add(Me.txtCpuDescription)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 64)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(939, 106)
        Me.GroupBox2.TabIndex = 34
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Server Specifications"
        '
        'lstLicenses
        '
        Me.lstLicenses.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.LicenseName, Me.LicenseNumber, Me.LicenseExpiration})
        Me.lstLicenses.ContextMenuStrip = Me.rcLicense
        Me.lstLicenses.FullRowSelect = True
        Me.lstLicenses.HideSelection = False
        Me.lstLicenses.Location = New System.Drawing.Point(637, 21)
        Me.lstLicenses.Name = "lstLicenses"
        Me.lstLicenses.Size = New System.Drawing.Size(290, 72)
        Me.lstLicenses.TabIndex = 34
        Me.lstLicenses.UseCompatibleStateImageBehavior = False
        Me.lstLicenses.View = System.Windows.Forms.View.Details
        '
        'LicenseName
        '
        Me.LicenseName.Text = "License"
        Me.LicenseName.Width = 148
        '
        'LicenseNumber
        '
        Me.LicenseNumber.Text = "Number"
        Me.LicenseNumber.Width = 0
        '
        'LicenseExpiration
        '
        Me.LicenseExpiration.Text = "Expiration"
        Me.LicenseExpiration.Width = 115
        '
        'rcLicense
        '
        Me.rcLicense.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ResetEvalToolStripMenuItem})
        Me.rcLicense.Name = "rcLicense"
        Me.rcLicense.Size = New System.Drawing.Size(127, 26)
        '
        'ResetEvalToolStripMenuItem
        '
        Me.ResetEvalToolStripMenuItem.Name = "ResetEvalToolStripMenuItem"
        Me.ResetEvalToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ResetEvalToolStripMenuItem.Text = "Reset Eval"
        '
        'txtEsxiVersion
        '
        Me.txtEsxiVersion.Location = New System.Drawing.Point(350, 73)
        Me.txtEsxiVersion.Name = "txtEsxiVersion"
        Me.txtEsxiVersion.ReadOnly = True
        Me.txtEsxiVersion.Size = New System.Drawing.Size(268, 20)
        Me.txtEsxiVersion.TabIndex = 16
        Me.txtEsxiVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtModel
        '
        Me.txtModel.Location = New System.Drawing.Point(70, 21)
        Me.txtModel.Name = "txtModel"
        Me.txtModel.ReadOnly = True
        Me.txtModel.Size = New System.Drawing.Size(194, 20)
        Me.txtModel.TabIndex = 33
        Me.txtModel.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(44, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Memory"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(20, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(36, 13)
        Me.Label12.TabIndex = 32
        Me.Label12.Text = "Model"
        '
        'txtMemory
        '
        Me.txtMemory.Location = New System.Drawing.Point(70, 47)
        Me.txtMemory.Name = "txtMemory"
        Me.txtMemory.ReadOnly = True
        Me.txtMemory.Size = New System.Drawing.Size(194, 20)
        Me.txtMemory.TabIndex = 8
        Me.txtMemory.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(292, 50)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(29, 13)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "CPU"
        '
        'txtCpu
        '
        Me.txtCpu.Location = New System.Drawing.Point(382, 21)
        Me.txtCpu.Name = "txtCpu"
        Me.txtCpu.ReadOnly = True
        Me.txtCpu.Size = New System.Drawing.Size(76, 20)
        Me.txtCpu.TabIndex = 10
        Me.txtCpu.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(475, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Total Cores"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(292, 80)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(42, 13)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Version"
        '
        'txtCores
        '
        Me.txtCores.Location = New System.Drawing.Point(542, 21)
        Me.txtCores.Name = "txtCores"
        Me.txtCores.ReadOnly = True
        Me.txtCores.Size = New System.Drawing.Size(76, 20)
        Me.txtCores.TabIndex = 12
        Me.txtCores.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 76)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Name"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(292, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(84, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Sockets / Cores"
        '
        'txtHostName
        '
        Me.txtHostName.Location = New System.Drawing.Point(70, 73)
        Me.txtHostName.Name = "txtHostName"
        Me.txtHostName.ReadOnly = True
        Me.txtHostName.Size = New System.Drawing.Size(194, 20)
        Me.txtHostName.TabIndex = 17
        Me.txtHostName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtCpuDescription
        '
        Me.txtCpuDescription.Location = New System.Drawing.Point(329, 47)
        Me.txtCpuDescription.Name = "txtCpuDescription"
        Me.txtCpuDescription.ReadOnly = True
        Me.txtCpuDescription.Size = New System.Drawing.Size(289, 20)
        Me.txtCpuDescription.TabIndex = 14
        Me.txtCpuDescription.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cboIP)
        Me.GroupBox1.Controls.Add(Me.txtServerID)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtUserName)
        Me.GroupBox1.Controls.Add(Me.txtAccountID)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.txtAccountName)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 5)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(939, 53)
        Me.GroupBox1.TabIndex = 30
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connection Information"
        '
        'cboIP
        '
        Me.cboIP.FormattingEnabled = True
        Me.cboIP.Location = New System.Drawing.Point(96, 19)
        Me.cboIP.Name = "cboIP"
        Me.cboIP.Size = New System.Drawing.Size(138, 21)
        Me.cboIP.TabIndex = 6
        '
        'txtServerID
        '
        Me.txtServerID.Location = New System.Drawing.Point(873, 20)
        Me.txtServerID.Name = "txtServerID"
        Me.txtServerID.ReadOnly = True
        Me.txtServerID.Size = New System.Drawing.Size(54, 20)
        Me.txtServerID.TabIndex = 29
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(815, 23)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(55, 13)
        Me.Label10.TabIndex = 28
        Me.Label10.Text = "Server ID:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(73, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(17, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "IP"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(282, 19)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(57, 20)
        Me.txtUserName.TabIndex = 3
        '
        'txtAccountID
        '
        Me.txtAccountID.Location = New System.Drawing.Point(754, 20)
        Me.txtAccountID.Name = "txtAccountID"
        Me.txtAccountID.ReadOnly = True
        Me.txtAccountID.Size = New System.Drawing.Size(54, 20)
        Me.txtAccountID.TabIndex = 25
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(345, 19)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(75, 20)
        Me.txtPassword.TabIndex = 5
        '
        'txtAccountName
        '
        Me.txtAccountName.Location = New System.Drawing.Point(496, 20)
        Me.txtAccountName.Name = "txtAccountName"
        Me.txtAccountName.ReadOnly = True
        Me.txtAccountName.Size = New System.Drawing.Size(205, 20)
        Me.txtAccountName.TabIndex = 24
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(446, 23)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(47, 13)
        Me.Label9.TabIndex = 23
        Me.Label9.Text = "Account"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(249, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(27, 13)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "N/P"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(708, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Acc.ID"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.lstVMs)
        Me.SplitContainer2.Panel1.Controls.Add(Me.StatusStrip1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Size = New System.Drawing.Size(950, 409)
        Me.SplitContainer2.SplitterDistance = 144
        Me.SplitContainer2.TabIndex = 2
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.lstDataStore)
        Me.SplitContainer3.Panel1.Controls.Add(Me.StatusStrip3)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Size = New System.Drawing.Size(950, 261)
        Me.SplitContainer3.SplitterDistance = 57
        Me.SplitContainer3.TabIndex = 7
        '
        'lstDataStore
        '
        Me.lstDataStore.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Name_ds, Me.Health_cc, Me.Capacity, Me.Free_, Me.UnUsed_, Me.Type_, Me.LastUpdate_c, Me.DataStore_ID})
        Me.lstDataStore.ContextMenuStrip = Me.rcVM_List
        Me.lstDataStore.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstDataStore.FullRowSelect = True
        Me.lstDataStore.HideSelection = False
        Me.lstDataStore.Location = New System.Drawing.Point(0, 0)
        Me.lstDataStore.Name = "lstDataStore"
        Me.lstDataStore.Size = New System.Drawing.Size(950, 35)
        Me.lstDataStore.TabIndex = 7
        Me.lstDataStore.UseCompatibleStateImageBehavior = False
        Me.lstDataStore.View = System.Windows.Forms.View.Details
        '
        'Name_ds
        '
        Me.Name_ds.Text = "Name"
        Me.Name_ds.Width = 150
        '
        'Health_cc
        '
        Me.Health_cc.Text = "Health"
        Me.Health_cc.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Health_cc.Width = 110
        '
        'Capacity
        '
        Me.Capacity.Text = "Capacity"
        Me.Capacity.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Capacity.Width = 85
        '
        'Free_
        '
        Me.Free_.Text = "Free"
        Me.Free_.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Free_.Width = 139
        '
        'UnUsed_
        '
        Me.UnUsed_.Text = "UnUsed"
        Me.UnUsed_.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.UnUsed_.Width = 146
        '
        'Type_
        '
        Me.Type_.Text = "Type"
        Me.Type_.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.Type_.Width = 88
        '
        'LastUpdate_c
        '
        Me.LastUpdate_c.Text = "Last Update"
        Me.LastUpdate_c.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.LastUpdate_c.Width = 144
        '
        'DataStore_ID
        '
        Me.DataStore_ID.Text = "DataStore_ID"
        Me.DataStore_ID.Width = 0
        '
        'StatusStrip3
        '
        Me.StatusStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel10, Me.lblDataroreCount})
        Me.StatusStrip3.Location = New System.Drawing.Point(0, 35)
        Me.StatusStrip3.Name = "StatusStrip3"
        Me.StatusStrip3.Size = New System.Drawing.Size(950, 22)
        Me.StatusStrip3.TabIndex = 6
        Me.StatusStrip3.Text = "StatusStrip3"
        '
        'ToolStripStatusLabel10
        '
        Me.ToolStripStatusLabel10.Name = "ToolStripStatusLabel10"
        Me.ToolStripStatusLabel10.Size = New System.Drawing.Size(97, 17)
        Me.ToolStripStatusLabel10.Text = "Data Store Count"
        '
        'lblDataroreCount
        '
        Me.lblDataroreCount.Name = "lblDataroreCount"
        Me.lblDataroreCount.Size = New System.Drawing.Size(13, 17)
        Me.lblDataroreCount.Text = "0"
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.lstSensors)
        Me.SplitContainer4.Panel1.Controls.Add(Me.StatusStrip2)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.lstEvents)
        Me.SplitContainer4.Panel2.Controls.Add(Me.StatusStrip4)
        Me.SplitContainer4.Panel2Collapsed = True
        Me.SplitContainer4.Size = New System.Drawing.Size(950, 200)
        Me.SplitContainer4.SplitterDistance = 158
        Me.SplitContainer4.TabIndex = 7
        '
        'lstSensors
        '
        Me.lstSensors.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Type_c, Me.Health_c, Me.name_col, Me.Value_c})
        Me.lstSensors.ContextMenuStrip = Me.rcSensors_List
        Me.lstSensors.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstSensors.FullRowSelect = True
        Me.lstSensors.HideSelection = False
        Me.lstSensors.Location = New System.Drawing.Point(0, 0)
        Me.lstSensors.Name = "lstSensors"
        Me.lstSensors.Size = New System.Drawing.Size(950, 178)
        Me.lstSensors.TabIndex = 0
        Me.lstSensors.UseCompatibleStateImageBehavior = False
        Me.lstSensors.View = System.Windows.Forms.View.Details
        '
        'Type_c
        '
        Me.Type_c.Text = "Type"
        Me.Type_c.Width = 128
        '
        'Health_c
        '
        Me.Health_c.Text = "Health"
        Me.Health_c.Width = 80
        '
        'name_col
        '
        Me.name_col.Text = "Name"
        Me.name_col.Width = 443
        '
        'Value_c
        '
        Me.Value_c.Text = "Value"
        Me.Value_c.Width = 257
        '
        'rcSensors_List
        '
        Me.rcSensors_List.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnterLockDownModeToolStripMenuItem})
        Me.rcSensors_List.Name = "rcSensors_List"
        Me.rcSensors_List.Size = New System.Drawing.Size(195, 26)
        '
        'EnterLockDownModeToolStripMenuItem
        '
        Me.EnterLockDownModeToolStripMenuItem.Name = "EnterLockDownModeToolStripMenuItem"
        Me.EnterLockDownModeToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.EnterLockDownModeToolStripMenuItem.Text = "Enter LockDown Mode"
        '
        'StatusStrip2
        '
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel9, Me.lblListCountSystem, Me.ToolStripStatusLabel6, Me.ToolStripStatusLabel7, Me.lblErrorCount, Me.ToolStripStatusLabel8, Me.cmdShowErrors, Me.cmdShowAll, Me.ToolStripStatusLabel12, Me.ToolStripStatusLabel14, Me.lblUuid, Me.lblNewVersionSeperator, Me.lblNewVersionText, Me.lblUpdatingIn, Me.DividerOnTimer, Me.lblOnTimerSeconds, Me.pbDownload})
        Me.StatusStrip2.Location = New System.Drawing.Point(0, 178)
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.Size = New System.Drawing.Size(950, 22)
        Me.StatusStrip2.TabIndex = 6
        Me.StatusStrip2.Text = "StatusStrip2"
        '
        'ToolStripStatusLabel9
        '
        Me.ToolStripStatusLabel9.Name = "ToolStripStatusLabel9"
        Me.ToolStripStatusLabel9.Size = New System.Drawing.Size(78, 17)
        Me.ToolStripStatusLabel9.Text = "Sensor Count"
        '
        'lblListCountSystem
        '
        Me.lblListCountSystem.Name = "lblListCountSystem"
        Me.lblListCountSystem.Size = New System.Drawing.Size(13, 17)
        Me.lblListCountSystem.Text = "0"
        '
        'ToolStripStatusLabel6
        '
        Me.ToolStripStatusLabel6.Name = "ToolStripStatusLabel6"
        Me.ToolStripStatusLabel6.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel6.Text = "|"
        '
        'ToolStripStatusLabel7
        '
        Me.ToolStripStatusLabel7.Name = "ToolStripStatusLabel7"
        Me.ToolStripStatusLabel7.Size = New System.Drawing.Size(71, 17)
        Me.ToolStripStatusLabel7.Text = "Error Count:"
        '
        'lblErrorCount
        '
        Me.lblErrorCount.Name = "lblErrorCount"
        Me.lblErrorCount.Size = New System.Drawing.Size(13, 17)
        Me.lblErrorCount.Text = "0"
        '
        'ToolStripStatusLabel8
        '
        Me.ToolStripStatusLabel8.Name = "ToolStripStatusLabel8"
        Me.ToolStripStatusLabel8.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel8.Text = "|"
        '
        'cmdShowErrors
        '
        Me.cmdShowErrors.Name = "cmdShowErrors"
        Me.cmdShowErrors.Size = New System.Drawing.Size(97, 17)
        Me.cmdShowErrors.Text = "Only Show Errors"
        '
        'cmdShowAll
        '
        Me.cmdShowAll.Name = "cmdShowAll"
        Me.cmdShowAll.Size = New System.Drawing.Size(53, 17)
        Me.cmdShowAll.Text = "Show All"
        Me.cmdShowAll.Visible = False
        '
        'ToolStripStatusLabel12
        '
        Me.ToolStripStatusLabel12.Name = "ToolStripStatusLabel12"
        Me.ToolStripStatusLabel12.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel12.Text = "|"
        '
        'ToolStripStatusLabel14
        '
        Me.ToolStripStatusLabel14.Name = "ToolStripStatusLabel14"
        Me.ToolStripStatusLabel14.Size = New System.Drawing.Size(34, 17)
        Me.ToolStripStatusLabel14.Text = "UUID"
        '
        'lblUuid
        '
        Me.lblUuid.Name = "lblUuid"
        Me.lblUuid.Size = New System.Drawing.Size(13, 17)
        Me.lblUuid.Text = "0"
        '
        'lblNewVersionSeperator
        '
        Me.lblNewVersionSeperator.Name = "lblNewVersionSeperator"
        Me.lblNewVersionSeperator.Size = New System.Drawing.Size(10, 17)
        Me.lblNewVersionSeperator.Text = "|"
        Me.lblNewVersionSeperator.Visible = False
        '
        'lblNewVersionText
        '
        Me.lblNewVersionText.BackColor = System.Drawing.Color.LemonChiffon
        Me.lblNewVersionText.Name = "lblNewVersionText"
        Me.lblNewVersionText.Size = New System.Drawing.Size(123, 17)
        Me.lblNewVersionText.Text = "New Version Available"
        Me.lblNewVersionText.Visible = False
        '
        'lblUpdatingIn
        '
        Me.lblUpdatingIn.BackColor = System.Drawing.Color.LemonChiffon
        Me.lblUpdatingIn.Name = "lblUpdatingIn"
        Me.lblUpdatingIn.Size = New System.Drawing.Size(90, 17)
        Me.lblUpdatingIn.Text = " | Updating In: 0"
        Me.lblUpdatingIn.Visible = False
        '
        'DividerOnTimer
        '
        Me.DividerOnTimer.Name = "DividerOnTimer"
        Me.DividerOnTimer.Size = New System.Drawing.Size(10, 17)
        Me.DividerOnTimer.Text = "|"
        '
        'lblOnTimerSeconds
        '
        Me.lblOnTimerSeconds.Name = "lblOnTimerSeconds"
        Me.lblOnTimerSeconds.Size = New System.Drawing.Size(87, 17)
        Me.lblOnTimerSeconds.Text = "Auto Send In: 0"
        '
        'pbDownload
        '
        Me.pbDownload.Name = "pbDownload"
        Me.pbDownload.Size = New System.Drawing.Size(100, 16)
        Me.pbDownload.Visible = False
        '
        'lstEvents
        '
        Me.lstEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Date_Event, Me.Description_Event})
        Me.lstEvents.ContextMenuStrip = Me.rcSensors_List
        Me.lstEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstEvents.FullRowSelect = True
        Me.lstEvents.HideSelection = False
        Me.lstEvents.Location = New System.Drawing.Point(0, 0)
        Me.lstEvents.Name = "lstEvents"
        Me.lstEvents.Size = New System.Drawing.Size(150, 24)
        Me.lstEvents.TabIndex = 8
        Me.lstEvents.UseCompatibleStateImageBehavior = False
        Me.lstEvents.View = System.Windows.Forms.View.Details
        '
        'Date_Event
        '
        Me.Date_Event.Text = "Date"
        Me.Date_Event.Width = 139
        '
        'Description_Event
        '
        Me.Description_Event.Text = "Description"
        Me.Description_Event.Width = 756
        '
        'StatusStrip4
        '
        Me.StatusStrip4.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel11, Me.lblEvenCount, Me.ToolStripStatusLabel13, Me.cmdRefreshEventList})
        Me.StatusStrip4.Location = New System.Drawing.Point(0, 24)
        Me.StatusStrip4.Name = "StatusStrip4"
        Me.StatusStrip4.Size = New System.Drawing.Size(150, 22)
        Me.StatusStrip4.TabIndex = 7
        Me.StatusStrip4.Text = "StatusStrip4"
        '
        'ToolStripStatusLabel11
        '
        Me.ToolStripStatusLabel11.Name = "ToolStripStatusLabel11"
        Me.ToolStripStatusLabel11.Size = New System.Drawing.Size(72, 17)
        Me.ToolStripStatusLabel11.Text = "Event Count"
        '
        'lblEvenCount
        '
        Me.lblEvenCount.Name = "lblEvenCount"
        Me.lblEvenCount.Size = New System.Drawing.Size(13, 17)
        Me.lblEvenCount.Text = "0"
        '
        'ToolStripStatusLabel13
        '
        Me.ToolStripStatusLabel13.Name = "ToolStripStatusLabel13"
        Me.ToolStripStatusLabel13.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel13.Text = "|"
        '
        'cmdRefreshEventList
        '
        Me.cmdRefreshEventList.Name = "cmdRefreshEventList"
        Me.cmdRefreshEventList.Size = New System.Drawing.Size(67, 15)
        Me.cmdRefreshEventList.Text = "Refresh List"
        '
        'lstSearch
        '
        Me.lstSearch.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Customer, Me.Station, Me.IP_c, Me.UserName, Me.Password, Me.AccountID})
        Me.lstSearch.FullRowSelect = True
        Me.lstSearch.HideSelection = False
        Me.lstSearch.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1})
        Me.lstSearch.Location = New System.Drawing.Point(66, 25)
        Me.lstSearch.Name = "lstSearch"
        Me.lstSearch.Size = New System.Drawing.Size(398, 278)
        Me.lstSearch.TabIndex = 18
        Me.lstSearch.UseCompatibleStateImageBehavior = False
        Me.lstSearch.View = System.Windows.Forms.View.Details
        '
        'Customer
        '
        Me.Customer.Text = "Customer Name"
        Me.Customer.Width = 173
        '
        'Station
        '
        Me.Station.Text = "Contact"
        Me.Station.Width = 104
        '
        'IP_c
        '
        Me.IP_c.Text = "IP Add."
        Me.IP_c.Width = 95
        '
        'UserName
        '
        Me.UserName.Text = "UserName"
        Me.UserName.Width = 0
        '
        'Password
        '
        Me.Password.Text = "Password"
        Me.Password.Width = 0
        '
        'AccountID
        '
        Me.AccountID.Width = 0
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'TimerAutoSend
        '
        Me.TimerAutoSend.Enabled = True
        Me.TimerAutoSend.Interval = 1000
        '
        'TimerVersion
        '
        Me.TimerVersion.Interval = 1000
        '
        'TimerOnTimer
        '
        Me.TimerOnTimer.Interval = 1000
        '
        'TimerDoUpdate
        '
        Me.TimerDoUpdate.Interval = 1000
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(950, 611)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.lstSearch)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.rcVM_List.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.rcLicense.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        Me.StatusStrip3.ResumeLayout(False)
        Me.StatusStrip3.PerformLayout()
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel1.PerformLayout()
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.Panel2.PerformLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.ResumeLayout(False)
        Me.rcSensors_List.ResumeLayout(False)
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.StatusStrip4.ResumeLayout(False)
        Me.StatusStrip4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
