''' <summary>
''' The start of QuanoVo.Tests.exe, which CrmDatabaseTests runs as a process of its own: opens the main
''' window and clicks its Update button, as a user does, since the update ends the program that runs it.
''' </summary>
Module UpdateButtonStart
    Sub Main()
        Dim f As New frmMain
        f.Show()
        f.cmdUpdate.PerformClick()
    End Sub
End Module
