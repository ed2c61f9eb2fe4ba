Option Explicit On
Imports System.IO
Imports EvteTo.Vim
Imports Microsoft.Win32.TaskScheduler

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the confirmation question for the action, then, only on Yes, calls DoSomethingToVM
    ''' with the Text of each selected row. That Text is the VM name from LoadTheList. An action
    ''' that is not listed leaves the question empty, but the box still appears.
    ''' </summary>
    Private Sub DoSomethingWithSelectedRow(WhatToDo As ActionToDo)
        Dim sQuestion As String
        Try
            sQuestion = ""
            Select Case WhatToDo
                Case ActionToDo.PowerOff_VM : sQuestion = "Are you sure you want to Power OFF"
                Case ActionToDo.PowerOn_VM : sQuestion = "Are you sure you want to Power ON"
                Case ActionToDo.Reboot_VM : sQuestion = "Are you sure you want to Reboot"
                Case ActionToDo.GracefulShutDown_VM : sQuestion = "Are you sure you want to Gracefull Shut Down"
                Case ActionToDo.MountEvteToTools_VM : sQuestion = "Are you sure you want to Mount EvteTo Tools"
                Case ActionToDo.UnMountEvteToTools_VM : sQuestion = "Are you sure you want to UnMount EvteTo Tools"
                Case ActionToDo.Standby_VM : sQuestion = "Are you sure you want to Standby (Sleep)"
                Case ActionToDo.ColdBoot_VM : sQuestion = "Are you sure you want to Cold Boot (Hard Reboot)"
            End Select

            If MsgBox(sQuestion, MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                If lstVMs.SelectedItems.Count > 0 Then
                    ' The catch is outside the loop, so an exception from one VM stops the
                    ' remaining selected VMs.
                    For Each itm As ListViewItem In lstVMs.SelectedItems
                        DoSomethingToVM(itm.Text, WhatToDo)
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MountOrUnMountEvteToTools", ex.Message, Erl())
        End Try
    End Sub

    ''' <summary>
    ''' Each menu handler only chooses the action; confirmation and the per-VM loop are shared in
    ''' DoSomethingWithSelectedRow.
    ''' </summary>
    Private Sub PutInStandbySleepToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PutInStandbySleepToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.Standby_VM)
    End Sub

    Private Sub RestartVMToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestartVMToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.Reboot_VM)
    End Sub

    Private Sub ColdBootHardRebootToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ColdBootHardRebootToolStripMenuItem.Click
        DoSomethingWithSelectedRow(ActionToDo.ColdBoot_VM)
    End Sub


    ''' <summary>
    ''' Lists, for every VM, the references in RecentTask, with the reference type as the first
    ''' column and its value as the second. No other task details are fetched.
    ''' </summary>
    Private Sub LoadListOfEvents()
        Try
            Dim oVMs As List(Of EntityViewBase)
            Dim oVM As VirtualMachine
            Dim oTask As ManagedObjectReference
            Dim lvi As ListViewItem

            lstEvents.Items.Clear()
            SetStatus("Loading Events...", Color.Yellow)

            oVMs = moClient.FindEntityViews(GetType(VirtualMachine), Nothing, Nothing, Nothing)
            For Each oVM In oVMs
                For Each oTask In oVM.RecentTask
                    lvi = New ListViewItem With {.Text = oTask.Type}
                    lvi.SubItems.Add(oTask.Value)
                    lstEvents.Items.Add(lvi)
                Next

            Next
            ' The count is taken before colouring, so it covers every row added.
            lblEvenCount.Text = CStr(lstEvents.Items.Count)
            ColorTheList(lstEvents)
            SetStatus("Loaded Events")

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LoadTheList", ex.Message, Erl())
        Finally

            ' Resets the cursor even when loading fails.
            MouseGo(Me)
        End Try


    End Sub

    Private Sub cmdRefreshEventList_Click(sender As Object, e As EventArgs) Handles cmdRefreshEventList.Click
        LoadListOfEvents()
    End Sub

    Private Function DownloadAndUpdate() As Boolean
        Dim DoUpdate As Boolean
        Dim sSavedAs As String


        DoUpdate = False

        Try


            Me.Cursor = Cursors.WaitCursor

            ' Uses a fixed file name in the downloads folder. An older copy is deleted first, so
            ' the existence check after the download reflects only this download.
            sSavedAs = GetDownloadsFolder() & "\RENRAVO-ESXi-Install.exe"

            If File.Exists(sSavedAs) Then
                File.Delete(sSavedAs)
            End If

            SetStatus("Downloading Update...", Color.Yellow)
            Dim client As New System.Net.WebClient
            ' The URL comes from the UpdateUrl entry in the executable's own config file. A
            ' missing entry makes the lookup return Nothing, and the resulting exception is caught
            ' and logged.
            client.DownloadFile(System.Configuration.ConfigurationManager.OpenExeConfiguration(GetType(frmMain).Assembly.Location).AppSettings.Settings("UpdateUrl").Value, sSavedAs)
            client.Dispose()
            Wait(1)

            If File.Exists(sSavedAs) Then
                SetStatus("Running Downloaded File...", Color.Yellow)
                ' Shell starts the installer without waiting for it. End then stops this whole
                ' application at once, so this function only ever returns False, when the download
                ' did not produce the file or threw.
                Shell(sSavedAs, AppWinStyle.NormalFocus)
                DoUpdate = True
                End
            End If


        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DownloadAndUpdate", ex.Message, Erl())
        End Try

        Return DoUpdate

    End Function


    Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
        DownloadAndUpdate()
    End Sub

    ''' <summary>
    ''' On each tick the button colour is refreshed from the scheduled task first. The button is
    ''' then enabled when both account fields are filled and the VM, datastore and sensor lists all
    ''' have rows, or when the task already exists.
    ''' </summary>
    Private Sub TimerAutoSend_Tick(sender As Object, e As EventArgs) Handles TimerAutoSend.Tick
        Dim bEnable As Boolean
        Try
            'Task Sched
            CheckAutoSendTaskExistance()

            bEnable = False
            If txtAccountID.Text <> "" And txtAccountName.Text <> "" Then
                If lstVMs.Items.Count > 0 And lstDataStore.Items.Count > 0 And lstSensors.Items.Count > 0 Then
                    bEnable = True
                End If
            End If
            If bEnable Then
                cmdAutoSend.Enabled = True
            Else
                ' The green colour set by CheckAutoSendTaskExistance serves as the flag that the
                ' task exists, so the button stays usable even with empty lists.
                If cmdAutoSend.BackColor = Color.LightGreen Then
                    cmdAutoSend.Enabled = True
                Else
                    cmdAutoSend.Enabled = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CheckAutoSendTaskExistance()
        Try


            Using ts As New TaskService
                'if Schedule task does't exists
                Dim oTask As Microsoft.Win32.TaskScheduler.Task = ts.GetTask("\" & gsScheduledTaskName)
                If oTask Is Nothing Then
                    'not found
                    cmdAutoSend.BackColor = SystemColors.ButtonFace
                Else
                    'Found
                    cmdAutoSend.BackColor = Color.LightGreen
                End If

            End Using
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdAutoSend_Click(sender As Object, e As EventArgs) Handles cmdAutoSend.Click
        Try
            ' Opens the schedule dialog modally; this form waits until the dialog closes.
            frmScheduleAuto.ShowDialog()
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "cmdAutoSend_Click", ex.Message, Erl())
        End Try
    End Sub

    ''' <summary>
    ''' Runs schtasks.exe from the system folder to force-delete the named task. Returns True only
    ''' when the process ran and wrote something to standard output, which is handed back through
    ''' sReturn. Standard error is not captured.
    ''' </summary>
    Public Function DeleteAutoStartTask(ByRef sReturn As String, sTaskName As String) As Boolean
        Dim bReturn As Boolean
        Dim sProc As String
        Dim sArguments As String
        bReturn = False

        Try

            sProc = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\SCHTASKS.exe"
            ' Quotes are stripped from the name so it stays inside one quoted argument, e.g. My
            ' Task gives /Delete /F /TN "My Task".
            sArguments = " /Delete /F /TN """ & Replace(sTaskName, """", "") & """"

            If RunMyProcessAndReturnText(sProc, sArguments, sReturn) Then
                If sReturn = "" Then
                    'Nothing returned.
                Else
                    'something going on.
                    bReturn = True
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DeleteAutoScheduledTask", ex.Message, Erl())
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Starts the process, reads all of its standard output into sTextReturned, then waits up to
    ''' the timeout. Returns True once that has happened, whatever the exit code.
    ''' </summary>
    Public Function RunMyProcessAndReturnText(sProcToRun As String,
                                               sArgument As String,
                                               ByRef sTextReturned As String,
                                               Optional TimeOutInSeconds As Long = 5,
        Optional bUseShell As Boolean = False,
        Optional sWorkingDirectory As String = "") As Boolean
        ' This function will launch a process and return text from the screen,
        ' like from commandline by calling the output of the process.
        Dim pi As System.Diagnostics.ProcessStartInfo
        Dim proCmd As System.Diagnostics.Process
        Dim bReturn As Boolean

        bReturn = False
        Try

            ' The timeout is converted from seconds to milliseconds in place: the default 5
            ' becomes 5000.
            TimeOutInSeconds = TimeOutInSeconds * 1000

            pi = New System.Diagnostics.ProcessStartInfo

            pi.FileName = sProcToRun
            If sWorkingDirectory.Trim <> "" Then
                pi.WorkingDirectory = sWorkingDirectory
            End If

            ' Redirecting output requires UseShellExecute False; passing bUseShell True makes
            ' Process.Start throw, and the catch turns that into False.
            pi.UseShellExecute = bUseShell
            pi.Arguments = sArgument
            pi.RedirectStandardOutput = True
            pi.RedirectStandardError = False
            pi.WindowStyle = ProcessWindowStyle.Normal
            pi.CreateNoWindow = True
            proCmd = System.Diagnostics.Process.Start(pi)

            ' ReadToEnd returns only when the process closes its output, so the timed wait below
            ' only limits the time after that.
            sTextReturned = proCmd.StandardOutput.ReadToEnd
            proCmd.WaitForExit(CInt(TimeOutInSeconds))

            proCmd.Dispose()
            proCmd = Nothing

            bReturn = True

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "RunMyProcessAndReturnText" & vbNewLine &
                                    "FileName: " & sProcToRun & vbNewLine &
                                    "Arguments: " & sArgument,
                                    ex.Message, Erl())
            bReturn = False

        Finally

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Registers a task named gsScheduledTaskName in the root folder that runs this executable with
    ''' the argument auto. It runs at the highest run level under the interactive token. Returns
    ''' False, after showing and logging the error, when registration fails.
    ''' </summary>
    Private Function CreateAutoStartTask() As Boolean
        Dim bReturn As Boolean

        bReturn = False

        Try

            Using ts As TaskService = New TaskService()

                Dim td As TaskDefinition = ts.NewTask()
                td.Principal.RunLevel = TaskRunLevel.Highest
                'NOTE: AllowDemandStart must be true in order to run task immediatley when button is clicked
                td.Settings.AllowDemandStart = True
                td.RegistrationInfo.Description = "Run RENRAVO-ESXi every hour of every day and send info to SugarCRM server."

                td.Principal.LogonType = TaskLogonType.InteractiveToken

                td.Actions.Add(New ExecAction(My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe", "auto", Nothing))

                ' The trigger fires every day, and the repetition reruns the task every hour for a
                ' day. Together they give hourly runs.
                Dim tt As DailyTrigger = New DailyTrigger(1)

                Dim rp As RepetitionPattern = New RepetitionPattern(TimeSpan.FromHours(1), TimeSpan.FromDays(1), True)
                tt.Repetition = rp


                td.Triggers.Add(tt)
                ts.RootFolder.RegisterTaskDefinition(gsScheduledTaskName, td)

            End Using

            bReturn = True

        Catch ex As Exception
            MsgBox(ex.Message)
            WriteToErrorLog(msModuleName, "CreateAutoStartTask", ex.Message, Erl())
        End Try


        Return bReturn

    End Function

    Private Sub cmdErrorLog_Click(sender As Object, e As EventArgs) Handles cmdErrorLog.Click
        Dim sPath As String
        Try

            sPath = My.Application.Info.DirectoryPath & "\ErrorLog.txt"
            ' Opens the log file with its associated program; any error, such as the file not
            ' existing yet, is ignored.
            Process.Start(sPath, "")

        Catch ex As Exception

        End Try

    End Sub

    Private Sub LabelCustomer_Click(sender As Object, e As EventArgs)
        MsgBox(GenerateSugarID())
    End Sub

    Private Sub lblUuid_Click(sender As Object, e As EventArgs) Handles lblUuid.Click
        ' InputBox is used to show the UUID prefilled so it can be copied; the returned text is
        ' discarded.
        InputBox("UUID", , lblUuid.Text)
    End Sub

    Private Sub lstSensors_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSensors.SelectedIndexChanged

    End Sub

    Private Sub RemoveUnconfiguredDisks()
        Try
            ' ToArray takes a snapshot so rows can be removed while looping. Column 2 is the
            ' sensor name, as GetServerInfo fills it.
            For Each itm As ListViewItem In lstSensors.Items.Cast(Of ListViewItem).ToArray()
                If itm.SubItems(2).Text.Contains("Unconfigured Disk") Then
                    itm.Remove()
                End If
            Next
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "RemoveUnconfiguredDisks", ex.Message, Erl())
        End Try
    End Sub

    Private Sub ToolStripStatusLabel9_Click(sender As Object, e As EventArgs) Handles ToolStripStatusLabel9.Click
        RemoveUnconfiguredDisks()
    End Sub

    Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click
        ClearTheForm()
    End Sub

    Private Sub cmdTimer_Click(sender As Object, e As EventArgs) Handles cmdTimer.Click
        TimerOnTimer.Enabled = Not TimerOnTimer.Enabled
        ' Saved as the text of the Boolean, which frmMain_Load compares with CStr(True) to restore
        ' the setting.
        WriteIni("Settings", "OnTimer", CStr(TimerOnTimer.Enabled))
    End Sub

    Private Sub TimerVersion_Tick(sender As Object, e As EventArgs) Handles TimerVersion.Tick
        Try
            ' Counts down once per tick. At zero the counter is reset to 60 and a new version is
            ' checked for, and only then are the banner and the update countdown started.
            miVersion = miVersion - 1

            If miVersion <= 0 Then
                TimerVersion.Enabled = False
                miVersion = 60

                If CheckForNewVersion() Then
                    'found a new file.
                    lblNewVersionSeperator.Visible = True
                    lblNewVersionText.Visible = True
                    lblUpdatingIn.Visible = True
                    TimerDoUpdate.Enabled = True
                End If
            End If

            ' While the banner is visible, its colour alternates between Gold and LemonChiffon on
            ' each tick, making it blink.
            If lblNewVersionText.Visible Then
                If lblNewVersionText.BackColor = Color.Gold Then
                    lblNewVersionText.BackColor = Color.LemonChiffon
                Else
                    lblNewVersionText.BackColor = Color.Gold
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "TimerVersion_Tick", ex.Message, Erl())
        Finally
            ' Runs in Finally, so the timer is restarted even after the check fails.
            TimerVersion.Enabled = True
        End Try
    End Sub

    Private Sub TimerOnTimer_Tick(sender As Object, e As EventArgs) Handles TimerOnTimer.Tick
        Try
            ' Starts from 3600 set in frmMain_Load. At zero the counter is reset and a full
            ' connect and send run, as with the auto argument.
            miOnTimerSeconds = miOnTimerSeconds - 1
            lblOnTimerSeconds.Text = "Auto Send In: " & SecondsToText(miOnTimerSeconds, UpToUnit.Minutes)

            If miOnTimerSeconds <= 0 Then
                TimerOnTimer.Enabled = False
                miOnTimerSeconds = 3600
                DoTheFullConnect()
                cmdSendToServer_Click(Nothing, Nothing)

            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "TimerOnTimer_Tick", ex.Message, Erl())
        Finally
            TimerOnTimer.Enabled = True
        End Try
    End Sub

    Private Sub lblOnTimerSeconds_Click(sender As Object, e As EventArgs) Handles lblOnTimerSeconds.Click
        ' Clicking the label makes the send happen after three more ticks.
        miOnTimerSeconds = 3
    End Sub

    Private Sub TimerDoUpdate_Tick(sender As Object, e As EventArgs) Handles TimerDoUpdate.Tick
        Try
            ' Starts from the 60 set in frmMain_Load and runs only once a new version was found.
            ' At zero the timer is stopped for good before DownloadAndRunUpdate is called.
            miUpdatingInSeconds = miUpdatingInSeconds - 1
            lblUpdatingIn.Text = "Updating In: " & miUpdatingInSeconds

            If miUpdatingInSeconds <= 0 Then
                'stop the updating timer grab and close.
                TimerDoUpdate.Enabled = False
                DownloadAndRunUpdate()
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "TimerDoUpdate_Tick", ex.Message, Erl())
        End Try
    End Sub
    Private Sub LoadLicenseInfo()
        Try

            lstLicenses.Items.Clear()

            Dim oLicMgr As LicenseManager
            oLicMgr = moClient.GetView(moClient.ServiceContent.LicenseManager, Nothing)
            Dim oList1 As LicenseManagerLicenseInfo()
            oList1 = oLicMgr.Licenses
            For Each licInd As LicenseManagerLicenseInfo In oList1

                Dim lvItem As ListViewItem = New ListViewItem
                ' The whole row takes the BackColor that ReturnExpirationDate sets through its
                ' ByRef argument. Visual Basic copies the value back into the property after the
                ' call.
                lvItem.UseItemStyleForSubItems = True
                lvItem.Text = licInd.Name.ToString
                lvItem.SubItems.Add(licInd.LicenseKey.ToString)
                lvItem.SubItems.Add(ReturnExpirationDate(licInd, lvItem.BackColor))

                lstLicenses.Items.Add(lvItem)

            Next licInd

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LoadLicenseInfo", ex.Message, Erl())
        End Try

    End Sub


    ''' <summary>
    ''' Returns the text of the first expirationdate or count_disabled property it finds, and an
    ''' empty string when neither is present.
    ''' </summary>
    Public Function ReturnExpirationDate(ByRef lic As LicenseManagerLicenseInfo, ByRef BackColor As Color) As String
        'This will determine what kind of lic card it is and then return the date or evals
        Dim sReturn As String
        sReturn = ""
        Try

            For Each prop As KeyAnyValue In lic.Properties

                If prop.Key.ToString.ToLower = "expirationdate" Then
                    sReturn = Format(prop.Value, "yyyy-MM-dd HH:mm:ss")
                    Dim theDate As Date

                    theDate = CDate(sReturn)
                    Dim DaysLeft As Integer
                    ' DateDiff counts whole hours from the current UTC time to the expiration.
                    ' 1416 or more gives green and fewer gives pink, e.g. 2000 hours ahead is
                    ' green, while 100 hours or a past date is pink.
                    DaysLeft = CInt(DateDiff(DateInterval.Hour, Now.ToUniversalTime, theDate))
                    If DaysLeft >= 1416 Then
                        BackColor = Color.LightGreen
                    Else
                        BackColor = Color.LightPink
                    End If

                    Exit For

                ElseIf prop.Key.ToString.ToLower = "count_disabled" Then
                    'This is eval. 
                    sReturn = "3000-12-31 23:59:59"
                    Exit For

                End If
            Next 'prop

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ReturnExpirationDate", ex.Message, Erl())
        End Try
        Return sReturn
    End Function

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are disposed only on an explicit dispose; the base class is always
            ' disposed in Finally.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
