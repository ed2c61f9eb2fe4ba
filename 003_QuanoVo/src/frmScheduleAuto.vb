Option Explicit On
Option Strict Off
Imports System.Text
Public Class frmScheduleAuto
    '******************************************************
    'Name: frmScheduleAuto
    'Purpose:  This Screen Will Get The User To Schedule The Auto Mode
    '******************************************************
    Dim msModuleName As String = "frmScheduleShutDown"
    Private Sub frmScheduleShutDown_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            PopulateUsersComboBox()

            ' Runs after PopulateUsersComboBox, which sets index 0, so index 2 ("Hourly") wins.
            ' Index 4 of cboRunEvery is 60 minutes.
            cboRepetition.SelectedIndex = 2
            cboRunEvery.SelectedIndex = 4
            ' The start is five minutes ahead, so the first run is still in the future. Only HH:mm
            ' is used.
            dpDate.Value = Format(DateAdd(DateInterval.Minute, 5, Now()), "yyyy-MM-dd HH:mm:ss")


        Catch ex As Exception
            WriteToErrorLog(msModuleName, "frmScheduleShutDown_Load", ex.Message, Erl)

        End Try
    End Sub
    Private Sub PopulateUsersComboBox()
        Try

            ' Populate the Users combo box 
            cboRepetition.SelectedIndex = 0

            ' Create a ManagementObjectSearcher object 
            Dim searcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_UserAccount")


            ' Get the user accounts 
            For Each userAccount As System.Management.ManagementObject In searcher.Get()
                ' Add the user name to the combo box 
                cboUserName.Items.Add(userAccount("Domain").ToString() & "\" & userAccount("Name").ToString())
            Next

            ' The current user is preselected only on an exact text match. Otherwise nothing is
            ' selected and the account text is empty.
            For i As Integer = 0 To cboUserName.Items.Count - 1
                If cboUserName.Items(i).ToString = My.User.Name Then
                    cboUserName.SelectedIndex = i
                    Exit For

                End If
            Next

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "PopulateUsersComboBox", ex.Message, Erl)

        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    Function GetDomainName() As String
        ' Returns The Domain ="" If The User Computer Is Stand Alone
        Dim sReturn As String = ""

        Try

            Dim d As System.DirectoryServices.ActiveDirectory.Domain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain()
            Dim i As Integer = InStr(d.Name, ".")
            If i > 0 Then
                ' Keeps only the first label, so corp.example.com becomes corp.
                sReturn = d.Name.Substring(0, InStr(d.Name, ".") - 1)
            Else
                sReturn = d.Name
            End If


        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GetDomainName", ex.Message, Erl)

        End Try

        Return sReturn

    End Function
    Private Sub rbUseNameAndPassword_CheckedChanged(sender As Object, e As EventArgs) Handles rbUseNameAndPassword.CheckedChanged
        LabelUserName.Enabled = rbUseNameAndPassword.Checked
        LabelPassword.Enabled = rbUseNameAndPassword.Checked
        cboUserName.Enabled = rbUseNameAndPassword.Checked
        txtUserPassword.Enabled = rbUseNameAndPassword.Checked
    End Sub

    Private Function ValidateControls() As Boolean
        ' Validates The Controls On The Screen
        Dim bReturn As Boolean = False

        Try
            Dim iCount As Integer = 0
            ' Only the password is checked. The account name is not.
            If rbUseNameAndPassword.Checked Then
                If txtUserPassword.Text.Trim = "" Then
                    iCount += 1
                    txtUserPassword.BackColor = Color.LightPink

                Else
                    txtUserPassword.BackColor = SystemColors.Window
                End If


            End If


            bReturn = iCount = 0

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ValidateControls", ex.Message, Erl)

        End Try

        Return bReturn

    End Function

    Private Sub cmdCreateScheduledTask_Click(sender As Object, e As EventArgs) Handles cmdCreateScheduledTask.Click
        Try
            ' SYSTEM needs no /RP password.
            Dim sAccount As String = " /RU SYSTEM "
            Dim sExe As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe"
            Dim sArgs As String = ""
            Dim sCmd As String = ""

            ' schtasks /create /RU Administrator /RP "Password" /sc DAILY /st 16:14 /RI 5 /du 24:00 /RL HIGHEST /F /TN "MyCmdHourlyTask" /tr "\"%WinDir%\System32\notepad.exe\"

            ' The path is quoted inside the task's command (schtasks reads \" as a quote), so a
            ' folder with spaces, such as the program files folder, does not cut it short.
            sArgs = "\" & Chr(34) & sExe & "\" & Chr(34) & " auto "

            If rbUseSystem.Checked Then

            Else
                ' User And Password Are IN The CBO And txtUserPassword
                sAccount = "/RU " & Chr(34) & cboUserName.Text & Chr(34) & " /RP " & QuoteArgument(txtUserPassword.Text)
            End If

            If ValidateControls() Then
                ' The task runs daily from the chosen time and repeats every /RI minutes for 24
                ' hours, so it covers the whole day. /F replaces any task with the same name. The
                ' ♥ marks are turned into quotes on the next line, so the whole command stays one
                ' /tr value.
                sCmd = " /Create " & sAccount & " /sc DAILY /st " & Format(dpDate.Value, "HH:mm") & " /RI " & cboRunEvery.Text & " /du 24:00 /RL HIGHEST /F /TN " & gsScheduledTaskName & " /tr " & "♥" & sArgs & "♥"
                sCmd = sCmd.Replace("♥", Chr(34))

                Dim sReturn As String = ""
                If RunMyProcessAndReturnText(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\schtasks.exe", sCmd, sReturn, 5, False) Then
                    If sReturn = "" Then
                        MsgBox("Task Creation Failed")

                    Else
                        MsgBox(sReturn)
                        ' The form closes only when the output contains "SUC". Any other text is
                        ' shown and the form stays open.
                        If sReturn.ToUpper.Contains("SUC") Then
                            Me.Close()

                        End If

                    End If

                End If


            End If


        Catch ex As Exception
            WriteToErrorLog(msModuleName, "cmdCreateScheduledTask_Click", ex.Message, Erl)

        End Try

    End Sub

    Private Function QuoteArgument(sValue As String) As String
        ' Wraps A Value In Quotes So It Is Passed As One Argument
        Dim sb As New StringBuilder()
        Dim iSlashes As Integer = 0
        sb.Append(Chr(34))
        For Each c As Char In sValue
            If c = "\"c Then
                iSlashes += 1
            ElseIf c = Chr(34) Then
                ' Backslashes just before a quote are doubled and one more is added to escape the
                ' quote, so a\"b becomes "a\\\"b" and reaches the task as a single argument.
                sb.Append("\"c, iSlashes * 2 + 1)
                sb.Append(c)
                iSlashes = 0
            Else
                ' Backslashes not followed by a quote are literal and are copied unchanged.
                sb.Append("\"c, iSlashes)
                sb.Append(c)
                iSlashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so they do not escape the closing quote: ab\ becomes
        ' "ab\\".
        sb.Append("\"c, iSlashes * 2)
        sb.Append(Chr(34))
        Return sb.ToString()
    End Function

    Public Function FormatDateToWindowsAsString(dDate As Date, ReturnTimeWithDat As Boolean) As String
        '*************************************************************************************************
        'Purpose: Returns A Date From A Date To A String Using The Windows Date Format
        '*************************************************************************************************
        Dim sReturn As String = ""
        Dim MD As String
        Dim DD As String
        Dim YY As String


        Try
            ' "dd-MM-yyyy"
            ' "dd/MM/yyyy"
            ' "MM/dd/yyyy"
            ' "yyyy-MM-dd"

            Dim zDate As Date = CDate("1/2/3")

            If zDate.Month = 1 Then
                MD = "MM"   ' M m/d/yyyy
            ElseIf zDate.Month = 2 Then
                DD = "MM"   ' D d/m/yyyy
            ElseIf zDate.Month = 3 Then
                YY = "MM"   ' Y yyyy/d/m
            End If

            If zDate.Day = 1 Then
                MD = "dd"
            ElseIf zDate.Day = 2 Then
                DD = "dd"
            ElseIf zDate.Day = 3 Then
                YY = "dd"
            End If

            If zDate.Year = 2001 Then
                MD = "yyyy"
            ElseIf zDate.Year = 2002 Then
                DD = "yyyy"
            ElseIf zDate.Year = 2003 Then
                YY = "yyyy"
            End If

            ' In a custom format, "/" is replaced by the culture's date separator.
            sReturn = Format(dDate.Date, MD & "/" & DD & "/" & YY)


        Catch ex As Exception
            WriteToErrorLog(msModuleName, "FormatDateToWindowsAsString", ex.Message, Erl)

        End Try

        Return sReturn

    End Function
    Public Function RunMyProcessAndReturnText(sProcToRun As String, sArgument As String, ByRef sTextReturned As String, Optional TimeOutInSeconds As Long = 5, Optional bUseShell As Boolean = False, Optional sWorkingDirectory As String = "") As Boolean
        ' Runs A Process And Reads The Text Returned
        ' Returns TRUE If It Ran Returns FALSE If Unable To Run For Some Reason
        'Arguments:  sProcToRun = Full Path To Program To Run
        '            sArguments = The Argument To Run This Program (Can Be A Blank String)
        'Translate Timeout From Seconds To Millisecconds


        Dim bReturn As Boolean

        Try

            ' Converts seconds to milliseconds, so 5 becomes 5000.
            TimeOutInSeconds = TimeOutInSeconds * 1000
            Dim mySI As New System.Diagnostics.ProcessStartInfo()
            mySI.FileName = sProcToRun
            If sWorkingDirectory.Trim <> "" Then mySI.WorkingDirectory = sWorkingDirectory
            mySI.UseShellExecute = bUseShell
            mySI.Arguments = sArgument
            mySI.RedirectStandardOutput = True
            ' Only standard output is captured, so sTextReturned is empty when the tool writes
            ' nothing there.
            mySI.RedirectStandardError = False
            mySI.WindowStyle = ProcessWindowStyle.Normal
            mySI.CreateNoWindow = True
            Dim instance As Process = Process.Start(mySI)
            ' Output is read to the end before waiting. Otherwise a full output pipe could block
            ' the child process. ReadToEnd itself has no timeout.
            sTextReturned = instance.StandardOutput.ReadToEnd
            instance.WaitForExit(CInt(TimeOutInSeconds))
            instance.Dispose()
            instance = Nothing
            ' True only means the process started and exited or timed out. The caller has to judge
            ' success from the returned text.
            bReturn = True

        Catch ex As Exception
            ' Keep Passwords Out Of The Log
            Dim sLoggedArgument As String = System.Text.RegularExpressions.Regex.Replace(sArgument, "/RP\s+(""(\\.|[^""\\])*""|\S+)", "/RP ****", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            WriteToErrorLog(msModuleName, "RunMyProcessAndReturnText" & vbCrLf & "FileName: " & sProcToRun & vbCrLf & "Arguments: " & sLoggedArgument, ex.Message, Erl)
            bReturn = False

        Finally
        End Try

        Return bReturn

    End Function

    Private Sub cmdDeleteTask_Click(sender As Object, e As EventArgs) Handles cmdDeleteTask.Click
        Dim sReturn As String = ""

        If DeleteScheduledTask(sReturn) Then
            MsgBox(sReturn)
            Me.Close()
        Else
            MsgBox("Failed to Delete the Task")
        End If

    End Sub
    Public Function DeleteScheduledTask(ByRef sReturn As String, Optional sTaskName As String = "") As Boolean
        ' Deletes The Scheduled Task
        ' Returns True if Success Otherwise False
        ' If sTaskName is blank it will use the default program name
        Dim bReturn As Boolean = False


        Try
            ' A blank name deletes the program's own task.
            If sTaskName = "" Then sTaskName = gsScheduledTaskName
            Dim sExe As String = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\SCHTASKS.exe"
            ' schtasks /Delete /TN MyCmdHourlyTask
            Dim sArgs As String = " /Delete /F /TN " & sTaskName
            If RunMyProcessAndReturnText(sExe, sArgs, sReturn) Then
                ' Empty output counts as failure. Any non-empty output is reported as success.
                If sReturn = "" Then

                Else
                    bReturn = True
                End If

            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DeleteScheduledTask", ex.Message, Erl)

        End Try

        Return bReturn

    End Function

End Class
