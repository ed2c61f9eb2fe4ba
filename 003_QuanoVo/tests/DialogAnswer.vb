''' <summary>
''' Answers the next modal dialog the program opens (a MsgBox, an InputBox or a form shown with
''' ShowDialog) with the given result, as a user clicking its button would.
''' </summary>
Friend Module DialogAnswer
    Public Sub AnswerNextDialog(Answer As DialogResult)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Modal Then
                                       t.Dispose()
                                       f.DialogResult = Answer
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub
End Module
