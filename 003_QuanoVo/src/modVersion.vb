''' <summary>
''' Compares this assembly's version with the latest version recorded for it in gr_addon_versions
''' and, when the server's version is newer, downloads and starts its installer. CheckForNewVersion
''' fills the shared goLatestVersion structure, and DownloadAndRunUpdate takes the download address
''' from its LatestExeLocation. Once the installer has started, this application ends.
''' </summary>
Module modVersion
    Private msModuleName As String = "modVersion"

    Public Structure Version_Struc
        Public a_Major As Integer
        Public b_Minor As Integer
        Public c_Build As Integer
        Public d_Revision As Integer
        Public LatestExeLocation As String
    End Structure

    ''' <summary>
    ''' Holds the first matching row from the last CheckForNewVersion call; if no row was found, the
    ''' numbers stay zero and LatestExeLocation stays Nothing.
    ''' </summary>
    Public goLatestVersion As Version_Struc = New Version_Struc
    Public gsNewVersionToDownload As String = ""

    Public Function CheckForNewVersion() As Boolean
        Dim bReturn As Boolean = False
        Dim dt As DataTable = New DataTable

        Try
            ' Rows are matched on this assembly's name, escaped the same way as in GetSugarID.
            dt = modREST.RESTBigGet("SELECT `name`, `major`, `minor`, `revision`, `build`, `file_to_download` FROM `sugarcrm`.`gr_addon_versions` WHERE (`name` = '" & My.Application.Info.AssemblyName.Replace("\", "\\").Replace("'", "''") & "');")

            If dt.Rows.Count > 0 Then
                ' Only the first row is read, because Exit For ends the loop after one pass.
                For i As Integer = 0 To dt.Rows.Count - 1
                    goLatestVersion.a_Major = MakeZeroIfNull(dt.Rows(i)("major"), "")
                    goLatestVersion.b_Minor = MakeZeroIfNull(dt.Rows(i)("minor"), "")
                    goLatestVersion.c_Build = MakeZeroIfNull(dt.Rows(i)("build"), "")
                    goLatestVersion.d_Revision = MakeZeroIfNull(dt.Rows(i)("revision"), "")
                    goLatestVersion.LatestExeLocation = dt.Rows(i)("file_to_download").ToString
                    Exit For
                Next

                If goLatestVersion.a_Major > My.Application.Info.Version.Major Then
                    bReturn = True
                Else
                    If goLatestVersion.a_Major >= My.Application.Info.Version.Major Then
                        If goLatestVersion.b_Minor > My.Application.Info.Version.Minor Then
                            bReturn = True
                        Else
                            If goLatestVersion.b_Minor >= My.Application.Info.Version.Minor Then
                                If goLatestVersion.c_Build > My.Application.Info.Version.Build Then
                                    bReturn = True
                                Else
                                    If goLatestVersion.c_Build >= My.Application.Info.Version.Build Then
                                        If goLatestVersion.d_Revision > My.Application.Info.Version.Revision Then
                                            bReturn = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "ThereIsNewVersion", ex.Message, Erl)
        Finally
            dt.Dispose()
            dt = Nothing
        End Try

        CheckForNewVersion = bReturn

    End Function

    ''' <summary>
    ''' Saves the installer under a fixed file name in the downloads folder after deleting any
    ''' earlier copy, then starts it and ends the application with End. If the download throws, the
    ''' exception is logged and the application keeps running.
    ''' </summary>
    Public Sub DownloadAndRunUpdate()
        '**************************************************************************************
        'Program lets the user know it is about to download a new version
        'Downloads that version
        'Then overrwites this application with the downloaded version
        'This should not be called until after CheckForNewVersion is run
        'That function fills the structure that this sub uses to download
        '***************************************************************************************
        Try
10:         Dim webClient As New System.Net.WebClient

20:         Dim sDownLoadLocation As String = GetDownloadsFolder() & "\RENRAVO-ESXi-Install.exe"

40:         If System.IO.File.Exists(sDownLoadLocation) Then
50:             System.IO.File.Delete(sDownLoadLocation)
60:
            End If

70:         webClient.DownloadFile(goLatestVersion.LatestExeLocation, sDownLoadLocation)
80:         Wait(1)

90:         Dim fi As New System.IO.FileInfo(sDownLoadLocation)

100:        If fi.Exists Then
110:            Process.Start(fi.FullName)
120:            End
            End If

        Catch ex As Exception
            ' Erl gives the last numbered label reached, for example 70 when DownloadFile threw.
            WriteToErrorLog(msModuleName, "DownloadAndRunUpdate", ex.Message, Erl)
        Finally
            'keep
        End Try


    End Sub


End Module
