''' <summary>
''' Provides a type-to-search picker over rows fetched by a select statement. The constructor stores
''' a list view, a toolstrip text box and the query, then loads the table through RESTBigGet. Keys
''' pressed in the text box go to TextBoxKeyDown, where Enter fills the list view with matching rows
''' and Down moves focus into the list. Double-click or Enter in the list copies the chosen item
''' into SelectedRecord, raises RecordHasBeenSelected and hides the list. The list view's column
''' count sets how many table columns are searched and shown, so the query's column order must line
''' up with the subitem indexes read on selection.
''' </summary>
Public Class SearchList_Class

    Private msModuleName As String = "SearchList_Class"

    Public Structure Record_struc
        Dim IP As String
        Dim Username As String
        Dim UserPassword As String
        Dim AccountID As String
        Dim AccountName As String
    End Structure

    Private mSelectedRecord As Record_struc
    Public ReadOnly Property SelectedRecord As Record_struc
        Get
            Return mSelectedRecord
        End Get
    End Property

    Private mSelectStatement As String
    Public Property SelectStatement() As String
        Get
            Return mSelectStatement
        End Get
        Set(ByVal Value As String)
            mSelectStatement = Value
        End Set
    End Property


    ''' <summary>
    ''' Result of the last LoadDataTable; if the fetch throws, the previous table is kept.
    ''' </summary>
    Private moDT As DataTable
    Public ReadOnly Property DT As DataTable
        Get
            Return moDT
        End Get
    End Property


    Private WithEvents moListView As ListView   ' this can be extRemely problematic if it remains with events turned on.
    Private WithEvents moSearchTextBox As System.Windows.Forms.ToolStripTextBox

    ''' <summary>
    ''' The table loads immediately; any error is logged, not rethrown, so the object can exist
    ''' without a table.
    ''' </summary>
    Sub New(ByRef MyListView As ListView,
            ByRef MySearchBox As ToolStripTextBox,
            ByVal sSelectStatement As String)
        Try
            moSearchTextBox = MySearchBox
            moListView = MyListView
            mSelectStatement = sSelectStatement
            LoadDataTable()
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "New", ex.Message, Erl)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when at least one row came back, and False for an empty result or an
    ''' error.
    ''' </summary>
    Public Function LoadDataTable() As Boolean
        LoadDataTable = False
        Try
            moDT = RESTBigGet(mSelectStatement)
            If moDT.Rows.Count > 0 Then LoadDataTable = True
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LoadDataTable", ex.Message, Erl)
        End Try
    End Function

    Public Event RecordHasBeenSelected(ByRef IP As String,
                                       ByVal User As String,
                                       ByVal Password As String,
                                       ByVal AccountID As String,
                                       ByVal AccountName As String)

    Public Function TextBoxKeyDown(sText As String,
                     e As KeyEventArgs) As Boolean

        TextBoxKeyDown = False
        Try
            moListView.Visible = e.KeyCode = Keys.Escape
            If e.KeyCode = Keys.Enter Then
                moListView.Visible = True
                moListView.BringToFront()
                e.Handled = True
                e.SuppressKeyPress = True
                moListView.Items.Clear()
                ' Blank input leaves the list cleared but visible.
                If sText.Trim = "" Then Return False
                sText = sText.Trim
                ' A single trailing comma is dropped, so "acme srv," becomes the terms "acme" and
                ' "srv".
                If sText.Substring(sText.Length - 1) = "," Then sText = sText.Substring(0, sText.Length - 1)
                ' Consecutive spaces yield empty terms, and Contains treats an empty term as found
                ' in any column, so they never exclude a row.
                Dim sTextBits = sText.Split(" "c)
                For Each MyRow As DataRow In moDT.Rows
                    If AddThisRow(MyRow, sTextBits) Then
                        Dim newItem As New ListViewItem
                        newItem.Text = MyRow(0).ToString
                        ' The first column becomes the item text and the rest become subitems, so
                        ' the table needs at least as many columns as the list view.
                        For ColumnIndex = 1 To moListView.Columns.Count - 1
                            newItem.SubItems.Add(MyRow(ColumnIndex).ToString)
                        Next
                        moListView.Items.Add(newItem)
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MyTextChanged", ex.Message, Erl)
        End Try
    End Function

    Private Function AddThisRow(ByRef dr As DataRow, sTextBits As String()) As Boolean
        AddThisRow = False
        Try
            Dim iFoundIt As Integer = 0
            For Each sText As String In sTextBits
                For indx As Integer = 0 To moListView.Columns.Count - 1
                    If dr(indx).ToString.ToUpper.Contains(sText.ToUpper) Then
                        iFoundIt += 1
                        Exit For
                    End If
                Next
30:         Next
            If iFoundIt >= sTextBits.Length Then AddThisRow = True
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "AddThisRow", ex.Message, Erl)
        End Try
    End Function

    Private Sub moListView_DoubleClick(sender As Object, e As EventArgs) Handles moListView.DoubleClick
        Try
            If moListView.SelectedItems.Count > 0 Then
                ' Fixed positions are used: subitem 0 is the account name, 2 the IP, 3 the user, 4
                ' the password and 5 the account ID. This needs at least six list columns.
                mSelectedRecord.IP = moListView.SelectedItems(0).SubItems(2).Text
                mSelectedRecord.Username = moListView.SelectedItems(0).SubItems(3).Text
                mSelectedRecord.UserPassword = moListView.SelectedItems(0).SubItems(4).Text
                mSelectedRecord.AccountID = moListView.SelectedItems(0).SubItems(5).Text
                mSelectedRecord.AccountName = moListView.SelectedItems(0).SubItems(0).Text
                RaiseEvent RecordHasBeenSelected(mSelectedRecord.IP, mSelectedRecord.Username, mSelectedRecord.UserPassword, mSelectedRecord.AccountID, mSelectedRecord.AccountName)
                moListView.Visible = False
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "lstSearch_DoubleClick", ex.Message, Erl)
        End Try
    End Sub

    Private Sub moSearchTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles moSearchTextBox.KeyDown
        ' Down skips TextBoxKeyDown, so the list's visibility and contents stay as they are.
        If e.KeyCode = Keys.Down Then
            moListView.Focus()
        Else
            TextBoxKeyDown(moSearchTextBox.Text, e)
        End If
    End Sub
    Private Sub moListView_KeyDown(sender As Object, e As KeyEventArgs) Handles moListView.KeyDown
        ' Enter reuses the double-click handler, which ignores both of its arguments.
        If e.KeyCode = Keys.Enter Then moListView_DoubleClick(Nothing, Nothing)
    End Sub
End Class
