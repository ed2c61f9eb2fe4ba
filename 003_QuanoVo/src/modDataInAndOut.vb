''' <summary>
''' Moves ESXi inventory records (servers, VMs, datastores and sensors) between ByRef structures and
''' tables in the `sugarcrm` schema. It reads through RESTBigGet and writes through RESTInsert and
''' RESTUpdate. Each InsertOrUpdate function first calls its matching Load function, which fills id
''' and the relation ids on the structure. If id is still empty afterwards, a new id is generated
''' and the row inserted; otherwise the row is updated. After a successful write, the row linking
''' the record to its parent (an account for a server, a server for the others) goes through
''' InsertOrUpdateRelation. Each public function catches its own exceptions and logs them with
''' WriteToErrorLog instead of throwing.
''' </summary>
Module modDataInAndOut

    ''' <summary>
    ''' Passed as the first argument of every WriteToErrorLog call in the module, so logged errors
    ''' can be traced to it.
    ''' </summary>
    Private msModuleName As String = "modDataInAndOut"
    ''' <summary>
    ''' Finds a server by MyStructure.uuid and returns True when at least one row comes back.
    ''' Without GetTheRest it fills only id, AccountID and AccountRelationID. With GetTheRest it
    ''' also copies the descriptive and license columns. If several relation rows join to one
    ''' server, only the first returned row is read.
    ''' </summary>
    Function LoadEsxiServer(ByRef MyStructure As Esxi_Server _
                          , Optional GetTheRest As Boolean = False) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim sSql As String = ""
            sSql += " SELECT `gr_esx_server`.*, `gr_esx_server_accounts_c`.`id` AS `AccountRelationID`, `gr_esx_server_accounts_c`.`gr_esx_server_accountsaccounts_ida` "
            sSql += " FROM `sugarcrm`.`gr_esx_server` "
            ' With the left join, a server with no account relation row is found too; its
            ' AccountRelationID is then empty. With no server row the function returns False and
            ' leaves id, AccountID and AccountRelationID as the caller passed them.
            sSql += " LEFT JOIN `sugarcrm`.`gr_esx_server_accounts_c` ON (`gr_esx_server`.`id` = `gr_esx_server_accounts_c`.`gr_esx_server_accountsgr_esx_server_idb`) "
            ' The uuid goes through EscapeSqlValue because it is spliced into the SQL text as a
            ' quoted literal.
            sSql += " WHERE (`gr_esx_server`.`uuid` = '" & EscapeSqlValue(MyStructure.uuid) & "'); "

            Dim dt As DataTable

            dt = RESTBigGet(sSql)
            ' Zero rows leaves RetVal False and the structure unchanged; RESTBigGet errors land in
            ' the Catch and also give False.
            If dt.Rows.Count > 0 Then

                ' A non-empty AccountID from the caller wins over the stored one. For example, a
                ' caller passing "" picks up the account id from the relation row, or "" when the
                ' join found none, because DBNull.ToString gives an empty string.
                MyStructure.AccountID = IIf(MyStructure.AccountID <> "" _
                                          , MyStructure.AccountID _
                                          , dt.Rows(0).Item("gr_esx_server_accountsaccounts_ida").ToString)

                MyStructure.AccountRelationID = dt.Rows(0).Item("AccountRelationID").ToString
                MyStructure.id = dt.Rows(0).Item("id").ToString
                If GetTheRest Then

                    MyStructure.cpu_name = dt.Rows(0).Item("cpu_name").ToString
                    MyStructure.ip_address = dt.Rows(0).Item("ip_address").ToString
                    MyStructure.memory = dt.Rows(0).Item("memory").ToString
                    MyStructure.model = dt.Rows(0).Item("model").ToString
                    ' This is the reverse of the AccountID rule: the stored Name is used only when
                    ' the caller left Name empty.
                    MyStructure.Name = IIf(MyStructure.Name = "" _
                                          , dt.Rows(0).Item("Name").ToString _
                                          , MyStructure.Name)

                    MyStructure.socket_cores = dt.Rows(0).Item("socket_cores").ToString
                    MyStructure.total_cores = dt.Rows(0).Item("total_cores").ToString
                    MyStructure.version = dt.Rows(0).Item("version").ToString
                    MyStructure.License_Name = dt.Rows(0).Item("License_Name").ToString
                    MyStructure.License_Number = dt.Rows(0).Item("License_Number").ToString
                    MyStructure.License_Expiration = dt.Rows(0).Item("License_Expiration").ToString

                End If
                RetVal = True
            End If

        Catch ex As Exception

            ' Erl reports the last numbered label reached; this function has no labels, so it is 0
            ' here.
            WriteToErrorLog(msModuleName, "LoadEsxiServer", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Returns True only when both the server row write and the account relation write succeed.
    ''' MyStructure comes back refreshed from the database, with id set.
    ''' </summary>
    Function InsertOrUpdateEsxiServer(ByRef MyStructure As Esxi_Server) As Boolean

        Dim RetVal As Boolean = False
        Try

            Dim InsertNew As Boolean
            InsertNew = False

10:
            ' The Boolean result is ignored; only MyStructure.id decides between insert and
            ' update. When no row matches the uuid, id keeps whatever value the caller passed in.
            LoadEsxiServer(MyStructure)

20:

            If MyStructure.id = "" Then
21:

                ' A new id is generated here, so the INSERT below and the relation row written
                ' later both carry the same key.
                MyStructure.id = GenerateSugarID()

22:
                InsertNew = True

            End If

30:

            ' Keys are column names in gr_esx_server. Integer values such as 0 and 1 are converted
            ' to strings by NameValueCollection.Add.
            Dim NVC As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
            NVC.Add("id", MyStructure.id)
            NVC.Add("name", MyStructure.Name)
            ' The timestamp is UTC, with a 24-hour clock and seconds, in the text form the column
            ' receives.
            NVC.Add("date_modified", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            NVC.Add("deleted", 0)
            NVC.Add("modified_user_id", 1)
            NVC.Add("version", MyStructure.version)
            NVC.Add("socket_cores", MyStructure.socket_cores)
            NVC.Add("cpu_name", MyStructure.cpu_name)
            NVC.Add("model", MyStructure.model)
            NVC.Add("uuid", MyStructure.uuid)
            NVC.Add("ip_address", MyStructure.ip_address)
            NVC.Add("memory", MyStructure.memory)
            NVC.Add("total_cores", MyStructure.total_cores)
            ' This column is filled from the running application's version, not from
            ' MyStructure.QuanoVo_Version.
            NVC.Add("quanovo_version", My.Application.Info.Version.ToString)
            NVC.Add("license_name", MyStructure.License_Name)
            NVC.Add("license_number", MyStructure.License_Number)
            NVC.Add("license_expiration", MyStructure.License_Expiration)
40:
            ' date_entered and created_by are added only on insert, so an update leaves the row's
            ' creation data as stored.
            If InsertNew Then
                NVC.Add("date_entered", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
                NVC.Add("created_by", 1)

                ' An insert counts as successful only when RESTInsert returns the string "0"; any
                ' other return gives False.
                RetVal = RESTInsert("`sugarcrm`.`gr_esx_server`", NVC) = "0"
            Else
                ' The update succeeds only when RESTUpdate's result, turned into a number by
                ' MakeZeroIfNull, equals exactly 1. "1" gives True, while Nothing (0) or "2" give
                ' False.
                RetVal = MakeZeroIfNull(RESTUpdate("`sugarcrm`.`gr_esx_server`" _
                                                                 , MyStructure.id _
                                                                 , NVC _
                                                                 , "ID")) = 1

            End If

50:

            If RetVal Then

                ' This second load after the write refreshes AccountRelationID and the stored
                ' fields. For a server with no account relation yet, AccountRelationID comes back
                ' empty, so InsertOrUpdateRelation inserts a new relation row.
                LoadEsxiServer(MyStructure, True)


                ' Without an account id, the server row stays written but no relation is written,
                ' and the function reports False.
                If MyStructure.AccountID = "" Then
                    Return False
                End If

                ' In this relation, Table1 holds the account id and Table2 holds the server id. An
                ' empty AccountRelationID makes InsertOrUpdateRelation insert a new link row.
                Dim MyRelation As Relation_Structure = New Relation_Structure
                MyRelation.id = MyStructure.AccountRelationID
                MyRelation.RelationTableName = "gr_esx_server_accounts_c"
                MyRelation.Table1RelationFieldName = "gr_esx_server_accountsaccounts_ida"
                MyRelation.Table1RelationFieldValue = MyStructure.AccountID
                MyRelation.Table2RelationFieldName = "gr_esx_server_accountsgr_esx_server_idb"
                MyRelation.Table2RelationFieldValue = MyStructure.id
                RetVal = InsertOrUpdateRelation(MyRelation)

            End If
        Catch ex As Exception

            WriteToErrorLog(msModuleName, "InsertOrUpdateEsxiServer", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Same flow as InsertOrUpdateEsxiServer, but the VM is matched by Name within ServerID rather
    ''' than by uuid, and there is no second load after the write.
    ''' </summary>
    Function InsertOrUpdateEsxiVM(ByRef MyStructure As Esxi_VM) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim InsertNew As Boolean = False

            ' LoadEsxiVM may delete duplicate matches and clear id, which sends this call down the
            ' insert path.
            LoadEsxiVM(MyStructure)


            If MyStructure.id = "" Then

                MyStructure.id = GenerateSugarID()
                InsertNew = True

            End If

            Dim NVC As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
            NVC.Add("id", MyStructure.id)
            NVC.Add("name", MyStructure.Name)
            NVC.Add("date_modified", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            NVC.Add("deleted", 0)
            NVC.Add("modified_user_id", 1)
            ' Structure fields map to differently named columns: configstat→config_stat,
            ' cpu_core→cpu_cores, powerstate→pwr, vmwaretools→tools.
            NVC.Add("config_stat", MyStructure.configstat)
            NVC.Add("cpu_cores", MyStructure.cpu_core)
            NVC.Add("heartbeat", MyStructure.heartbeat)
            NVC.Add("memory", MyStructure.memory)
            NVC.Add("operating_system", MyStructure.operatingsystem)
            NVC.Add("overall", MyStructure.overall)
            NVC.Add("pwr", MyStructure.powerstate)
            NVC.Add("snapshot", MyStructure.snapshot)
            NVC.Add("tools", MyStructure.vmwaretools)
            NVC.Add("uuid", MyStructure.uuid)

            If InsertNew Then
                NVC.Add("date_entered", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
                NVC.Add("created_by", 1)

                RetVal = RESTInsert("`sugarcrm`.`gr_esx_vm`", NVC) = "0"
            Else
                RetVal = MakeZeroIfNull(RESTUpdate("`sugarcrm`.`gr_esx_vm`" _
                                                                 , MyStructure.id _
                                                                 , NVC _
                                                                 , "ID")) = 1
            End If

            If RetVal Then

                ' A VM row is written even without a ServerID, but the function then returns False
                ' and no server relation is written.
                If MyStructure.ServerID = "" Then
                    Return False
                End If

                Dim MyRelation As Relation_Structure = New Relation_Structure
                ' ServerRelationID comes from LoadEsxiVM; when it is empty, InsertOrUpdateRelation
                ' creates a new link row with a fresh id.
                MyRelation.id = MyStructure.ServerRelationID
                MyRelation.RelationTableName = "gr_esx_vm_gr_esx_server_c"
                MyRelation.Table1RelationFieldName = "gr_esx_vm_gr_esx_servergr_esx_server_ida"
                MyRelation.Table1RelationFieldValue = MyStructure.ServerID
                MyRelation.Table2RelationFieldName = "gr_esx_vm_gr_esx_servergr_esx_vm_idb"
                MyRelation.Table2RelationFieldValue = MyStructure.id
                RetVal = InsertOrUpdateRelation(MyRelation)

            End If


        Catch ex As Exception

            WriteToErrorLog(msModuleName, "InsertOrUpdateEsxiVM", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Writes one datastore row matched by Name within ServerID, then writes its link to the
    ''' server. It returns True only when both writes succeed.
    ''' </summary>
    Function InsertOrUpdateEsxiDataStore(ByRef MyStructure As Esxi_DataStore) As Boolean

        Dim RetVal As Boolean = False
        Try

            Dim InsertNew As Boolean = False

            LoadEsxiDataStore(MyStructure)

            If MyStructure.id = "" Then

                MyStructure.id = GenerateSugarID()
                InsertNew = True

            End If

            Dim NVC As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
            NVC.Add("id", MyStructure.id)
            NVC.Add("name", MyStructure.Name)
            NVC.Add("date_modified", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            NVC.Add("deleted", 0)
            NVC.Add("modified_user_id", 1)
            NVC.Add("capacity", MyStructure.Capacity)
            NVC.Add("datastore_id", MyStructure.DataStore_ID)
            NVC.Add("free", MyStructure.Free)
            NVC.Add("health", MyStructure.Health)
            NVC.Add("lastupdate", MyStructure.LasUpdate)
            ' Type_e and LasUpdate are written to the type and lastupdate columns.
            NVC.Add("type", MyStructure.Type_e)
            NVC.Add("unused", MyStructure.UnUsed)

            If InsertNew Then
                NVC.Add("date_entered", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
                NVC.Add("created_by", 1)

                RetVal = RESTInsert("`sugarcrm`.`gr_esx_datastore`", NVC) = "0"
            Else
                RetVal = MakeZeroIfNull(RESTUpdate("`sugarcrm`.`gr_esx_datastore`" _
                                                                 , MyStructure.id _
                                                                 , NVC _
                                                                 , "ID")) = 1
            End If

            If RetVal Then

                ' The datastore row is written before this check, so an empty ServerID gives False
                ' with the row already stored.
                If MyStructure.ServerID = "" Then
                    Return False
                End If

                Dim MyRelation As Relation_Structure = New Relation_Structure
                MyRelation.id = MyStructure.ServerRelationID
                MyRelation.RelationTableName = "gr_esx_datastore_gr_esx_server_c"
                MyRelation.Table1RelationFieldName = "gr_esx_datastore_gr_esx_servergr_esx_server_ida"
                MyRelation.Table1RelationFieldValue = MyStructure.ServerID
                MyRelation.Table2RelationFieldName = "gr_esx_datastore_gr_esx_servergr_esx_datastore_idb"
                MyRelation.Table2RelationFieldValue = MyStructure.id
                RetVal = InsertOrUpdateRelation(MyRelation)

            End If
        Catch ex As Exception

            WriteToErrorLog(msModuleName, "InsertOrUpdateEsxiDataStore", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Looks a datastore up by Name and ServerID. On a match, it copies every selected column from
    ''' the first row into MyStructure, along with the relation id.
    ''' </summary>
    Function LoadEsxiDataStore(ByRef MyStructure As Esxi_DataStore) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim sSql As String = ""
            sSql += "SELECT `gr_esx_datastore`.`id`, `gr_esx_datastore`.`name`, `gr_esx_datastore`.`health`, `gr_esx_datastore`.`capacity`    "
            sSql += "     , `gr_esx_datastore`.`free`, `gr_esx_datastore`.`unused`, `gr_esx_datastore`.`type`, `gr_esx_datastore`.`lastupdate`    "
            sSql += "     , `gr_esx_datastore`.`datastore`, `gr_esx_datastore`.`datastore_id`, `gr_esx_datastore_gr_esx_server_c`.`id` AS `Relation_ID`    "
            sSql += "     , `gr_esx_datastore_gr_esx_server_c`.`gr_esx_datastore_gr_esx_servergr_esx_server_ida` AS `Server_ID`   "
            sSql += "FROM `sugarcrm`.`gr_esx_datastore`    "
            sSql += "LEFT JOIN `sugarcrm`.`gr_esx_datastore_gr_esx_server_c` ON (`gr_esx_datastore`.`id` = `gr_esx_datastore_gr_esx_server_c`.`gr_esx_datastore_gr_esx_servergr_esx_datastore_idb`)    "
            ' The WHERE clause tests a column of the joined relation table. Only datastores
            ' already linked to MyStructure.ServerID match, so the LEFT JOIN returns no unlinked
            ' rows here.
            sSql += "WHERE (`gr_esx_datastore`.`name` = '" & EscapeSqlValue(MyStructure.Name) & "') AND (`gr_esx_datastore_gr_esx_server_c`.`gr_esx_datastore_gr_esx_servergr_esx_server_ida` = '" & EscapeSqlValue(MyStructure.ServerID) & "');    "

            Dim dt As DataTable

            dt = RESTBigGet(sSql)
            If dt.Rows.Count > 0 Then

                MyStructure.id = dt.Rows(0).Item("id").ToString
                MyStructure.Name = dt.Rows(0).Item("name").ToString
                MyStructure.Health = dt.Rows(0).Item("health").ToString
                MyStructure.Capacity = dt.Rows(0).Item("capacity").ToString
                MyStructure.Free = dt.Rows(0).Item("free").ToString
                MyStructure.UnUsed = dt.Rows(0).Item("unused").ToString
                MyStructure.Type_e = dt.Rows(0).Item("type").ToString
                MyStructure.LasUpdate = dt.Rows(0).Item("lastupdate").ToString

                MyStructure.DataStore_ID = dt.Rows(0).Item("datastore_id").ToString
                MyStructure.ServerRelationID = dt.Rows(0).Item("Relation_ID").ToString
                ' The stored server id replaces the caller's only when it is non-empty; DBNull
                ' reads as "" through ToString.
                MyStructure.ServerID = IIf(dt.Rows(0).Item("Server_ID").ToString = "" _
                                          , MyStructure.ServerID _
                                          , dt.Rows(0).Item("Server_ID").ToString)

                RetVal = True
            End If

        Catch ex As Exception

            WriteToErrorLog(msModuleName, "LoadEsxiDataStore", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Writes one sensor row matched by Name within ServerID, then its link to the server. Type,
    ''' Health and Value are written exactly as the caller set them.
    ''' </summary>
    Function InsertOrUpdateEsxiSensor(ByRef MyStructure As Esxi_Sensor) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim InsertNew As Boolean = False

            ' LoadEsxiSensor fills only id, ServerRelationID and ServerID, so the caller's
            ' measured values are never replaced before the write.
            LoadEsxiSensor(MyStructure)

            If MyStructure.id = "" Then

                MyStructure.id = GenerateSugarID()
                InsertNew = True

            End If

            Dim NVC As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
            NVC.Add("id", MyStructure.id)
            NVC.Add("name", MyStructure.Name)
            NVC.Add("date_modified", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            NVC.Add("deleted", 0)
            NVC.Add("modified_user_id", 1)
            NVC.Add("type", MyStructure.Type)
            NVC.Add("health", MyStructure.Health)
            NVC.Add("value", MyStructure.Value)

            If InsertNew Then
                NVC.Add("date_entered", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
                NVC.Add("created_by", 1)

                RetVal = RESTInsert("`sugarcrm`.`gr_esx_sensors`", NVC) = "0"
            Else
                RetVal = MakeZeroIfNull(RESTUpdate("`sugarcrm`.`gr_esx_sensors`" _
                                                                 , MyStructure.id _
                                                                 , NVC _
                                                                 , "ID")) = 1
            End If

            If RetVal Then

                ' As in the other writers, the sensor row already exists at this point even when
                ' False is returned for a missing ServerID.
                If MyStructure.ServerID = "" Then
                    Return False
                End If

                Dim MyRelation As Relation_Structure = New Relation_Structure
                MyRelation.id = MyStructure.ServerRelationID
                MyRelation.RelationTableName = "gr_esx_sensors_gr_esx_server_c"
                MyRelation.Table1RelationFieldName = "gr_esx_sensors_gr_esx_servergr_esx_server_ida"
                MyRelation.Table1RelationFieldValue = MyStructure.ServerID
                MyRelation.Table2RelationFieldName = "gr_esx_sensors_gr_esx_servergr_esx_sensors_idb"
                MyRelation.Table2RelationFieldValue = MyStructure.id
                RetVal = InsertOrUpdateRelation(MyRelation)

            End If


        Catch ex As Exception

            WriteToErrorLog(msModuleName, "InsertOrUpdateEsxiDataStore", ex.Message, Erl)

        End Try

        Return RetVal


    End Function
    ''' <summary>
    ''' Finds a sensor by Name among those already linked to ServerID. Only the first row's id,
    ''' relation id and server id are copied.
    ''' </summary>
    Function LoadEsxiSensor(ByRef MyStructure As Esxi_Sensor) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim sSql As String = ""
            sSql += " SELECT `gr_esx_sensors`.`id`, `gr_esx_sensors`.`name`, `gr_esx_sensors`.`type`, `gr_esx_sensors`.`health`  "
            sSql += "         , `gr_esx_sensors`.`value`, `gr_esx_sensors_gr_esx_server_c`.`id` AS `Relation_ID`  "
            sSql += "         , `gr_esx_sensors_gr_esx_server_c`.`gr_esx_sensors_gr_esx_servergr_esx_server_ida` AS `ServerID`  "
            sSql += " FROM `sugarcrm`.`gr_esx_sensors`  "
            sSql += " LEFT JOIN `sugarcrm`.`gr_esx_sensors_gr_esx_server_c` ON (`gr_esx_sensors`.`id` = `gr_esx_sensors_gr_esx_server_c`.`gr_esx_sensors_gr_esx_servergr_esx_sensors_idb`)  "
            sSql += " WHERE (`gr_esx_sensors`.`name` = '" & EscapeSqlValue(MyStructure.Name) & "'   "
            sSql += "    AND `gr_esx_sensors_gr_esx_server_c`.`gr_esx_sensors_gr_esx_servergr_esx_server_ida` = '" & EscapeSqlValue(MyStructure.ServerID) & "');  "

            Dim dt As DataTable

            dt = RESTBigGet(sSql)
            If dt.Rows.Count > 0 Then

                MyStructure.id = dt.Rows(0).Item("id").ToString
                MyStructure.ServerRelationID = dt.Rows(0).Item("Relation_ID").ToString
                MyStructure.ServerID = IIf(dt.Rows(0).Item("ServerID").ToString = "" _
                                          , MyStructure.ServerID _
                                          , dt.Rows(0).Item("ServerID").ToString)

                RetVal = True
            End If

        Catch ex As Exception

            WriteToErrorLog(msModuleName, "LoadEsxiSensor", ex.Message, Erl)

        End Try

        Return RetVal


    End Function
    ''' <summary>
    ''' Finds a VM by Name among those linked to ServerID. Exactly one match fills id, ServerID and
    ''' ServerRelationID and returns True. More than one match deletes every match and its link row,
    ''' then clears id and ServerRelationID, so the caller inserts one fresh VM; the function then
    ''' returns False.
    ''' </summary>
    Function LoadEsxiVM(ByRef MyStructure As Esxi_VM) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim sSql As String = ""
            sSql += "SELECT `gr_esx_vm`.`id`, `gr_esx_vm`.`name`, `gr_esx_vm`.`heartbeat`, `gr_esx_vm`.`overall`, `gr_esx_vm`.`config_stat` "
            sSql += vbTab & "    , `gr_esx_vm`.`operating_system`, `gr_esx_vm`.`memory`, `gr_esx_vm`.`cpu_cores`, `gr_esx_vm`.`snapshot`  "
            sSql += vbTab & "    , `gr_esx_vm`.`pwr`, `gr_esx_vm`.`tools`, `gr_esx_vm`.`uuid`, `gr_esx_vm_gr_esx_server_c`.`id` AS `RelationID`, `gr_esx_vm_gr_esx_server_c`.`gr_esx_vm_gr_esx_servergr_esx_server_ida` AS `ServerID`  "
            sSql += "FROM `sugarcrm`.`gr_esx_vm`  "
            sSql += "LEFT JOIN `sugarcrm`.`gr_esx_vm_gr_esx_server_c` ON (`gr_esx_vm`.`id` = `gr_esx_vm_gr_esx_server_c`.`gr_esx_vm_gr_esx_servergr_esx_vm_idb`)  "
            sSql += "WHERE (`gr_esx_vm`.`name` = '" & EscapeSqlValue(MyStructure.Name) & "') AND (`gr_esx_vm_gr_esx_server_c`.`gr_esx_vm_gr_esx_servergr_esx_server_ida` = '" & EscapeSqlValue(MyStructure.ServerID) & "'); "

            Dim dt As DataTable

            dt = RESTBigGet(sSql)
            ' Example: three matching rows give three link deletes and three VM deletes, and the
            ' structure ends with both ids empty.
            If dt.Rows.Count > 1 Then

                For Each dr As DataRow In dt.Rows

                    ' Each link row is removed before the VM row it points to.
                    DeleteMyRow("gr_esx_vm_gr_esx_server_c", "id", dr("RelationID"))
                    DeleteMyRow("gr_esx_vm", "id", dr("id"))
                    MyStructure.id = ""
                    MyStructure.ServerRelationID = ""

                Next

            ElseIf dt.Rows.Count = 1 Then

                MyStructure.id = dt.Rows(0).Item("id").ToString
                MyStructure.ServerID = IIf(dt.Rows(0).Item("ServerID").ToString = "" _
                                          , MyStructure.ServerID _
                                          , dt.Rows(0).Item("ServerID").ToString)

                MyStructure.ServerRelationID = dt.Rows(0).Item("RelationID").ToString

                RetVal = True

            End If

        Catch ex As Exception

            WriteToErrorLog(msModuleName, "LoadEsxiServer", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Inserts or updates one row of a link table named by MyStructure. It writes id,
    ''' date_modified, deleted = 0 and the two link columns. An empty id means a new id is generated
    ''' (and stored back in MyStructure) and the row inserted.
    ''' </summary>
    Function InsertOrUpdateRelation(ByRef MyStructure As Relation_Structure) As Boolean

        Dim RetVal As Boolean = False
        Try


            Dim InsertNew As Boolean
            InsertNew = False


10:

            If MyStructure.id = "" Then

                MyStructure.id = GenerateSugarID()
                InsertNew = True

            End If

20:
            Dim NVC As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection
            NVC.Add("id", MyStructure.id)
            NVC.Add("date_modified", Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss"))
            NVC.Add("deleted", 0)
            ' The column names come from the structure, so the same function serves the account,
            ' VM, datastore and sensor link tables.
            NVC.Add(MyStructure.Table1RelationFieldName, MyStructure.Table1RelationFieldValue)
            NVC.Add(MyStructure.Table2RelationFieldName, MyStructure.Table2RelationFieldValue)

30:

            If InsertNew Then
40:
                ' The table name is placed inside backticks under the `sugarcrm` schema; success
                ' is judged the same way as in the record writers.
                RetVal = RESTInsert("`sugarcrm`.`" & MyStructure.RelationTableName & "`", NVC) = "0"
            Else
50:

                RetVal = MakeZeroIfNull(RESTUpdate("`sugarcrm`.`" & MyStructure.RelationTableName & "`" _
                                                                 , MyStructure.id _
                                                                 , NVC _
                                                                 , "ID")) = 1

            End If


        Catch ex As Exception

            WriteToErrorLog(msModuleName, "InsertOrUpdateRelation", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Turns a value into a Double for comparison. Nothing gives 0. Numeric text gives its number
    ''' after commas and spaces are removed, e.g. "1, 234" → 1234. Other text gives ValueIfNull when
    ''' it is non-empty, else 0.
    ''' </summary>
    Private Function MakeZeroIfNull(oValue As Object, Optional ByVal ValueIfNull As Object = "") As Double

        Dim RetVal As Double = 0
        Try

            If oValue Is Nothing Then

            Else
                ' Stripping thousands separators and spaces lets IsNumeric accept values such as
                ' "1,000" or " 1 ".
                oValue = oValue.ToString.Replace(",", "").Replace(" ", "")
                If IsNumeric(oValue) Then
                    RetVal = CType(oValue, Double)
                Else
                    ' A non-numeric ValueIfNull fails to convert to Double here. The Catch logs
                    ' it, and 0 is returned.
                    If ValueIfNull <> "" Then
                        RetVal = ValueIfNull
                    End If
                End If

            End If

        Catch ex As Exception

            WriteToErrorLog(msModuleName, "MakeZeroIfNull", ex.Message, Erl)

        End Try

        Return RetVal

    End Function
    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal: Nothing gives "", backslashes are doubled,
    ''' and single quotes are doubled, e.g. a'b\c becomes a''b\\c.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal Value As String) As String

        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\\").Replace("'", "''")

    End Function

    ''' <summary>
    ''' Being a value type, the structure is passed ByRef so the Load and InsertOrUpdate functions
    ''' can write ids back into the caller's variable.
    ''' </summary>
    Structure Esxi_Server
        Dim id As String
        Dim AccountID As String
        Dim AccountRelationID As String
        Dim Name As String
        Dim ip_address As String
        Dim model As String
        Dim memory As String
        Dim socket_cores As String
        Dim total_cores As String
        Dim cpu_name As String
        Dim version As String
        Dim uuid As String
        Dim QuanoVo_Version As String
        Dim License_Name As String
        Dim License_Number As String
        Dim License_Expiration As String

        Dim Esxi_Sensors As List(Of Esxi_Sensor)
        Dim Esxi_VMs As List(Of Esxi_VM)
    End Structure
    ''' <summary>
    ''' Describes one row of a two-column link table. id is empty for a new link, and each TableN
    ''' pair gives a link column name and the id stored in it.
    ''' </summary>
    Structure Relation_Structure
        Dim id As String
        Dim date_modified As String
        Dim deleted As Integer

        Dim RelationTableName As String
        Dim Table1RelationFieldName As String
        Dim Table1RelationFieldValue As String

        Dim Table2RelationFieldName As String
        Dim Table2RelationFieldValue As String
    End Structure
    ''' <summary>
    ''' Holds one datastore. ServerID ties it to a server and is part of the lookup in
    ''' LoadEsxiDataStore; ServerRelationID is the id of that link row.
    ''' </summary>
    Structure Esxi_DataStore
        Dim id As String

        Dim Name As String
        Dim Health As String
        Dim Capacity As String
        Dim Free As String
        Dim UnUsed As String
        Dim Type_e As String
        Dim LasUpdate As String
        Dim DataStore_ID As String
        Dim ServerRelationID As String
        Dim ServerID As String

    End Structure
    ''' <summary>
    ''' Holds one sensor, looked up by Name together with ServerID.
    ''' </summary>
    Structure Esxi_Sensor
        Dim id As String

        Dim Type As String
        Dim Health As String
        Dim Name As String
        Dim Value As String
        Dim ServerRelationID As String
        Dim ServerID As String

    End Structure
    Structure Esxi_VM
        Dim id As String
        Dim ServerRelationID As String
        Dim ServerID As String
        Dim Name As String
        Dim heartbeat As String
        Dim overall As String
        Dim configstat As String
        Dim operatingsystem As String
        Dim memory As String
        Dim cpu_core As String
        Dim snapshot As String
        Dim powerstate As String
        Dim vmwaretools As String
        Dim uuid As String

    End Structure

End Module
