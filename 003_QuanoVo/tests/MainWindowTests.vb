''' <summary>
''' Opens the main window without connecting and, after one message-loop pass, checks it is visible
''' with its connect button, fourteen VM list columns and status label.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub MainWindowOpensWithToolbarListsAndStatusBar()
        Using f As New frmMain
            f.Show()
            Application.DoEvents()
            Assert.True(f.Visible)
            Assert.Contains(f.cmdConnect, f.ToolStrip1.Items.Cast(Of ToolStripItem))
            Assert.Equal(14, f.lstVMs.Columns.Count)
            Assert.Contains(f.lblStatus, f.StatusStrip1.Items.Cast(Of ToolStripItem))
            f.Close()
        End Using
    End Sub
End Class
