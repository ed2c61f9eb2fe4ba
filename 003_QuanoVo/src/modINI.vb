''' <summary>
''' Reads and writes INI key values through the Win32 WritePrivateProfileStringW and
''' GetPrivateProfileStringW calls, against the application's settings file (assembly name without
''' spaces plus "_Settings.ini", so "My App" gives "MyApp_Settings.ini"), or def.sec, both in the
''' executable's folder, or a caller-given path. Reads hand the API a 1024-character buffer and keep
''' only the characters it reports copying, so longer values come back cut short and a missing key
''' yields ParamDefault. Write results are ignored, so a failed write is silent; per the Win32 API,
''' passing Nothing as ParamName or ParamVal deletes the section or key.
''' </summary>
Module modINI

    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    Public gsAppPath As String = My.Application.Info.DirectoryPath
    Public gsIniFilePath As String = gsAppPath & "\" & My.Application.Info.AssemblyName.Replace(" ", "") & "_Settings.ini"
    Public gsSecurityFile As String = gsAppPath & "\" & "def.sec"


    Public Sub WriteIni(ByVal Section As String, ByVal ParamName As String, ByVal ParamVal As String)
        WritePrivateProfileString(Section, ParamName, ParamVal, gsIniFilePath)
    End Sub

    Public Function ReadIni(ByVal Section As String, ByVal ParamName As String, ByVal ParamDefault As String) As String
        Dim Ret As Long
        Dim ParamVal As String = Space(1024)

        Ret = GetPrivateProfileString(Section, ParamName, ParamDefault, ParamVal, Len(ParamVal), gsIniFilePath)
        ReadIni = Left(ParamVal, Ret)
    End Function

    Public Sub WriteToMyINI(ByVal Section As String, ByVal ParamName As String, ByVal ParamVal As String)
        Dim Ret As Integer
        Ret = WritePrivateProfileString(Section, ParamName, ParamVal, gsSecurityFile)
    End Sub

    Public Function ReadFromMyINI(ByVal Section As String, ByVal ParamName As String, ByVal ParamDefault As String) As String
        Dim Ret As Long
        Dim ParamVal As String = Space(1024)

        Ret = GetPrivateProfileString(Section, ParamName, ParamDefault, ParamVal, Len(ParamVal), gsSecurityFile)
        ReadFromMyINI = Left(ParamVal, Ret)
    End Function

    Public Sub WriteIniWithPath(ByVal Section As String, ByVal ParamName As String, ByVal ParamVal As String, ByVal sPath As String)
        WritePrivateProfileString(Section, ParamName, ParamVal, sPath)
    End Sub

    Public Function ReadIniWithPath(ByVal Section As String, ByVal ParamName As String, ByVal ParamDefault As String, ByVal sPath As String) As String
        Dim Ret As Long
        Dim ParamVal As String = Space(1024)

        Ret = GetPrivateProfileString(Section, ParamName, ParamDefault, ParamVal, Len(ParamVal), sPath)
        ReadIniWithPath = Left(ParamVal, Ret)
    End Function
End Module
