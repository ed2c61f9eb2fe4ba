Module modREST
    ' Runs the program's SQL on the CRM database named by the "sugarcrm" connection string of
    ' QuanoVo.exe.config. The statements built here take their values as parameters.

    ''' <summary>
    ''' Runs a SELECT and returns its rows.
    ''' </summary>
    Public Function RESTBigGet(ByVal sSql As String) As DataTable
        Dim dt As New DataTable
        Using oConnection = OpenConnection(), oAdapter As New MySqlConnector.MySqlDataAdapter(sSql, oConnection)
            oAdapter.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Inserts one row and returns the key the database generated for it: "0" when the table
    ''' generates none, as the callers set the id themselves.
    ''' </summary>
    Public Function RESTInsert(ByVal sTable As String, ByVal oValues As Specialized.NameValueCollection) As String
        Dim sNames = oValues.AllKeys.Select(Function(sName) QuoteName(sName))
        Dim sParameters = oValues.AllKeys.Select(Function(sName, i) "@p" & i)
        Dim lInsertedId As Long
        RunStatement("INSERT INTO " & QuoteName(sTable) & " (" & String.Join(", ", sNames) & ") VALUES (" & String.Join(", ", sParameters) & ")", ValuesOf(oValues), lInsertedId)
        Return lInsertedId.ToString
    End Function

    ''' <summary>
    ''' Sets the given columns of the row whose sIdField is sID; returns the rows matched.
    ''' </summary>
    Public Function RESTUpdate(ByVal sTable As String, ByVal sID As String, ByVal oValues As Specialized.NameValueCollection, ByVal sIdField As String) As Integer
        Dim sSet = oValues.AllKeys.Select(Function(sName, i) QuoteName(sName) & " = @p" & i)
        Dim oParameterValues = ValuesOf(oValues)
        oParameterValues.Add(sID)
        Return RunStatement("UPDATE " & QuoteName(sTable) & " SET " & String.Join(", ", sSet) & " WHERE " & QuoteName(sIdField) & " = @p" & oValues.Count, oParameterValues)
    End Function

    ''' <summary>
    ''' Deletes the rows whose sField is oValue; returns how many went.
    ''' </summary>
    Public Function DeleteMyRow(ByVal sTable As String, ByVal sField As String, ByVal oValue As Object) As Integer
        Return RunStatement("DELETE FROM " & QuoteName(sTable) & " WHERE " & QuoteName(sField) & " = @p0", New List(Of Object) From {oValue})
    End Function

    Private Function OpenConnection() As MySqlConnector.MySqlConnection
        Dim oConfig = System.Configuration.ConfigurationManager.OpenExeConfiguration(GetType(modREST).Assembly.Location)
        Dim oConnection As New MySqlConnector.MySqlConnection(oConfig.ConnectionStrings.ConnectionStrings("sugarcrm").ConnectionString)
        oConnection.Open()
        Return oConnection
    End Function

    ' Runs sSql with oValues as @p0, @p1, ... and returns the rows it touched.
    Private Function RunStatement(ByVal sSql As String, ByVal oValues As List(Of Object), Optional ByRef lInsertedId As Long = 0) As Integer
        Using oConnection = OpenConnection(), oCommand As New MySqlConnector.MySqlCommand(sSql, oConnection)
            For i As Integer = 0 To oValues.Count - 1
                oCommand.Parameters.AddWithValue("@p" & i, oValues(i))
            Next
            RunStatement = oCommand.ExecuteNonQuery()
            lInsertedId = oCommand.LastInsertedId
        End Using
    End Function

    Private Function ValuesOf(ByVal oValues As Specialized.NameValueCollection) As List(Of Object)
        Return oValues.AllKeys.Select(Function(sName) CObj(oValues(sName))).ToList
    End Function

    ' Names the callers pass already quoted, such as `sugarcrm`.`gr_esx_vm`, are kept as they are.
    Private Function QuoteName(ByVal sName As String) As String
        If sName.StartsWith("`") Then Return sName
        Return "`" & sName.Replace("`", "``") & "`"
    End Function

End Module
