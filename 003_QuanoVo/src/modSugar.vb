''' <summary>
''' Keeps the SugarCRM settings, session and user ID that the rest of the program reads, logs on
''' through the shared wrapper object, and makes hashes, random passwords and record IDs in GUID
''' layout. LogonToSugar runs setURL and then doLogin on worker threads and pumps UI events while
''' each runs. The module fields iResult and msID carry each thread's result back to it. gsUserID
''' and gsSugarSession are set only by a successful logon. GetSugarID looks up a record ID through
''' RESTBigGet, and CorporationToSugar uses that lookup to decide whether to insert a new
''' gr_corporations row or update the existing one.
''' </summary>
Module modSugar
    Private msModuleName As String = "modSugar"

    Public gsSugarURL As String = ""
    Public gsSugarUserName As String = "Admin"
    Public gsSugarPassword As String = "YOUR_SUGARCRM_PASSWORD"
    Public gsSugarSession As String = ""
    Public gsUserID As String 'the user ID of the logged on user
    ''' <summary>
    ''' Created once when the module loads and shared by LogonToSugar and both of its worker
    ''' threads.
    ''' </summary>
    Public goCW As CandyWrapper.CandyWrapper = New CandyWrapper.CandyWrapper

    ''' <summary>
    ''' Written by TryToLoginSugarCRM on its worker thread and read by LogonToSugar after that
    ''' thread has ended; it holds either a session ID or one of the codes "05" or "10".
    ''' </summary>
    Private msID As String = "" 'use when connecting to sugarcrm
    ''' <summary>
    ''' Set from setURL by TryToConnectToSugarCRM and not reset anywhere here, so once it is 1 a
    ''' later logon skips the connect step, and any other nonzero value sends later logons straight
    ''' to "Failed to connect".
    ''' </summary>
    Private iResult As Integer = 0 'used when logging on


    ''' <summary>
    ''' Hashes the UTF-8 bytes of input into a 16-byte digest and writes each byte as two lowercase
    ''' hex digits, so the result is always 32 characters.
    ''' </summary>
    Public Function MD5(ByVal input As String) As String
        Dim md5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider

        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
        data = md5Hasher.ComputeHash(data)

        Dim sb As New System.Text.StringBuilder()

        For Each b As Byte In data
            sb.Append(b.ToString("x2").ToLower())
        Next

        MD5 = sb.ToString()
    End Function

    ''' <summary>
    ''' MyLabel is used late-bound through its Text property, so any object with a settable Text
    ''' works. sID receives the raw login result even when it is an error code, and the function
    ''' returns True only on the success branch.
    ''' </summary>
    Public Function LogonToSugar(ByRef MyLabel As Object, Optional ByRef sID As String = "") As Boolean
        '*********************************************************************
        'Fill the label on the invoker to let the user know what's going on
        '*********************************************************************
        LogonToSugar = False
        Try
            MyLabel.Text = "Connecting to SugarCRM"
            ' DoEvents repaints the label before the blocking work starts.
            My.Application.DoEvents()

            If iResult = 0 Then
                Dim s As Threading.Thread = New Threading.Thread(AddressOf TryToConnectToSugarCRM)
                s.Start()
                ' Busy-waits while the thread runs and pumps UI events so the form still responds;
                ' the thread function's Boolean return is discarded, and only iResult is read
                ' afterwards.
                While s.IsAlive
                    My.Application.DoEvents()
                End While
            End If

            If iResult = 1 Then
                MyLabel.Text = "Loging on SugarCRM"
                My.Application.DoEvents()

                Dim s As Threading.Thread = New Threading.Thread(AddressOf TryToLoginSugarCRM)
                s.Start()
                While s.IsAlive
                    My.Application.DoEvents()
                End While

                s = Nothing
                ' Only "05" and "10" are treated as failures; any other value is taken to be the
                ' session ID.
                sID = msID
                If sID = "05" Then
                    MyLabel.Text = "Bad URL"
                ElseIf sID = "10" Then
                    MyLabel.Text = "Bad User or Password"
                Else
                    MyLabel.Text = "Logon Successful"
                    ' The user ID is fetched with the new session, and CorporationToSugar later
                    ' writes gsUserID into modified_user_id and created_by.
                    gsUserID = goCW.doGetUserID(sID)
                    gsSugarSession = sID
                    LogonToSugar = True
                End If

            Else
                MyLabel.Text = "Failed to connect"
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "LogonToSugar", ex.Message, Erl)
        Finally
            'keep
        End Try
    End Function

    ''' <summary>
    ''' Runs on the worker thread that LogonToSugar starts and reports only through iResult; if
    ''' setURL throws, iResult keeps its earlier value.
    ''' </summary>
    Private Function TryToConnectToSugarCRM() As Boolean
        TryToConnectToSugarCRM = False

        Try
            iResult = goCW.setURL(gsSugarURL)
            TryToConnectToSugarCRM = True

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "AAAAAAAAAAA", ex.Message, Erl)
        End Try
    End Function

    ''' <summary>
    ''' Runs on a worker thread and passes the module's user name and password with fixed version
    ''' and application strings; the result is placed in msID for LogonToSugar to read.
    ''' </summary>
    Private Function TryToLoginSugarCRM() As Boolean
        TryToLoginSugarCRM = False

        Try
            msID = goCW.doLogin(gsSugarUserName, gsSugarPassword, "6.5", "SugarCRM")
            TryToLoginSugarCRM = True

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "TryToLoginSugarCRM", ex.Message, Erl)
        End Try
    End Function

    ''' <summary>
    ''' Builds a password from lowercase letters and digits, with a length drawn uniformly from 15
    ''' to 32, because NextSecureRandom excludes its upper bound of 33.
    ''' </summary>
    Public Function GeneratePassword(Optional ByVal iLenght As Integer = 9) As String
        GeneratePassword = ""
        Try
10:         Dim objRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
20:         Dim chars As String = "abcdefghijklmnopqrstuvwxyz0123456789"
30:         Dim sb As New Text.StringBuilder()

40:         Dim passwordLength As Integer = NextSecureRandom(objRandom, 15, 33)

50:         For i As Integer = 1 To passwordLength
                ' chars has 36 characters, so index runs from 0 to 35 and each value is equally
                ' likely.
                Dim index As Integer = NextSecureRandom(objRandom, 0, chars.Length)
                sb.Append(chars.Substring(index, 1))
            Next
            GeneratePassword = sb.ToString
        Catch ex As Exception
            ' Erl gives the last numbered label reached before the failure, for example 40 if the
            ' length draw threw.
            WriteToErrorLog(msModuleName, "GeneratePassword", ex.Message, Erl)
        End Try
    End Function

    ''' <summary>
    ''' Uses rejection sampling so that every value in the range is equally likely: raw 32-bit
    ''' values at or above iLimit would make low results more frequent after Mod, so they are drawn
    ''' again. iMaxValue must be greater than iMinValue, otherwise the CUInt conversion or the Mod
    ''' throws.
    ''' </summary>
    Private Function NextSecureRandom(ByVal oRandom As System.Security.Cryptography.RandomNumberGenerator,
                                      ByVal iMinValue As Integer,
                                      ByVal iMaxValue As Integer) As Integer
        'returns a value from iMinValue up to but not including iMaxValue
        Dim iRange As UInteger = CUInt(iMaxValue - iMinValue)
        ' For iRange 36, UInteger.MaxValue (4294967295) Mod 36 is 3, so iLimit is 4294967292 and
        ' only the top four raw values are rejected.
        Dim iLimit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod iRange)
        Dim buffer(3) As Byte
        Dim iValue As UInteger
        Do
            oRandom.GetBytes(buffer)
            iValue = BitConverter.ToUInt32(buffer, 0)
        Loop While iValue >= iLimit
        ' The remainder is below iRange, so adding iMinValue gives a value from iMinValue up to
        ' iMaxValue minus one.
        NextSecureRandom = iMinValue + CInt(iValue Mod iRange)
    End Function

    ''' <summary>
    ''' Joins pieces requested from MakeMeAPassword with lengths 8, 4, 4, 4 and 12, separated by
    ''' hyphens, in the same layout as GenerateSugarID.
    ''' </summary>
    Public Function GenerateSugarID3() As String

5:      GenerateSugarID3 = ""
        Try
10:         GenerateSugarID3 = GenerateSugarID3 & MakeMeAPassword(8)
            GenerateSugarID3 = GenerateSugarID3 & "-"
20:         GenerateSugarID3 = GenerateSugarID3 & MakeMeAPassword(4)
            GenerateSugarID3 = GenerateSugarID3 & "-"
30:         GenerateSugarID3 = GenerateSugarID3 & MakeMeAPassword(4)
            GenerateSugarID3 = GenerateSugarID3 & "-"
            GenerateSugarID3 = GenerateSugarID3 & MakeMeAPassword(4)
            GenerateSugarID3 = GenerateSugarID3 & "-"
            GenerateSugarID3 = GenerateSugarID3 & MakeMeAPassword(12)
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GenerateSugarID", ex.Message, Erl)
        End Try
    End Function


    ''' <summary>
    ''' Builds a 36-character ID in 8-4-4-4-12 layout; each section is cut from a different fresh
    ''' GUID, so the sections are independent of one another.
    ''' </summary>
    Public Function GenerateSugarID() As String

5:      GenerateSugarID = ""
        Try
10:         GenerateSugarID = GenerateSugarID & Create_Guid_Section(8)
            GenerateSugarID = GenerateSugarID & "-"
20:         GenerateSugarID = GenerateSugarID & Create_Guid_Section(4)
            GenerateSugarID = GenerateSugarID & "-"
            GenerateSugarID = GenerateSugarID & Create_Guid_Section(4)
            GenerateSugarID = GenerateSugarID & "-"
            GenerateSugarID = GenerateSugarID & Create_Guid_Section(4)
            GenerateSugarID = GenerateSugarID & "-"
            GenerateSugarID = GenerateSugarID & Create_Guid_Section(12)
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GenerateSugarID", ex.Message, Erl)
        End Try
    End Function

    ''' <summary>
    ''' Joins as many GUIDs as needed to reach iLength, where each GUID gives 32 hex characters once
    ''' its hyphens are removed, and then cuts the result down to iLength.
    ''' </summary>
    Private Function Create_Guid_Section(ByVal iLength As Integer) As String
        Create_Guid_Section = ""
        Try
10:         Dim sReturn As String = ""
            Dim iCount As Integer
20:         Select Case iLength
                Case Is <= 32
                    iCount = 1
                Case Else
                    ' For iLength 40, 40 \ 32 + 1 gives 2 GUIDs, or 64 characters; for exactly 64
                    ' it gives 3, one more than needed.
                    iCount = iLength \ 32 + 1
            End Select
30:         For a = 1 To iCount
                sReturn = sReturn & Guid.NewGuid.ToString
            Next

40:         sReturn = sReturn.Replace("-", "")
            ' A negative iLength makes Substring throw; the exception is logged and an empty
            ' string is returned.
            sReturn = sReturn.Substring(0, iLength)
            Create_Guid_Section = sReturn
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "Create_Guid_Section", ex.Message, Erl)
        End Try
    End Function


    ''' <summary>
    ''' Returns the sIdFieldName value from the last matching row, or an empty string when nothing
    ''' matches or the query fails.
    ''' </summary>
    Public Function GetSugarID(ByVal sTableName As String,
                               ByVal sFieldName As String,
                               ByVal sValue As String,
                               ByVal sIdFieldName As String) As String
        GetSugarID = ""
        Dim dt As DataTable = New DataTable
        Try
            'set return to default
            Dim sSql As String = ""
            'create sql 
            sSql = sSql & " Select " & sIdFieldName & " "
            sSql = sSql & " from " & sTableName & " "
            ' Only sValue is escaped, by doubling backslashes and single quotes for the quoted
            ' literal; the table and field names are placed into the query as given.
            sSql = sSql & " where " & sFieldName & " = '" & sValue.Replace("\", "\\").Replace("'", "''") & "' "
            sSql = sSql & "  "

            'perform under used version of rest get 
            dt = modREST.RESTBigGet(sSql)

            'evaluate returned date table
            If dt.Rows.Count > 0 Then
                ' Each row overwrites the result, so when several rows match, the last one wins.
                For i As Integer = 0 To dt.Rows.Count - 1
                    GetSugarID = dt.Rows(i)(sIdFieldName).ToString
                Next
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "GetSugarID", ex.Message, Erl)
        Finally
            dt.Dispose()
            dt = Nothing
        End Try
    End Function

    Public Function CorporationToSugar(ByVal sCorporationName As String, ByRef ReturnedID As String) As Boolean
        CorporationToSugar = False

        Try
            Dim sTempCorpID As String
            ReturnedID = GetSugarID("gr_corporations", "name", sCorporationName, "id")
            ' An empty lookup result counts as a new corporation, whether no row matched or the
            ' query failed.
            Dim bNewCorp As Boolean = (ReturnedID = "")

            sTempCorpID = ReturnedID
            If bNewCorp Then
                sTempCorpID = GenerateSugarID()
            End If

            Dim c As New Specialized.NameValueCollection
            c.Add("id", sTempCorpID)
            c.Add("name", sCorporationName)
            c.Add("date_modified", Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            c.Add("deleted", 0)
            c.Add("modified_user_id", gsUserID) 'must be a person in the ldap database

            If bNewCorp Then
                c.Add("date_entered", Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"))
                c.Add("created_by", gsUserID)
                sTempCorpID = RESTInsert("gr_corporations", c)
                ' The insert result is accepted as an ID only when its length is between 31 and
                ' 39, which covers the 36-character form from GenerateSugarID; otherwise
                ' ReturnedID stays empty from the failed lookup.
                If sTempCorpID.Length > 30 And sTempCorpID.Length < 40 Then
                    ReturnedID = sTempCorpID
                    CorporationToSugar = True
                Else
                    CorporationToSugar = False
                End If
            Else
                ' An update counts as success only when the value from MakeZeroIfNull equals 1.
                CorporationToSugar = MakeZeroIfNull(RESTUpdate("gr_corporations", sTempCorpID, c, "id"), "") = 1
                ReturnedID = sTempCorpID
            End If

        Catch ex As Exception
            WriteToErrorLog(msModuleName, "CorporationToSugar", ex.Message, Erl)
        End Try
    End Function

    Public Function SaveVersionNumberToServer(ByVal iMajor As Integer,
                                              ByVal iMinor As Integer,
                                              ByVal iBuild As Integer,
                                              ByVal iRevision As Integer) As Boolean
        SaveVersionNumberToServer = False
        Try
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "CorporationToSugar", ex.Message, Erl)
        End Try
    End Function

End Module
