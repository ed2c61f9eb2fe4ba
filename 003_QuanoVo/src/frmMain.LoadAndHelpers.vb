Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restores the saved details, the window position and the On Timer setting, starts the version
    ''' timer and the customer search; started with the argument auto, it connects, sends and closes.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            msModuleName = "frmMain"
            cboIP.Text = ReadIni("Settings", "IP", "")
            txtUserName.Text = ReadIni("Settings", "UserName", "")
            txtPassword.Text = DecryptString(ReadIni("Settings", "Password", ""))
            txtAccountID.Text = ReadIni("Settings", "AccountID", "")
            txtAccountName.Text = ReadIni("Settings", "AccountName", "")
            If IsNumeric(ReadIni(Me.Name, "Width", "")) Then
                Me.StartPosition = FormStartPosition.Manual
                Me.SetBounds(CInt(ReadIni(Me.Name, "Left", "0")), CInt(ReadIni(Me.Name, "Top", "0")),
                             CInt(ReadIni(Me.Name, "Width", "0")), CInt(ReadIni(Me.Name, "Height", "0")))
            End If
            miOnTimerSeconds = 3600
            miUpdatingInSeconds = 60
            TimerOnTimer.Enabled = (ReadIni("Settings", "OnTimer", "False") = CStr(True))
            TimerVersion.Enabled = True

            ' The list shows Customer, Station, IP, UserName, Password and AccountID, in that order.
            moSearchList = New SearchList_Class(lstSearch, txtCustomer, SingleRecordSelect())
            ' Under Mono a tool-strip text box is only as wide as its text; the search box keeps its designed width.
            txtCustomer.TextBox.MinimumSize = New Size(150, 0)

            If My.Application.CommandLineArgs.Contains("auto") Then
                DoTheFullConnect()
                cmdSendToServer_Click(Nothing, Nothing)
                Me.Close()
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "frmMain_Load", ex.Message, Erl)
        End Try
    End Sub

    Private Sub SetStatus(sText As String, Optional oColor As Color = Nothing)
        lblStatus.Text = sText
        lblStatus.BackColor = IIf(oColor.IsEmpty, SystemColors.Control, oColor)
        StatusStrip1.Refresh()
    End Sub

    ''' <summary>
    ''' Empties the host's details and every list, with the account of the last search.
    ''' </summary>
    Private Sub ClearTheForm()
        For Each MyTextBox As TextBox In {txtHostName, txtEsxiVersion, txtCpuDescription, txtCpu, txtCores, txtMemory, txtModel, txtServerID, txtAccountID, txtAccountName}
            MyTextBox.Text = ""
        Next
        For Each MyList As ListView In {lstVMs, lstSensors, lstDataStore, lstEvents, lstLicenses}
            MyList.Items.Clear()
        Next
        lblUuid.Text = ""
        lblListCount.Text = "0" : lblListCountSystem.Text = "0" : lblErrorCount.Text = "0" : lblDataroreCount.Text = "0" : lblEvenCount.Text = "0"
    End Sub

    Private Sub SaveInfo()
        WriteIni("Settings", "IP", cboIP.Text)
        WriteIni("Settings", "UserName", txtUserName.Text)
        WriteIni("Settings", "Password", EncryptString(txtPassword.Text))
        WriteIni("Settings", "AccountID", txtAccountID.Text)
        WriteIni("Settings", "AccountName", txtAccountName.Text)
    End Sub

    ''' <summary>
    ''' Puts the splitters back where the designer has them once the lists are filled.
    ''' </summary>
    Private Sub ResizePanels()
        SplitContainer1.SplitterDistance = 173
        SplitContainer2.SplitterDistance = 144
        SplitContainer3.SplitterDistance = 57
        SplitContainer4.SplitterDistance = 158
    End Sub

    ''' <summary>
    ''' Reloads the sensors; with bOnlyErrors, the rows whose health is green are taken out.
    ''' </summary>
    Private Sub ShowOrHideInError(bOnlyErrors As Boolean)
        GetServerInfo(Srv)
        If bOnlyErrors Then
            For Each itm As ListViewItem In lstSensors.Items.Cast(Of ListViewItem).ToArray()
                If itm.SubItems(ListCol_Sensor.Health).Text.ToLower.Trim = "green" Then itm.Remove()
            Next
        End If
    End Sub

    Private Sub SortMyListViewByColumn(MyList As ListView, iColumn As Integer, bDescending As Boolean)
        MyList.ListViewItemSorter = New ColumnSorter With {.Column = iColumn, .Descending = bDescending}
        MyList.Sort()
    End Sub

    Private Class ColumnSorter
        Implements IComparer
        Public Column As Integer
        Public Descending As Boolean
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Dim sX As String = CType(x, ListViewItem).SubItems(Column).Text
            Dim sY As String = CType(y, ListViewItem).SubItems(Column).Text
            Dim iOrder As Integer = If(IsNumeric(sX) And IsNumeric(sY), CDbl(sX).CompareTo(CDbl(sY)), String.Compare(sX, sY, True))
            Return If(Descending, -iOrder, iOrder)
        End Function
    End Class

    Private Sub SaveFormPosition(MyForm As Form)
        If MyForm.WindowState <> FormWindowState.Normal Then Exit Sub
        WriteIni(MyForm.Name, "Left", CStr(MyForm.Left))
        WriteIni(MyForm.Name, "Top", CStr(MyForm.Top))
        WriteIni(MyForm.Name, "Width", CStr(MyForm.Width))
        WriteIni(MyForm.Name, "Height", CStr(MyForm.Height))
    End Sub

    Private Sub MouseGo(MyForm As Form)
        MyForm.Cursor = Cursors.Default
    End Sub
End Class
