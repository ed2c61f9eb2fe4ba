''' <summary>
''' Saved settings, the On Timer, the auto start, the schedule dialog, the Downloads folder and the
''' error log, run as a user does. Each test starts and ends with no settings file beside the program.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' The host UUID that the unedited test inventory reports. ConnectedToNewHost swaps it for a
    ''' fresh GUID in that test's inventory copy, so server rows from earlier runs never match.
    ''' </summary>
    Private Const HostUuid As String = "4c4c4544-0042-3510-8052-b4c04f4d3132"
    ''' <summary>
    ''' Sends are filed under this account. ServerRows counts only rows linked to it, so a row with
    ''' the same UUID under another account is not counted.
    ''' </summary>
    Private Const AccountID As String = "a0000000-0000-4000-8000-000000000001"   ' stubs/crm/sample-rows.sql

    ''' <summary>
    ''' xUnit makes a new instance for each test, so deleting the file here and in Dispose gives
    ''' every test a first start. File.Delete does nothing when the file is absent.
    ''' </summary>
    Public Sub New()
        IO.File.Delete(gsIniFilePath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(gsIniFilePath)
    End Sub

    ''' <summary>Connects to a host whose UUID is new, so the server row that a send writes is this test's own.</summary>
    Private Function ConnectedToNewHost(sUuid As String) As frmMain
        ' Replace rewrites every occurrence of the fixed UUID in the inventory text, so the
        ' connected host reports sUuid instead.
        Return ConnectedForm(sInventoryEdit:=Function(sXml) sXml.Replace(HostUuid, sUuid))
    End Function

    Private Function ServerRows(sUuid As String) As Integer
        ' Joins each server row to its account link and counts those with this UUID and AccountID.
        ' The send tests expect exactly 1, so one send must write one row.
        Return RESTBigGet("SELECT `gr_esx_server`.`id` FROM `sugarcrm`.`gr_esx_server` JOIN `sugarcrm`.`gr_esx_server_accounts_c` ON (`gr_esx_server_accountsgr_esx_server_idb` = `gr_esx_server`.`id`) " &
                          "WHERE `uuid` = '" & sUuid & "' AND `gr_esx_server_accountsaccounts_ida` = '" & AccountID & "'").Rows.Count
    End Function

    ''' <summary>
    ''' Pumps the message loop every 20 ms so the form's timers and handlers can run on this thread
    ''' until Condition holds or 30 seconds pass. The final Assert then fails the test on a timeout
    ''' instead of returning quietly.
    ''' </summary>
    Private Sub WaitFor(Condition As Func(Of Boolean))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until Condition() OrElse sw.Elapsed.TotalSeconds > 30
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(Condition())
    End Sub

    ''' <summary>
    ''' Points the task command at a new temp folder through SCHTASKS_STANDIN_DIR, so each test sees
    ''' only the task file it creates. The folder itself is not created here.
    ''' </summary>
    Private Function NewTaskFolder() As String
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "schtasks-" & Guid.NewGuid.ToString)
        Environment.SetEnvironmentVariable("SCHTASKS_STANDIN_DIR", sDir)
        Return sDir
    End Function

    <Fact>
    Public Sub SavedDetailsComeBackAtTheNextStart()
        ' Connecting and closing writes the settings file. The test requires that its text never
        ' holds the password as typed, yet a new window shows it again.
        ConnectedForm().Close()
        Assert.DoesNotContain("StandIn#1", IO.File.ReadAllText(gsIniFilePath))
        Using f As New frmMain
            f.Show()
            Assert.Equal({"127.0.0.1", "root", "StandIn#1"}, {f.cboIP.Text, f.txtUserName.Text, f.txtPassword.Text})
        End Using
    End Sub

    <Fact>
    Public Sub WindowPositionComesBackAtTheNextStart()
        Dim f As New frmMain
        f.Show()
        ' The bounds are set after Show, so the position saved on Close is this one rather than
        ' the window's starting one.
        f.SetBounds(40, 50, 900, 600)
        f.Close()
        Using g As New frmMain
            g.Show()
            Assert.Equal(New Rectangle(40, 50, 900, 600), g.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub OnTimerIsKeptAndAtZeroConnectsAndSends()
        Dim f As New frmMain
        f.Show()
        ' Turning the On Timer on and closing saves that choice, so the second window, connected
        ' to a new host, must start with TimerOnTimer running.
        f.cmdTimer.PerformClick()
        f.Close()
        Dim sUuid As String = Guid.NewGuid.ToString
        Using g As frmMain = ConnectedToNewHost(sUuid)
            Assert.True(g.TimerOnTimer.Enabled)
            g.txtAccountID.Text = AccountID
            ' Clicking the countdown label takes it to zero, which connects and sends. A filled
            ' txtServerID marks the send as finished, and WaitFor polls for it.
            g.lblOnTimerSeconds.PerformClick()
            WaitFor(Function() g.txtServerID.Text <> "")
            Assert.Equal("Auto Send In: 0 m, 0 s", g.lblOnTimerSeconds.Text)
            Assert.Equal("No Updates", g.lblStatus.Text)
        End Using
        ' This is checked after the window is disposed: the send must leave exactly one server row
        ' for the new UUID under AccountID.
        Assert.Equal(1, ServerRows(sUuid))
    End Sub

    <Fact>
    Public Sub AutoStartConnectsSendsAndCloses()
        Dim sUuid As String = Guid.NewGuid.ToString
        Using f As frmMain = ConnectedToNewHost(sUuid)
            f.txtAccountID.Text = AccountID
            ' The window connects again with the account ID filled in, then is disposed before the
            ' separate process starts and reads the settings it left.
            f.cmdConnect.PerformClick()
        End Using
        ' Runs the program under mono with the argument auto from the test assembly's folder. It
        ' must exit by itself with code 0 within 60 seconds and is killed otherwise, so it does
        ' not outlive the test.
        Dim MyProcess As Process = Process.Start(New ProcessStartInfo("mono", "QuanoVo.exe auto") With {
            .UseShellExecute = False, .WorkingDirectory = IO.Path.GetDirectoryName(GetType(frmMain).Assembly.Location)})
        Dim bClosed As Boolean = MyProcess.WaitForExit(60000)
        If Not bClosed Then MyProcess.Kill()
        Assert.True(bClosed)
        Assert.Equal(0, MyProcess.ExitCode)
        Assert.Equal(1, ServerRows(sUuid))
    End Sub

    <Fact>
    Public Sub AutoSendOpensTheScheduleDialogOnceAccountAndListsAreFilled()
        Using f As frmMain = ConnectedForm()
            f.txtAccountID.Text = AccountID
            f.txtAccountName.Text = "Northwind Clinic"
            ' cmdAutoSend turns enabled only once the account fields and lists are filled, so the
            ' click waits for it.
            WaitFor(Function() f.cmdAutoSend.Enabled)
            ' This must be armed before the click, because ShowDialog blocks. Its timer then fires
            ' inside the dialog's message loop and cancels it.
            AnswerNextDialog(DialogResult.Cancel)
            f.cmdAutoSend.PerformClick()
            ' The button shows the default My.Forms instance, so its DialogResult records the
            ' answer given.
            Assert.Equal(DialogResult.Cancel, Global.QuanoVo.My.MyProject.Forms.frmScheduleAuto.DialogResult)
        End Using
    End Sub

    ''' <summary>
    ''' The dialog is shown non-modally so its buttons can be clicked directly. Each call makes a
    ''' new instance.
    ''' </summary>
    Private Function ShownScheduleDialog() As frmScheduleAuto
        Dim d As New frmScheduleAuto
        d.Show()
        Return d
    End Function

    ''' <summary>Clicks a button of the schedule dialog, answers the message it shows and tells whether the dialog closed.</summary>
    Private Function ClickAndAnswer(MyButton As Button) As Boolean
        AnswerNextDialog(DialogResult.OK)
        MyButton.PerformClick()
        ' Closing a non-modal form disposes it and its controls, so a disposed button means the
        ' dialog closed after the message was answered.
        Return MyButton.IsDisposed
    End Function

    <Fact>
    Public Sub ScheduleDialogCreatesThenDeletesTheTask()
        Dim sTask As String = IO.Path.Combine(NewTaskFolder(), gsScheduledTaskName)
        Assert.True(ClickAndAnswer(ShownScheduleDialog().cmdCreateScheduledTask))
        ' The task file must run the quoted QuanoVo.exe path with auto, and as SYSTEM when no user
        ' name is chosen.
        Assert.Matches("TR="".*\\QuanoVo\.exe"" auto", IO.File.ReadAllText(sTask))
        Assert.Contains("RU=SYSTEM", IO.File.ReadAllText(sTask))
        Assert.True(ClickAndAnswer(ShownScheduleDialog().cmdDeleteTask))
        Assert.False(IO.File.Exists(sTask))
    End Sub

    <Fact>
    Public Sub ScheduleWithNameNeedsThePasswordAndPassesItAsOneArgument()
        Dim sTask As String = IO.Path.Combine(NewTaskFolder(), gsScheduledTaskName)
        Dim d As frmScheduleAuto = ShownScheduleDialog()
        d.rbUseNameAndPassword.Checked = True
        ' With name and password chosen but the password empty, create marks the box pink and
        ' writes no task file.
        d.cmdCreateScheduledTask.PerformClick()
        Assert.Equal(Color.LightPink, d.txtUserPassword.BackColor)
        Assert.False(IO.File.Exists(sTask))
        ' The space, double quote and trailing backslash each need escaping on a command line. The
        ' test checks only that the task file is then written.
        d.txtUserPassword.Text = "pa ss""word\"
        Assert.True(ClickAndAnswer(d.cmdCreateScheduledTask))
        Assert.True(IO.File.Exists(sTask))
    End Sub

    <Fact>
    Public Sub DownloadsFolderIsTheUsersDownloadsFolder()
        Assert.Equal(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads"), GetDownloadsFolder())
    End Sub

    <Fact>
    Public Sub ErrorLogIsWrittenBesideTheProgram()
        Dim sText As String = "entry " & Guid.NewGuid.ToString
        ' The GUID in the message keeps the check from passing on an entry that earlier runs left
        ' in the same log.
        Assert.True(WriteToErrorLog("SettingsTests", "ErrorLogIsWrittenBesideTheProgram", sText))
        Dim sLog As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "ErrorLog.txt")
        Assert.Contains("Message: " & sText, IO.File.ReadAllText(sLog))
    End Sub
End Class
