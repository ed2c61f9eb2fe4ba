' Shared helpers for coercing loose values to text or numbers, encrypting through Crypt_class,
' formatting seconds as text, busy-waiting, starting programs, resolving a known folder and
' loading one account/contact record. GetSingleRecord appends a WHERE clause to
' SingleRecordSelect's query, escapes its keys with EscapeSqlText, sends the text to
' modREST.RESTBigGet and copies the first row into the SingleRecord it was given. Many routines
' catch every exception, log it through WriteToErrorLog and return "", 0 or False, so callers must
' check results rather than expect exceptions.
Imports System.Runtime.InteropServices
Imports CandyWrapper

Module modProgram
    ''' <summary>
    ''' GetSingleRecord reads ContactID, or AccountID plus IP, as the lookup key and overwrites
    ''' every field except ContactID, which the SELECT does not return.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Structure SingleRecord
        Dim AccountName As String
        Dim ContactName As String
        Dim IP As String
        Dim UserName As String
        Dim UserPassword As String
        Dim AccountID As String
        Dim ContactID As String
    End Structure
    ''' <summary>
    ''' Declaration order matters: SecondsToText compares with &lt;=, so Weeks (0) is the largest
    ''' unit, Minutes (3) the smallest, and choosing a unit includes every smaller one.
    ''' </summary>
    Enum UpToUnit
        Weeks
        Days
        Hours
        Minutes
    End Enum
    Dim msModuleName As String = "modProgram"
    Public gsScheduledTaskName As String = "RENRAVO-Esxi-Schedule"
    ' For getting the Download folder.
    ' You can use this, but don't forget to release the memory!
    <DllImport("shell32.dll", EntryPoint:="SHGetKnownFolderPath")>
    Private Function SHGetKnownFolderPath(<MarshalAs(UnmanagedType.LPStruct)>
                                                 ByVal rfid As Guid, ByVal dwFlags As UInt32, ByVal hToken As IntPtr,
                                                 ByRef pszPath As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns "" unless the shell call reports success (HRESULT 0) for the known folder named by
    ''' the fixed GUID.
    ''' </summary>
    Public Function GetDownloadsFolder() As String
        Dim retval As String = ""

        Dim pOutPath As IntPtr
        Dim pGuid As Guid = New Guid("{374DE290-123F-4565-9164-39C4925E467B}")
        If SHGetKnownFolderPath(pGuid, 0UI, IntPtr.Zero, pOutPath) = 0 Then
            retval = Marshal.PtrToStringUni(pOutPath)
            ' The shell allocates the returned string with the COM task allocator, so it is freed
            ' here once copied into a managed string.
            Marshal.FreeCoTaskMem(pOutPath)
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Nothing has no ToString, so a null argument raises an exception that is logged and "" is
    ''' returned; DBNull.Value converts to "".
    ''' </summary>
    Public Function MakeBlankIfNull(ByVal o As Object) As String
        Dim s As String = ""
        Try
            s = o.ToString
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MakeBlankIfNull", ex.Message, Erl)
        End Try
        Return s
    End Function
    ''' <summary>
    ''' Busy-loops while pumping UI messages with DoEvents, so other event handlers can run during
    ''' the wait. Zero or negative returns at once; a product above Integer range throws, is
    ''' swallowed, and also returns at once.
    ''' </summary>
    Public Sub Wait(ByVal WaitInSeconds As Integer)
        Try
            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()
            Do While sw.ElapsedMilliseconds < (WaitInSeconds * 1000)
                Application.DoEvents()
            Loop
            sw.Stop()
        Catch ex As Exception

        End Try
    End Sub
    Public Function EncryptString(ByVal sStringToEncrypt As String) As String
        Dim retet As String = ""
        Try
            Dim e As New Crypt_class("")
            Dim s As String = e.EncryptData(sStringToEncrypt)
            retet = s
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "EncryptString", ex.Message, Erl)
        End Try
        Return retet
    End Function
    Public Function DecryptString(ByVal sStringToDecrypt As String) As String
        Dim retet As String = ""
        Try
            ' Empty input skips Crypt_class; Nothing also matches Case "" because VB string
            ' comparison treats Nothing as "", so it comes back as Nothing.
            Select Case sStringToDecrypt
                Case ""
                    retet = sStringToDecrypt
                Case Else
                    Dim d As New Crypt_class("")
                    retet = d.DecryptData(sStringToDecrypt)
            End Select
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "DecryptString", ex.Message, Erl)
        End Try
        Return retet
    End Function
    ''' <summary>
    ''' Nothing always gives 0; ValueIfNull is used only for non-numeric text. With the default ""
    ''' that text also gives 0, and a ValueIfNull CDbl cannot convert is logged and gives 0.
    ''' </summary>
    Public Function MakeZeroIfNull(ByVal oValue As Object, Optional ByVal ValueIfNull As Object = "") As Double
        Dim MyRetVal As Double = 0
        Try
            If oValue Is Nothing Then

            Else
                ' Commas and spaces go first, so "1, 234.5" becomes "1234.5" and converts to
                ' 1234.5.
                oValue = oValue.ToString.Replace(",", "").Replace(" ", "")
                If IsNumeric(oValue) Then
                    MyRetVal = CDbl(oValue)
                Else
                    If ValueIfNull <> "" Then
                        MyRetVal = CDbl(ValueIfNull)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MakeZeroIfNull", ex.Message, Erl)
        End Try
        Return MyRetVal
    End Function

    ''' <summary>
    ''' Every unit from ShowUpTo down is shown, and the largest unit shown is not capped. 90061
    ''' seconds with Days gives "1 d, 1 h, 1 m, 1 s".
    ''' </summary>
    Public Function SecondsToText(ByVal lSeconds As Long, ByVal ShowUpTo As UpToUnit) As String
        Dim retval As String = ""
        Try
            Dim lWeeks As Long
            Dim lDays As Long
            Dim lHours As Long
            Dim lMins As Long
            Dim lSecs As Long
            Dim totalsecs = lSeconds
            ' Example with 700000 seconds and Days: weeks are skipped, 700000 \ 86400 = 8 d
            ' leaving 8800, 8800 \ 3600 = 2 h leaving 1600, 1600 \ 60 = 26 m and 1600 Mod 60 = 40
            ' s, giving "8 d, 2 h, 26 m, 40 s".
            If ShowUpTo <= UpToUnit.Weeks Then
                Const WeeksInSecs As Long = (7 * 24 * 60 * 60)
                lWeeks = totalsecs \ WeeksInSecs
                totalsecs = totalsecs Mod WeeksInSecs
                retval &= lWeeks & " w, "
            End If
            If ShowUpTo <= UpToUnit.Days Then
                Const DaysInSecs As Long = (24 * 60 * 60)
                lDays = totalsecs \ DaysInSecs
                totalsecs = totalsecs Mod DaysInSecs
                retval &= lDays & " d, "
            End If
            If ShowUpTo <= UpToUnit.Hours Then
                Const HoursInSecs As Long = (60 * 60)
                lHours = totalsecs \ HoursInSecs
                totalsecs = totalsecs Mod HoursInSecs
                retval &= lHours & " h, "
            End If
            ' Minutes is the last enum value, so this block runs for every ShowUpTo; totalsecs is
            ' not reduced because the Mod 60 below takes the seconds anyway.
            If ShowUpTo <= UpToUnit.Minutes Then
                Const MinsInSecs As Long = (60)
                lMins = totalsecs \ MinsInSecs
                retval &= lMins & " m, "
            End If

            lSecs = totalsecs Mod 60
            retval &= lSecs & " s"
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "UpTimeInText", ex.Message, Erl)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes for use inside a single-quoted SQL literal, turning
    ''' O'Brien into O''Brien; Nothing becomes "".
    ''' </summary>
    Private Function EscapeSqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return sValue.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The accounts with their contacts: account name, contact name, IP, user name, password and
    ''' account ID, in that order. GetSingleRecord adds its WHERE; the customer search lists them all.
    ''' </summary>
    Public Function SingleRecordSelect() As String
        Dim sSql As String = ""
        sSql &= "  SELECT `accounts`.`name` AS `AccountName`, `contacts`.`first_name` AS `ContactName` "
        sSql &= "       , `contacts_cstm`.`internet_ip_address_c` AS `IP`, `contacts_cstm`.`windows_logon_name_c` AS `UserName` "
        sSql &= "       , `contacts_cstm`.`windows_logon_password_c` AS `UserPassword`, `accounts`.`id` AS `AccountID` "
        sSql &= "  FROM `sugarcrm`.`accounts` "
        sSql &= "   LEFT JOIN `sugarcrm`.`accounts_contacts` ON (`accounts`.`id` = `accounts_contacts`.`account_id`) "
        sSql &= "   LEFT JOIN `sugarcrm`.`contacts` ON (`accounts_contacts`.`contact_id` = `contacts`.`id`) "
        sSql &= "   LEFT JOIN `sugarcrm`.`contacts_cstm` ON (`accounts_contacts`.`contact_id` = `contacts_cstm`.`id_c`) "
        Return sSql
    End Function

    Public Function GetSingleRecord(ByRef MyStructure As SingleRecord, Optional ByVal ByIpAddress As Boolean = False) As Boolean
        Dim Gotten As Boolean = False
        Dim MyData As New DataTable
        Try
            Dim sSql As String = SingleRecordSelect()

            ' Both keys come from MyStructure, so the caller must fill ContactID, or AccountID and
            ' IP, before calling.
            If ByIpAddress Then
                sSql &= "  WHERE (`accounts`.`id` = '" & EscapeSqlText(MyStructure.AccountID) & "' AND "
                sSql &= "        `contacts_cstm`.`internet_ip_address_c` = '" & EscapeSqlText(MyStructure.IP) & "') "
            Else
                sSql &= "  WHERE (`contacts`.`id` = '" & EscapeSqlText(MyStructure.ContactID) & "') "
            End If
            MyData = modREST.RESTBigGet(sSql)

            ' Only the first matching row is used; with none, MyStructure is left untouched and
            ' False is returned. ToString turns null columns from the LEFT JOINs into "".
            If MyData.Rows.Count > 0 Then
                MyStructure.AccountID = MyData.Rows(0)("AccountID").ToString
                MyStructure.AccountName = MyData.Rows(0)("AccountName").ToString
                MyStructure.ContactName = MyData.Rows(0)("ContactName").ToString
                MyStructure.IP = MyData.Rows(0)("IP").ToString
                MyStructure.UserName = MyData.Rows(0)("UserName").ToString
                MyStructure.UserPassword = MyData.Rows(0)("UserPassword").ToString
                Gotten = True
            End If
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GetSingleRecord", ex.Message, Erl)
        End Try
        Return Gotten
    End Function
    Public Function RunMyProcess(ByVal sProgramPath As String, ByVal sArguments As String, Optional ByVal bWait As Boolean = False, Optional ByVal sWorkingFolder As String = "") As Boolean
        Dim bSucces As Boolean = False

        Try
            ' A missing file only triggers a message box; Process.Start is still attempted, and
            ' its failure is logged with False returned.
            If IO.File.Exists(sProgramPath) Then
            Else
                MsgBox(sProgramPath & " does not exist or is not accessible.")
            End If

            Dim info As New ProcessStartInfo
            info.UseShellExecute = True


            info.FileName = sProgramPath


            If sArguments.Trim <> "" Then info.Arguments = sArguments

            info.WindowStyle = ProcessWindowStyle.Normal
            info.WorkingDirectory = sWorkingFolder
            ' With shell execution Process.Start can return Nothing when no new process is
            ' started; WaitForExit then throws, which is logged and reported as False.
            Dim oProcess As Process = Process.Start(info)
            If bWait Then
                oProcess.WaitForExit()
            End If
            bSucces = True

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "RunMyProcess", ex.Message, Erl)
        Finally
        End Try
        Return bSucces
    End Function
End Module
