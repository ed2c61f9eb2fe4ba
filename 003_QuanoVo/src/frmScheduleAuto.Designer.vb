<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScheduleAuto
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmScheduleAuto))
        Me.dpDate = New System.Windows.Forms.DateTimePicker()
        Me.LabelDate = New System.Windows.Forms.Label()
        Me.LabelUserName = New System.Windows.Forms.Label()
        Me.cboUserName = New System.Windows.Forms.ComboBox()
        Me.LabelPassword = New System.Windows.Forms.Label()
        Me.txtUserPassword = New System.Windows.Forms.TextBox()
        Me.cmdCreateScheduledTask = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboRepetition = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rbUseNameAndPassword = New System.Windows.Forms.RadioButton()
        Me.rbUseSystem = New System.Windows.Forms.RadioButton()
        Me.cmdDeleteTask = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cboRunEvery = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'dpDate
        '
        Me.dpDate.CustomFormat = "HH:mm"
        Me.dpDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dpDate.Location = New System.Drawing.Point(101, 19)
        Me.dpDate.Name = "dpDate"
        Me.dpDate.Size = New System.Drawing.Size(120, 20)
        Me.dpDate.TabIndex = 1
        '
        'LabelDate
        '
        Me.LabelDate.AutoSize = True
        Me.LabelDate.Location = New System.Drawing.Point(18, 23)
        Me.LabelDate.Name = "LabelDate"
        Me.LabelDate.Size = New System.Drawing.Size(71, 13)
        Me.LabelDate.TabIndex = 2
        Me.LabelDate.Text = "Time To Start"
        '
        'LabelUserName
        '
        Me.LabelUserName.AutoSize = True
        Me.LabelUserName.Enabled = False
        Me.LabelUserName.Location = New System.Drawing.Point(32, 83)
        Me.LabelUserName.Name = "LabelUserName"
        Me.LabelUserName.Size = New System.Drawing.Size(63, 13)
        Me.LabelUserName.TabIndex = 6
        Me.LabelUserName.Text = "User Name:"
        '
        'cboUserName
        '
        Me.cboUserName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUserName.Enabled = False
        Me.cboUserName.FormattingEnabled = True
        Me.cboUserName.Location = New System.Drawing.Point(101, 80)
        Me.cboUserName.Name = "cboUserName"
        Me.cboUserName.Size = New System.Drawing.Size(208, 21)
        Me.cboUserName.Sorted = True
        Me.cboUserName.TabIndex = 7
        '
        'LabelPassword
        '
        Me.LabelPassword.AutoSize = True
        Me.LabelPassword.Enabled = False
        Me.LabelPassword.Location = New System.Drawing.Point(14, 110)
        Me.LabelPassword.Name = "LabelPassword"
        Me.LabelPassword.Size = New System.Drawing.Size(81, 13)
        Me.LabelPassword.TabIndex = 8
        Me.LabelPassword.Text = "User Password:"
        '
        'txtUserPassword
        '
        Me.txtUserPassword.Enabled = False
        Me.txtUserPassword.Location = New System.Drawing.Point(101, 107)
        Me.txtUserPassword.Name = "txtUserPassword"
        Me.txtUserPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUserPassword.Size = New System.Drawing.Size(208, 20)
        Me.txtUserPassword.TabIndex = 9
        '
        'cmdCreateScheduledTask
        '
        Me.cmdCreateScheduledTask.Location = New System.Drawing.Point(140, 284)
        Me.cmdCreateScheduledTask.Name = "cmdCreateScheduledTask"
        Me.cmdCreateScheduledTask.Size = New System.Drawing.Size(199, 37)
        Me.cmdCreateScheduledTask.TabIndex = 10
        Me.cmdCreateScheduledTask.Text = "Create Scheduled Task"
        Me.cmdCreateScheduledTask.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cboRunEvery)
        Me.GroupBox1.Controls.Add(Me.dpDate)
        Me.GroupBox1.Controls.Add(Me.LabelDate)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(327, 106)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Date, Time and Action"
        '
        'cboRepetition
        '
        Me.cboRepetition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRepetition.FormattingEnabled = True
        Me.cboRepetition.Items.AddRange(New Object() {"Once", "Daily", "Hourly"})
        Me.cboRepetition.Location = New System.Drawing.Point(122, 36)
        Me.cboRepetition.Name = "cboRepetition"
        Me.cboRepetition.Size = New System.Drawing.Size(126, 21)
        Me.cboRepetition.TabIndex = 12
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(49, 39)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(55, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Repetition"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rbUseNameAndPassword)
        Me.GroupBox2.Controls.Add(Me.rbUseSystem)
        Me.GroupBox2.Controls.Add(Me.cboUserName)
        Me.GroupBox2.Controls.Add(Me.txtUserPassword)
        Me.GroupBox2.Controls.Add(Me.LabelUserName)
        Me.GroupBox2.Controls.Add(Me.LabelPassword)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 124)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(327, 149)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Credentials"
        '
        'rbUseNameAndPassword
        '
        Me.rbUseNameAndPassword.AutoSize = True
        Me.rbUseNameAndPassword.Location = New System.Drawing.Point(21, 57)
        Me.rbUseNameAndPassword.Name = "rbUseNameAndPassword"
        Me.rbUseNameAndPassword.Size = New System.Drawing.Size(148, 17)
        Me.rbUseNameAndPassword.TabIndex = 6
        Me.rbUseNameAndPassword.Text = "User Name and Password"
        Me.rbUseNameAndPassword.UseVisualStyleBackColor = True
        '
        'rbUseSystem
        '
        Me.rbUseSystem.AutoSize = True
        Me.rbUseSystem.Checked = True
        Me.rbUseSystem.Location = New System.Drawing.Point(21, 19)
        Me.rbUseSystem.Name = "rbUseSystem"
        Me.rbUseSystem.Size = New System.Drawing.Size(134, 17)
        Me.rbUseSystem.TabIndex = 5
        Me.rbUseSystem.TabStop = True
        Me.rbUseSystem.Text = "Use SYSTEM Account"
        Me.rbUseSystem.UseVisualStyleBackColor = True
        '
        'cmdDeleteTask
        '
        Me.cmdDeleteTask.Location = New System.Drawing.Point(12, 284)
        Me.cmdDeleteTask.Name = "cmdDeleteTask"
        Me.cmdDeleteTask.Size = New System.Drawing.Size(113, 37)
        Me.cmdDeleteTask.TabIndex = 13
        Me.cmdDeleteTask.Text = "Delete Task"
        Me.cmdDeleteTask.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cboRepetition)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.Location = New System.Drawing.Point(416, 35)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(440, 207)
        Me.GroupBox3.TabIndex = 14
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "GroupBox3"
        '
        'cboRunEvery
        '
        Me.cboRunEvery.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRunEvery.FormattingEnabled = True
        Me.cboRunEvery.Items.AddRange(New Object() {"5", "10", "15", "30", "60", "90", "120"})
        Me.cboRunEvery.Location = New System.Drawing.Point(101, 54)
        Me.cboRunEvery.Name = "cboRunEvery"
        Me.cboRunEvery.Size = New System.Drawing.Size(68, 21)
        Me.cboRunEvery.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 57)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Run Every"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(175, 59)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Minutes"
        '
        'frmScheduleAuto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(356, 341)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.cmdDeleteTask)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCreateScheduledTask)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmScheduleAuto"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Schedule Auto Read And Send Mode"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents LabelDate As System.Windows.Forms.Label
    Friend WithEvents LabelUserName As System.Windows.Forms.Label
    Friend WithEvents cboUserName As System.Windows.Forms.ComboBox
    Friend WithEvents LabelPassword As System.Windows.Forms.Label
    Friend WithEvents txtUserPassword As System.Windows.Forms.TextBox
    Friend WithEvents cmdCreateScheduledTask As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents rbUseNameAndPassword As RadioButton
    Friend WithEvents rbUseSystem As RadioButton
    Friend WithEvents cmdDeleteTask As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents cboRepetition As ComboBox
    Friend WithEvents Timer1 As Timer
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cboRunEvery As ComboBox
    Friend WithEvents Label2 As Label
End Class
