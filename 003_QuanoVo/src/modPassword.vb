Imports CandyWrapper

Module modPassword
    Dim msModuleName As String = "modPassword"
    ''' <summary>
    ''' Returns "" when generation fails and the error is logged.
    ''' </summary>
    Public Function MakeMeAPassword(Optional ByVal iLenght As Integer = 9) As String
        Dim sPassword As String = ""
        Try
            Dim KGB As New RandomKeyGenerator
            'With our CandyWrapper library we can set the tricky options.. less letters more numbers... and many more params
            KGB.KeyLetters = "abcdefghijklmnopqrstuvwxyz"
            KGB.KeyNumbers = "0123456789"
            KGB.KeyChars = iLenght
            'Generate a random key
            Dim Key As String = KGB.Generate
            ' Lowercasing keeps the result to lowercase letters and digits whatever the generator
            ' returns.
            sPassword = Key.ToLower
        Catch ex As Exception
            WriteToErrorLog(msModuleName, "MakeMeAPassword", ex.Message, Erl)
        End Try
        Return sPassword
    End Function
End Module
