<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Esxi_Reporter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.txtAccountID = New System.Windows.Forms.TextBox()
        Me.txtAccountName = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtHostName = New System.Windows.Forms.TextBox()
        Me.txtEsxiVersion = New System.Windows.Forms.TextBox()
        Me.txtCpuDescription = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtCores = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtCpu = New System.Windows.Forms.TextBox()
        Me.txtMemory = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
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
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblListCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel5 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblConnection = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lstSystem = New System.Windows.Forms.ListView()
        Me.Type_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Health_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.name_col = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Value_c = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel9 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblListCountSystem = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel6 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel7 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblErrorCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel8 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdShowErrors = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdShowAll = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.StatusStrip3 = New System.Windows.Forms.StatusStrip()
        Me.IPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cboIP = New System.Windows.Forms.ToolStripTextBox()
        Me.UserToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtUserName = New System.Windows.Forms.ToolStripTextBox()
        Me.PassToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtPassword = New System.Windows.Forms.ToolStripTextBox()
        Me.cdmConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtServerID = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdRegisterServer = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 27)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Button1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtServerID)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtAccountID)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtAccountName)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label9)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label8)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtHostName)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtEsxiVersion)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtCpuDescription)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label7)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtCores)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label6)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtCpu)
        Me.SplitContainer1.Panel1.Controls.Add(Me.txtMemory)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(951, 598)
        Me.SplitContainer1.SplitterDistance = 90
        Me.SplitContainer1.TabIndex = 7
        '
        'txtAccountID
        '
        Me.txtAccountID.Location = New System.Drawing.Point(82, 33)
        Me.txtAccountID.Name = "txtAccountID"
        Me.txtAccountID.ReadOnly = True
        Me.txtAccountID.Size = New System.Drawing.Size(252, 20)
        Me.txtAccountID.TabIndex = 25
        '
        'txtAccountName
        '
        Me.txtAccountName.Location = New System.Drawing.Point(82, 10)
        Me.txtAccountName.Name = "txtAccountName"
        Me.txtAccountName.ReadOnly = True
        Me.txtAccountName.Size = New System.Drawing.Size(225, 20)
        Me.txtAccountName.TabIndex = 24
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 13)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(47, 13)
        Me.Label9.TabIndex = 23
        Me.Label9.Text = "Account"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(684, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(42, 13)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Version"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(691, 38)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Name"
        '
        'txtHostName
        '
        Me.txtHostName.Location = New System.Drawing.Point(732, 35)
        Me.txtHostName.Name = "txtHostName"
        Me.txtHostName.ReadOnly = True
        Me.txtHostName.Size = New System.Drawing.Size(194, 20)
        Me.txtHostName.TabIndex = 17
        '
        'txtEsxiVersion
        '
        Me.txtEsxiVersion.Location = New System.Drawing.Point(732, 61)
        Me.txtEsxiVersion.Name = "txtEsxiVersion"
        Me.txtEsxiVersion.ReadOnly = True
        Me.txtEsxiVersion.Size = New System.Drawing.Size(194, 20)
        Me.txtEsxiVersion.TabIndex = 16
        '
        'txtCpuDescription
        '
        Me.txtCpuDescription.Location = New System.Drawing.Point(436, 61)
        Me.txtCpuDescription.Name = "txtCpuDescription"
        Me.txtCpuDescription.ReadOnly = True
        Me.txtCpuDescription.Size = New System.Drawing.Size(229, 20)
        Me.txtCpuDescription.TabIndex = 14
        Me.txtCpuDescription.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(433, 13)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(140, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Sockets / Cores Per Socket"
        '
        'txtCores
        '
        Me.txtCores.Location = New System.Drawing.Point(589, 35)
        Me.txtCores.Name = "txtCores"
        Me.txtCores.ReadOnly = True
        Me.txtCores.Size = New System.Drawing.Size(76, 20)
        Me.txtCores.TabIndex = 12
        Me.txtCores.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(433, 38)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(113, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Total Number of Cores"
        '
        'txtCpu
        '
        Me.txtCpu.Location = New System.Drawing.Point(589, 10)
        Me.txtCpu.Name = "txtCpu"
        Me.txtCpu.ReadOnly = True
        Me.txtCpu.Size = New System.Drawing.Size(76, 20)
        Me.txtCpu.TabIndex = 10
        Me.txtCpu.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtMemory
        '
        Me.txtMemory.Location = New System.Drawing.Point(732, 10)
        Me.txtMemory.Name = "txtMemory"
        Me.txtMemory.ReadOnly = True
        Me.txtMemory.Size = New System.Drawing.Size(194, 20)
        Me.txtMemory.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(682, 13)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(44, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Memory"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Account ID:"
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
        Me.SplitContainer2.Panel2.Controls.Add(Me.lstSystem)
        Me.SplitContainer2.Panel2.Controls.Add(Me.StatusStrip2)
        Me.SplitContainer2.Size = New System.Drawing.Size(951, 504)
        Me.SplitContainer2.SplitterDistance = 166
        Me.SplitContainer2.TabIndex = 2
        '
        'lstVMs
        '
        Me.lstVMs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Name_c, Me.Datastore, Me.GuestHeartbeatStatus, Me.OverallStatus, Me.ConfigStatus, Me.OperatingSystem, Me.SrvMemory, Me.Memory_c, Me.SrvCores, Me.CpuCore, Me.SnapShowInfo, Me.Pwr, Me.Tools_c})
        Me.lstVMs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstVMs.FullRowSelect = True
        Me.lstVMs.HideSelection = False
        Me.lstVMs.Location = New System.Drawing.Point(0, 0)
        Me.lstVMs.Name = "lstVMs"
        Me.lstVMs.Size = New System.Drawing.Size(951, 144)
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
        Me.SnapShowInfo.Width = 142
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
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.lblStatus, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3, Me.lblListCount, Me.ToolStripStatusLabel4, Me.ToolStripStatusLabel5, Me.lblConnection})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 144)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(951, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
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
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(10, 17)
        Me.ToolStripStatusLabel2.Text = "|"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(61, 17)
        Me.ToolStripStatusLabel3.Text = "List Count"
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
        'lstSystem
        '
        Me.lstSystem.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Type_c, Me.Health_c, Me.name_col, Me.Value_c})
        Me.lstSystem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstSystem.FullRowSelect = True
        Me.lstSystem.HideSelection = False
        Me.lstSystem.Location = New System.Drawing.Point(0, 0)
        Me.lstSystem.Name = "lstSystem"
        Me.lstSystem.Size = New System.Drawing.Size(951, 312)
        Me.lstSystem.TabIndex = 0
        Me.lstSystem.UseCompatibleStateImageBehavior = False
        Me.lstSystem.View = System.Windows.Forms.View.Details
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
        Me.name_col.Width = 455
        '
        'Value_c
        '
        Me.Value_c.Text = "Value"
        Me.Value_c.Width = 260
        '
        'StatusStrip2
        '
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel9, Me.lblListCountSystem, Me.ToolStripStatusLabel6, Me.ToolStripStatusLabel7, Me.lblErrorCount, Me.ToolStripStatusLabel8, Me.cmdShowErrors, Me.cmdShowAll})
        Me.StatusStrip2.Location = New System.Drawing.Point(0, 312)
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.Size = New System.Drawing.Size(951, 22)
        Me.StatusStrip2.TabIndex = 6
        Me.StatusStrip2.Text = "StatusStrip2"
        '
        'ToolStripStatusLabel9
        '
        Me.ToolStripStatusLabel9.Name = "ToolStripStatusLabel9"
        Me.ToolStripStatusLabel9.Size = New System.Drawing.Size(61, 17)
        Me.ToolStripStatusLabel9.Text = "List Count"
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
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IPToolStripMenuItem, Me.cboIP, Me.UserToolStripMenuItem, Me.txtUserName, Me.PassToolStripMenuItem, Me.txtPassword, Me.cdmConnect, Me.ToolStripMenuItem1, Me.cmdRegisterServer})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(951, 27)
        Me.MenuStrip1.TabIndex = 8
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'StatusStrip3
        '
        Me.StatusStrip3.Location = New System.Drawing.Point(0, 603)
        Me.StatusStrip3.Name = "StatusStrip3"
        Me.StatusStrip3.Size = New System.Drawing.Size(951, 22)
        Me.StatusStrip3.TabIndex = 9
        Me.StatusStrip3.Text = "StatusStrip3"
        '
        'IPToolStripMenuItem
        '
        Me.IPToolStripMenuItem.Name = "IPToolStripMenuItem"
        Me.IPToolStripMenuItem.Size = New System.Drawing.Size(32, 23)
        Me.IPToolStripMenuItem.Text = "IP:"
        '
        'cboIP
        '
        Me.cboIP.Name = "cboIP"
        Me.cboIP.Size = New System.Drawing.Size(100, 23)
        Me.cboIP.Text = "10.0.254.20"
        '
        'UserToolStripMenuItem
        '
        Me.UserToolStripMenuItem.Name = "UserToolStripMenuItem"
        Me.UserToolStripMenuItem.Size = New System.Drawing.Size(45, 23)
        Me.UserToolStripMenuItem.Text = "User:"
        '
        'txtUserName
        '
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(50, 23)
        Me.txtUserName.Text = "root"
        '
        'PassToolStripMenuItem
        '
        Me.PassToolStripMenuItem.Name = "PassToolStripMenuItem"
        Me.PassToolStripMenuItem.Size = New System.Drawing.Size(45, 23)
        Me.PassToolStripMenuItem.Text = "Pass:"
        '
        'txtPassword
        '
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(70, 23)
        Me.txtPassword.Text = "<password>"
        '
        'cdmConnect
        '
        Me.cdmConnect.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.cdmConnect.Name = "cdmConnect"
        Me.cdmConnect.Size = New System.Drawing.Size(64, 23)
        Me.cdmConnect.Text = "Connect"
        '
        'txtServerID
        '
        Me.txtServerID.Location = New System.Drawing.Point(82, 57)
        Me.txtServerID.Name = "txtServerID"
        Me.txtServerID.ReadOnly = True
        Me.txtServerID.Size = New System.Drawing.Size(252, 20)
        Me.txtServerID.TabIndex = 27
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Server ID:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(308, 9)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(26, 22)
        Me.Button1.TabIndex = 28
        Me.Button1.Text = "<"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(22, 23)
        Me.ToolStripMenuItem1.Text = "|"
        '
        'cmdRegisterServer
        '
        Me.cmdRegisterServer.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.cmdRegisterServer.Name = "cmdRegisterServer"
        Me.cmdRegisterServer.Size = New System.Drawing.Size(96, 23)
        Me.cmdRegisterServer.Text = "Register Server"
        '
        'Esxi_Reporter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(951, 625)
        Me.Controls.Add(Me.StatusStrip3)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Esxi_Reporter"
        Me.Text = "Esxi_Reporter"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents txtAccountID As TextBox
    Friend WithEvents txtAccountName As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtHostName As TextBox
    Friend WithEvents txtEsxiVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtCpuDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtCores As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtCpu As System.Windows.Forms.TextBox
    Friend WithEvents txtMemory As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents lstVMs As ListView
    Friend WithEvents Name_c As ColumnHeader
    Friend WithEvents Datastore As ColumnHeader
    Friend WithEvents GuestHeartbeatStatus As ColumnHeader
    Friend WithEvents OverallStatus As ColumnHeader
    Friend WithEvents ConfigStatus As ColumnHeader
    Friend WithEvents OperatingSystem As ColumnHeader
    Friend WithEvents SrvMemory As ColumnHeader
    Friend WithEvents Memory_c As ColumnHeader
    Friend WithEvents SrvCores As ColumnHeader
    Friend WithEvents CpuCore As ColumnHeader
    Friend WithEvents SnapShowInfo As ColumnHeader
    Friend WithEvents Pwr As ColumnHeader
    Friend WithEvents Tools_c As ColumnHeader
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As ToolStripStatusLabel
    Friend WithEvents lblListCount As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel4 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel5 As ToolStripStatusLabel
    Friend WithEvents lblConnection As ToolStripStatusLabel
    Friend WithEvents lstSystem As ListView
    Friend WithEvents Type_c As System.Windows.Forms.ColumnHeader
    Friend WithEvents Health_c As System.Windows.Forms.ColumnHeader
    Friend WithEvents name_col As System.Windows.Forms.ColumnHeader
    Friend WithEvents Value_c As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel9 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblListCountSystem As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel6 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel7 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblErrorCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel8 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdShowErrors As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdShowAll As ToolStripStatusLabel
    Friend WithEvents Button1 As Button
    Friend WithEvents txtServerID As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents IPToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents cboIP As ToolStripTextBox
    Friend WithEvents UserToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents txtUserName As ToolStripTextBox
    Friend WithEvents PassToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents txtPassword As ToolStripTextBox
    Friend WithEvents cdmConnect As ToolStripMenuItem
    Friend WithEvents StatusStrip3 As StatusStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdRegisterServer As System.Windows.Forms.ToolStripMenuItem
End Class
