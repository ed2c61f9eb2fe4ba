''' <summary>
''' Builds one error entry (timestamp, module, routine, line number, message, then a dashed
''' separator and a blank line), prints it to the debug output and appends it to ErrorLog.txt in the
''' executable's folder, creating the file on first use. ERL defaults to 0 when the caller has no
''' line number. True is returned only once the write has finished; any exception is swallowed and
''' reported as False, so logging never throws into its caller.
''' </summary>
Module modErrorHandling

    Public Function WriteToErrorLog( _
ByVal sModuleName As String, _
ByVal sRoutine As String, _
ByVal sText As String, _
Optional ByVal ERL As Long = 0) As Boolean
        Dim retval As Boolean = False
        Try
            Dim sTmpText As String
            sTmpText = ""
            sTmpText = sTmpText & "Date/Time: " & Format(Now(), "yyyy-MM-dd HH:mm:ss") & vbCrLf
            sTmpText = sTmpText & "Module Name: " & sModuleName & vbCrLf
            sTmpText = sTmpText & "Routine: " & sRoutine & vbCrLf
            sTmpText = sTmpText & "Line Number: " & CStr(ERL) & vbCrLf
            sTmpText = sTmpText & "Message: " & sText & vbCrLf
            sTmpText = sTmpText & "----------------------------------------------" & vbCrLf & vbCrLf

            Debug.Print(sTmpText)

            Dim sw As IO.StreamWriter
            Dim sFilePath As String = My.Application.Info.DirectoryPath & "\" & "ErrorLog.txt"
            Dim fi1 As New System.IO.FileInfo(sFilePath)
            If fi1.Exists Then
                sw = IO.File.AppendText(sFilePath)
            Else
                sw = IO.File.CreateText(sFilePath)
            End If

            sw.Write(sTmpText & vbCrLf)
            sw.Flush()
            sw.Close()
            sw = Nothing
            retval = True
        Catch ex As Exception
            retval = False
        End Try
        Return retval
    End Function
End Module
