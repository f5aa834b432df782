' Serves a remote agent that runs password resets for one site location: the agent pulls due reset
' tasks and their dependency tasks, runs them, and posts the outcomes back. Every endpoint starts
' with ValidateAPICall, which reads the site's in-transit key and allowed IP ranges, checks the
' APIChecksum header against the SiteID, and returns the key. Outgoing rows are built into a
' DataTable, serialized to JSON, encrypted with that key and hex-encoded; posted results arrive in
' the same format and are decrypted before use. PostPasswordResets merges each result with its
' queue row, then updates the password record (UpdatePassword, which also writes history and
' notifies subscribers), records failures, updates dependency status, writes audit entries and
' deletes the queue row. Each helper opens its own connection, so the only state shared between
' calls lives in the database.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' Derives from the Web API base controller, which supplies the Request object that ValidateAPICall
''' reads headers from and that PostPasswordResets uses to build its responses.
''' </summary>
Public Class RemoteAgentResetsController
    Inherits System.Web.Http.ApiController

    'http://localhost/passwordstate77/api/RemoteAgentResets/passwordresets                       Method = GET    GetPasswordResets()
    'http://localhost/passwordstate77/api/RemoteAgentResets/dependencies                         Method = GET    GetDependencies()
    'http://localhost/passwordstate77/api/RemoteAgentResets/passwordresets                       Method = POST   PostPasswordResets()


    Public Function ValidateAPICall(SiteID As String) As Byte()
        Dim APIChecksum As String = ""
        Dim StrSQL As String = ""
        Dim AllowedIPRanges As String = ""
        ' InTransitKey stays Nothing and AllowedIPRanges stays empty when no SiteLocations row
        ' matches, so an unknown SiteID reaches the IP and checksum steps with no key and no range
        ' list.
        Dim InTransitKey As Byte() = Nothing

        ' An empty SiteID is the first rejection case, reported through the shared response helper
        ' with 401 Unauthorized and a message naming the missing SiteID.
        If SiteID = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No SiteID was specified."), True)
        End If

        ' Maintenance mode is checked once per call, after the SiteID test and ahead of the key
        ' lookup.
        Common.CheckMaintenanceMode()

        ' The connection string comes from the named entry in the application configuration; this
        ' lookup uses SqlClient with a named parameter, while the POST path uses OleDb with
        ' positional ones.
        Using SQLConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()
            Dim SQLcmd As New SqlClient.SqlCommand()

            ' The site's key and IP ranges are read by parameterized SiteID. If several rows
            ' matched, the While loop would leave the values from the last row read; with no row,
            ' both keep their initial values.
            StrSQL = "SELECT SiteID, InTransitKey, AllowedIPRanges "
            StrSQL += "FROM [SiteLocations] "
            StrSQL += "WHERE (SiteID = @SiteID)"

            SQLcmd = New SqlClient.SqlCommand(StrSQL, SQLConnection)
            SQLcmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim foo As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()
            If foo.HasRows Then
                While foo.Read
                    ' Both columns are stored encrypted and are decrypted with Crypto.AES_Decrypt,
                    ' which takes no key argument here. CheckNullByte wraps each column first so a
                    ' NULL column goes through the same path, and the decrypted key text becomes
                    ' the byte array used for all traffic with this site.
                    InTransitKey = Crypto.ToHexBytes(Crypto.AES_Decrypt(Common.CheckNullByte(foo("InTransitKey"))))
                    AllowedIPRanges = Crypto.AES_Decrypt(Common.CheckNullByte(foo("AllowedIPRanges")))
                End While
            End If
        End Using

        ' The agent must send an APIChecksum header; its absence is a 401 case. When the header
        ' appears more than once, FirstOrDefault takes only the first value.
        If Not Request.Headers.Contains("APIChecksum") Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No APIChecksum Header was found."), True)
        Else
            APIChecksum = Request.Headers.GetValues("APIChecksum").FirstOrDefault()
        End If

        ' Empty AllowedIPRanges means the site has no IP restriction, so any caller address
        ' passes. Otherwise the decrypted range list is tested by
        ' Common.IsIpAddressValidForSiteLocation, and a false result becomes a 403 Forbidden case
        ' rather than 401.
        Dim IPAllowed As Boolean = True
        If AllowedIPRanges <> "" Then
            If Common.IsIpAddressValidForSiteLocation(AllowedIPRanges) Then
                IPAllowed = True
            Else
                IPAllowed = False
            End If
        Else
            IPAllowed = True
        End If

        If Not IPAllowed Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address for Remote Site Location was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim DecryptedChecksum As String = ""
        ' The checksum shows the caller holds the site's in-transit key: the agent sends its
        ' SiteID encrypted with that key as a hex string, which is turned into bytes and decrypted
        ' here. For example, an agent for SiteID "7" must send a value that decrypts back to
        ' exactly "7".
        DecryptedChecksum = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(APIChecksum), InTransitKey)

        ' Any decrypted text that differs from the SiteID taken from the route is a 401 case.
        If SiteID <> DecryptedChecksum Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - Checksum did not match."), True)
        End If

        ' The key goes back to the endpoint, which needs it to encrypt its response or decrypt the
        ' posted body; callers use no other output of this method.
        Return InTransitKey
    End Function


    ' GET: api/RemoteAgentResets/passwordresets
    <ActionName("passwordresets")>
    Public Function GetPasswordResets(id As String) As System.Net.Http.HttpResponseMessage
        Dim StrSQL As String = ""
        Dim SiteID As String = id

        Dim InTransitKey As Byte() = Nothing
        ' Validation runs before any task data is read, and the returned key is the only key used
        ' to encrypt this response.
        InTransitKey = ValidateAPICall(SiteID)

        ' Column order here is a contract with the Rows.Add array below, which fills columns by
        ' position, and with the agent, which reads the JSON by column name. Adding or moving a
        ' column means changing both places in the same order. Typed columns (Int32, DateTime,
        ' Boolean) receive raw reader values; untyped ones default to String.
        Dim tmpDataTable As New DataTable
        tmpDataTable = New DataTable
        tmpDataTable.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
        tmpDataTable.Columns.Add("QueuedAt").DataType = System.Type.GetType("System.DateTime")
        tmpDataTable.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
        tmpDataTable.Columns.Add("Title")
        tmpDataTable.Columns.Add("UserName")
        tmpDataTable.Columns.Add("Description")
        tmpDataTable.Columns.Add("ExpiryDate").DataType = System.Type.GetType("System.DateTime")
        tmpDataTable.Columns.Add("URL")
        ' Password and OldPassword both come from queue columns of those names, decrypted
        ' server-side; they leave this method only inside the encrypted response.
        tmpDataTable.Columns.Add("Password")
        tmpDataTable.Columns.Add("OldPassword")
        tmpDataTable.Columns.Add("GenericField1")
        tmpDataTable.Columns.Add("GenericField2")
        tmpDataTable.Columns.Add("GenericField3")
        tmpDataTable.Columns.Add("GenericField4")
        tmpDataTable.Columns.Add("GenericField5")
        tmpDataTable.Columns.Add("GenericField6")
        tmpDataTable.Columns.Add("GenericField7")
        tmpDataTable.Columns.Add("GenericField8")
        tmpDataTable.Columns.Add("GenericField9")
        tmpDataTable.Columns.Add("GenericField10")
        tmpDataTable.Columns.Add("AccountTypeID")
        tmpDataTable.Columns.Add("AccountType")
        tmpDataTable.Columns.Add("Notes")
        tmpDataTable.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
        tmpDataTable.Columns.Add("PasswordList")
        tmpDataTable.Columns.Add("TreePath")
        tmpDataTable.Columns.Add("ADAccount").DataType = System.Type.GetType("System.Boolean")
        tmpDataTable.Columns.Add("ADDomainNetBIOS")
        tmpDataTable.Columns.Add("FQDN")
        tmpDataTable.Columns.Add("ADDomainLDAP")
        tmpDataTable.Columns.Add("ScheduledReset").DataType = System.Type.GetType("System.Boolean")
        tmpDataTable.Columns.Add("ScriptID")
        tmpDataTable.Columns.Add("PrivilegedAccountUserName")
        tmpDataTable.Columns.Add("PrivilegedAccountPassword")
        tmpDataTable.Columns.Add("EnablePassword")
        tmpDataTable.Columns.Add("KeyType")
        tmpDataTable.Columns.Add("PassPhrase")
        tmpDataTable.Columns.Add("PrivateKey")
        tmpDataTable.Columns.Add("HostID")
        tmpDataTable.Columns.Add("HostName")
        tmpDataTable.Columns.Add("HostType")
        tmpDataTable.Columns.Add("OperatingSystem")
        tmpDataTable.Columns.Add("SQLInstanceName")
        tmpDataTable.Columns.Add("DatabasePortNumber")
        tmpDataTable.Columns.Add("RemoteConnectionPortNumber")
        tmpDataTable.Columns.Add("DelayPasswordResetTasks")
        tmpDataTable.Columns.Add("Dependencies")
        ' ScriptID is filled from the queue row, while ScriptName and Script are sent as empty
        ' strings further down; only Inbuilt and Template come from the Scripts join.
        tmpDataTable.Columns.Add("ScriptName")
        tmpDataTable.Columns.Add("Script")
        ' LDAP comes from the ADDomains join and is typed Boolean; a queue row with no matching
        ' domain yields DBNull, which the DataTable column accepts.
        tmpDataTable.Columns.Add("LDAP").DataType = System.Type.GetType("System.Boolean")
        tmpDataTable.Columns.Add("Inbuilt")
        tmpDataTable.Columns.Add("Template")

        Using SQLConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()
            Dim SQLcmd As New SqlClient.SqlCommand()

            ' Selects this site's queue rows whose QueuedAt is not in the future, so tasks
            ' scheduled later stay queued until a later poll. ADDomains is joined on the NetBIOS
            ' name for the LDAP flag and Scripts on ScriptID for the Inbuilt and Template flags;
            ' the WHERE clause on ResetTasksQueue columns drops any row that has no queue side.
            StrSQL = "SELECT ResetTasksQueue.*, ADDomains.LDAP, Scripts.Inbuilt, Scripts.Template "
            StrSQL += "FROM [ResetTasksQueue] "
            StrSQL += "FULL OUTER JOIN [ADDomains] ON ADDomains.ADDomainNetBIOS = ResetTasksQueue.ADDomainNetBIOS "
            StrSQL += "LEFT OUTER JOIN [Scripts] ON Scripts.ScriptID = ResetTasksQueue.ScriptID "
            StrSQL += "WHERE (ResetTasksQueue.SiteID = @SiteID) AND (ResetTasksQueue.QueuedAt <= GetDate()) "
            ' Rows are sent ordered by PrivAccountReset ascending and then PasswordID, so rows
            ' with the lower PrivAccountReset value come first, grouped by password within each
            ' value.
            StrSQL += "ORDER BY ResetTasksQueue.PrivAccountReset ASC, ResetTasksQueue.PasswordID"

            SQLcmd = New SqlClient.SqlCommand(StrSQL, SQLConnection)
            SQLcmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim foo As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()
            If foo.HasRows Then
                While foo.Read
                    ' Each reader row maps positionally onto the columns above. ToString turns
                    ' DBNull into an empty string for text columns, while typed columns get the
                    ' raw value. Password and OldPassword go through Common.ExtractPasswordValue
                    ' after decryption, and each generic field through
                    ' Common.ExtractGenericFieldValue with its label. PrivilegedAccountPassword,
                    ' EnablePassword, PassPhrase and PrivateKey are decrypted with
                    ' Crypto.AES_Decrypt, so the JSON holds them as plain text before the outer
                    ' encryption is applied.
                    tmpDataTable.Rows.Add(New Object() {foo("ResetTaskQueueID"), _
                        foo("QueuedAt"), _
                        foo("PasswordID"), _
                        foo("Title").ToString, _
                        foo("UserName").ToString, _
                        foo("Description").ToString, _
                        foo("ExpiryDate"), _
                        foo("URL").ToString, _
                        Common.ExtractPasswordValue("Passwords", "PasswordID", foo("PasswordID"), "Password", Crypto.AES_Decrypt(Common.CheckNullByte(foo("Password")))), _
                        Common.ExtractPasswordValue("ResetTasksQueue", "PasswordID", foo("PasswordID"), "Password", Crypto.AES_Decrypt(Common.CheckNullByte(foo("OldPassword")))), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField1").ToString, "Generic Field 1", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField2").ToString, "Generic Field 2", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField3").ToString, "Generic Field 3", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField4").ToString, "Generic Field 4", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField5").ToString, "Generic Field 5", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField6").ToString, "Generic Field 6", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField7").ToString, "Generic Field 7", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField8").ToString, "Generic Field 8", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField9").ToString, "Generic Field 9", "True"), _
                        Common.ExtractGenericFieldValue(foo("PasswordID"), foo("GenericField10").ToString, "Generic Field 10", "True"), _
                        foo("AccountTypeID").ToString, _
                        foo("AccountType").ToString, _
                        foo("Notes").ToString, _
                        foo("PasswordListID"), _
                        foo("PasswordList").ToString, _
                        foo("TreePath").ToString, _
                        foo("ADAccount"), _
                        foo("ADDomainNetBIOS").ToString, _
                        foo("FQDN").ToString, _
                        foo("ADDomainLDAP").ToString, _
                        foo("ScheduledReset"), _
                        foo("ScriptID"), _
                        foo("PrivilegedAccountUserName").ToString, _
                        Crypto.AES_Decrypt(Common.CheckNullByte(foo("PrivilegedAccountPassword"))), _
                        Crypto.AES_Decrypt(Common.CheckNullByte(foo("EnablePassword"))), _
                        foo("KeyType").ToString, _
                        Crypto.AES_Decrypt(Common.CheckNullByte(foo("PassPhrase"))), _
                        Crypto.AES_Decrypt(Common.CheckNullByte(foo("PrivateKey"))), _
                        foo("HostID").ToString, _
                        foo("HostName").ToString, _
                        foo("HostType").ToString, _
                        foo("OperatingSystem").ToString, _
                        foo("SQLInstanceName").ToString, _
                        foo("DatabasePortNumber").ToString, _
                        foo("RemoteConnectionPortNumber").ToString, _
                        foo("DelayPasswordResetTasks").ToString, _
                        foo("Dependencies").ToString, _
                        "", _
                        "", _
                        foo("LDAP"), _
                        foo("Inbuilt").ToString, _
                        foo("Template").ToString})
                End While
                ' The site's progress fields are updated only when at least one task was found,
                ' passing True and "Password Reset"; PostPasswordResets later calls the same
                ' helper with False and the agent's ElapsedTime.
                Common.UpdateSiteLocationProgressFields(SiteID, True, "Password Reset", "")
            End If
            ' Reader and command are closed explicitly here; the Using block then disposes the
            ' connection.
            foo.Close()
            SQLcmd.Dispose()

        End Using

        ' Json.NET serializes the whole table as an array of row objects keyed by column name;
        ' that JSON is encrypted with the site's in-transit key and hex-encoded, so the body is
        ' one hex string. With no due tasks the agent still receives an encrypted empty array.
        Dim strResult As String = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(tmpDataTable), InTransitKey))
        tmpDataTable.Dispose()

        ' The body is plain string content holding the hex text rather than a JSON document; the
        ' agent must decrypt it with the same key.
        Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(strResult)}
    End Function


    ' GET: api/RemoteAgentResets/dependencies
    <ActionName("dependencies")>
    Public Function GetDependencies(id As String) As System.Net.Http.HttpResponseMessage
        Dim StrSQL As String = ""
        Dim SiteID As String = id

        Dim InTransitKey As Byte() = Nothing
        ' Same validation and key handling as GetPasswordResets; the returned key encrypts the
        ' dependency list built below.
        InTransitKey = ValidateAPICall(SiteID)

        ' Columns match the positional array further down; ScriptName and Script are always sent
        ' empty, and HostID, PasswordID and ScriptID are untyped columns, so they hold the
        ' reader's values as strings.
        Dim tmpDataTable As New DataTable
        tmpDataTable = New DataTable
        tmpDataTable.Columns.Add("TaskID").DataType = System.Type.GetType("System.Int32")
        tmpDataTable.Columns.Add("DependencyType")
        tmpDataTable.Columns.Add("DependencyName")
        tmpDataTable.Columns.Add("HostID")
        tmpDataTable.Columns.Add("PasswordID")
        tmpDataTable.Columns.Add("ScriptID")
        tmpDataTable.Columns.Add("ScriptName")
        tmpDataTable.Columns.Add("Script")
        tmpDataTable.Columns.Add("HostName")
        tmpDataTable.Columns.Add("SQLInstanceName")
        tmpDataTable.Columns.Add("DatabasePortNumber")
        tmpDataTable.Columns.Add("RemoteConnectionPortNumber")
        tmpDataTable.Columns.Add("OperatingSystem")
        tmpDataTable.Columns.Add("Inbuilt")
        tmpDataTable.Columns.Add("Template")

        Using SQLConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()
            Dim SQLcmd As New SqlClient.SqlCommand()

            ' Returns the reset tasks (dependencies) of passwords that currently have a queue row
            ' at this site, with host connection details and script flags. The INNER JOIN to
            ' ResetTasksQueue on PasswordID yields one copy of a task per queue row for that
            ' password: if PasswordID 12 has two queue rows, each of its tasks appears twice. No
            ' QueuedAt filter is applied here, so tasks for queue rows scheduled later are
            ' included too.
            StrSQL = "SELECT ResetTasks.*, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber, Hosts.OperatingSystem, Scripts.Inbuilt, Scripts.Template "
            StrSQL += "FROM [ResetTasks] "
            StrSQL += "INNER JOIN [Scripts] On Scripts.ScriptID = ResetTasks.ScriptID "
            StrSQL += "INNER JOIN [ResetTasksQueue] On ResetTasksQueue.PasswordID = ResetTasks.PasswordID "
            StrSQL += "LEFT OUTER JOIN [Hosts] On Hosts.HostID = ResetTasks.HostID "
            ' Tasks on hosts flagged Unmanaged are excluded. A task with HostID 0 passes the
            ' filter regardless of the Hosts join, so host-less tasks are kept and their host
            ' columns come back empty after ToString.
            StrSQL += "WHERE ((Hosts.Unmanaged = 0) OR (ResetTasks.HostID = 0)) AND (ResetTasksQueue.SiteID = @SiteID) "
            ' Ordered by password and then by OrderIndex, so each password's tasks reach the agent
            ' in OrderIndex sequence.
            StrSQL += "ORDER BY ResetTasks.PasswordID, ResetTasks.OrderIndex"

            SQLcmd = New SqlClient.SqlCommand(StrSQL, SQLConnection)
            SQLcmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim foo As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()
            If foo.HasRows Then
                While foo.Read
                    ' Positional fill matching the columns above; host fields come from the LEFT
                    ' JOIN and become empty strings when no host row matched.
                    tmpDataTable.Rows.Add(New Object() {foo("TaskID"), _
                        foo("DependencyType").ToString, _
                        foo("DependencyName").ToString, _
                        foo("HostID"), _
                        foo("PasswordID"), _
                        foo("ScriptID"), _
                        "", _
                        "", _
                        foo("HostName").ToString, _
                        foo("SQLInstanceName").ToString, _
                        foo("DatabasePortNumber").ToString, _
                        foo("RemoteConnectionPortNumber").ToString, _
                        foo("OperatingSystem").ToString, _
                        foo("Inbuilt").ToString, _
                        foo("Template").ToString})
                End While
            End If
            foo.Close()
            SQLcmd.Dispose()

        End Using

        ' Encrypted and hex-encoded the same way as the password reset response; this endpoint
        ' does not touch the site progress fields.
        Dim strResult As String = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(tmpDataTable), InTransitKey))
        tmpDataTable.Dispose()

        Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(strResult)}
    End Function


    ' POST: api/RemoteAgentResets/passwordresets
    <ActionName("passwordresets")>
    Public Function PostPasswordResets(<FromUri> id As String, <FromBody()> Result As AgentPostResults) As System.Net.Http.HttpResponseMessage
        Dim StrSQL As String = ""
        Dim SiteID As String = ""
        Dim FullPath As String = ""
        SiteID = id

        Dim InTransitKey As Byte() = Nothing
        ' The returned key decrypts the posted body. Validation runs outside the Try, so whatever
        ' it produces is not turned into the 500 response built in the Catch.
        InTransitKey = ValidateAPICall(SiteID)

        ' Any exception from decrypting, parsing, database work or the shared helpers stops
        ' processing of all remaining rows and returns 500 with the exception message. Rows
        ' already handled keep their database changes, since no transaction spans the loop.
        Try
            ' The body's EncryptedData is a hex string of the results JSON encrypted with the site
            ' key, the same format this controller uses for its own responses.
            Dim DecryptedResults As String = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(Result.EncryptedData), InTransitKey)

            Dim DataWithExecutionResults As New DataTable
            DataWithExecutionResults.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
            DataWithExecutionResults.Columns.Add("ExecutionTime")
            DataWithExecutionResults.Columns.Add("Outcome")
            DataWithExecutionResults.Columns.Add("ScriptName")
            DataWithExecutionResults.Columns.Add("ScriptResults")
            DataWithExecutionResults.Columns.Add("HostID")
            DataWithExecutionResults.Columns.Add("HostName")
            DataWithExecutionResults.Columns.Add("TaskID")
            DataWithExecutionResults.Columns.Add("Dependency")
            DataWithExecutionResults.Columns.Add("DependencyType")
            DataWithExecutionResults.Columns.Add("DependencyName")
            DataWithExecutionResults.Columns.Add("DependencyCount")
            ' Json.NET parses the agent's JSON into a DataTable whose columns come from the JSON
            ' itself. The code below reads ResetTaskQueueID, HostID, HostName, ScriptName,
            ' ExecutionTime, Outcome, ScriptResults, Dependency, TaskID, DependencyType and
            ' DependencyName from each row, so a result missing any of them throws and ends in the
            ' Catch.
            DataWithExecutionResults = JsonConvert.DeserializeObject(Of DataTable)(DecryptedResults)

            ' Merged schema: queue-side fields first, then the agent's outcome fields. The
            ' positional array in the matching loop must follow this exact order.
            Dim tmpDataTable As New DataTable
            tmpDataTable = New DataTable
            tmpDataTable.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
            tmpDataTable.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            tmpDataTable.Columns.Add("Title")
            tmpDataTable.Columns.Add("UserName")
            tmpDataTable.Columns.Add("Description")
            tmpDataTable.Columns.Add("ExpiryDate").DataType = System.Type.GetType("System.DateTime")
            tmpDataTable.Columns.Add("URL")
            tmpDataTable.Columns.Add("Password")
            tmpDataTable.Columns.Add("GenericField1")
            tmpDataTable.Columns.Add("GenericField2")
            tmpDataTable.Columns.Add("GenericField3")
            tmpDataTable.Columns.Add("GenericField4")
            tmpDataTable.Columns.Add("GenericField5")
            tmpDataTable.Columns.Add("GenericField6")
            tmpDataTable.Columns.Add("GenericField7")
            tmpDataTable.Columns.Add("GenericField8")
            tmpDataTable.Columns.Add("GenericField9")
            tmpDataTable.Columns.Add("GenericField10")
            tmpDataTable.Columns.Add("AccountTypeID")
            tmpDataTable.Columns.Add("AccountType")
            tmpDataTable.Columns.Add("Notes")
            tmpDataTable.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            tmpDataTable.Columns.Add("PasswordList")
            tmpDataTable.Columns.Add("TreePath")
            tmpDataTable.Columns.Add("ADAccount").DataType = System.Type.GetType("System.Boolean")
            tmpDataTable.Columns.Add("ADDomainNetBIOS")
            tmpDataTable.Columns.Add("FQDN")
            tmpDataTable.Columns.Add("ADDomainLDAP")
            tmpDataTable.Columns.Add("ScheduledReset").DataType = System.Type.GetType("System.Boolean")
            tmpDataTable.Columns.Add("HostID")
            tmpDataTable.Columns.Add("HostName")
            tmpDataTable.Columns.Add("ScriptName")
            tmpDataTable.Columns.Add("ExecutionTime")
            tmpDataTable.Columns.Add("Outcome")
            tmpDataTable.Columns.Add("ScriptResults")
            tmpDataTable.Columns.Add("Dependency")
            tmpDataTable.Columns.Add("TaskID")
            tmpDataTable.Columns.Add("DependencyType")
            tmpDataTable.Columns.Add("DependencyName")

            ' Builds one OleDb positional placeholder per result row and keeps the IDs in the same
            ' order. Three results give "?,?,?," which TrimEnd turns into "?,?,?". With no result
            ' rows the IN list is left empty, the query fails, and the Catch returns 500.
            Dim ResetTaskQueueList As String = ""
            Dim ResetTaskQueueIDs As New List(Of Object)
            For Each Row As DataRow In DataWithExecutionResults.Rows
                ResetTaskQueueList += "?,"
                ResetTaskQueueIDs.Add(Row("ResetTaskQueueID"))
            Next
            ResetTaskQueueList = ResetTaskQueueList.TrimEnd(",")

            Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Connection.Open()
                StrSQL = "SELECT ResetTasksQueue.*, Scripts.ScriptName "
                StrSQL += "FROM [ResetTasksQueue] "
                StrSQL += "LEFT OUTER JOIN [Scripts] On Scripts.ScriptID = ResetTasksQueue.ScriptID "
                ' Queue IDs are bound as parameters; only the placeholder list is built as text.
                ' The SiteID condition limits matches to this site's queue, so result rows naming
                ' another site's queue IDs find nothing and are skipped.
                StrSQL += "WHERE (ResetTasksQueue.ResetTaskQueueID In (" & ResetTaskQueueList & ")) AND (ResetTasksQueue.SiteID = ?) "
                StrSQL += "ORDER BY ResetTasksQueue.ResetTaskQueueID"

                Dim Command As New OleDbCommand(StrSQL, Connection)
                ' OleDb binds by position, not by name: the IDs must be added in placeholder order
                ' and SiteID last, matching the final ? in the WHERE clause.
                For Each ResetTaskQueueID As Object In ResetTaskQueueIDs
                    Command.Parameters.AddWithValue("ResetTaskQueueID", ResetTaskQueueID)
                Next
                Command.Parameters.AddWithValue("SiteID", SiteID)
                ' For each queue row, every result row with the same ResetTaskQueueID produces one
                ' merged row. Result rows with no matching queue row, such as an entry already
                ' deleted, produce nothing, while two results for one ID produce two merged rows
                ' that are both processed below.
                Dim Data As OleDbDataReader = Command.ExecuteReader()
                If Data.HasRows Then
                    While Data.Read
                        For Each Row As DataRow In DataWithExecutionResults.Rows
                            If Row("ResetTaskQueueID") = Data("ResetTaskQueueID") Then
                                ' Queue-side values come from the database reader and outcome
                                ' values from the agent's row. The queue's Password is decrypted
                                ' and passed through Common.ExtractPasswordValue; UpdatePassword
                                ' re-encrypts it when writing the password record.
                                tmpDataTable.Rows.Add(New Object() {Data("ResetTaskQueueID"), _
                                    Data("PasswordID"), _
                                    Data("Title").ToString, _
                                    Data("UserName").ToString, _
                                    Data("Description").ToString, _
                                    Data("ExpiryDate"), _
                                    Data("URL").ToString, _
                                    Common.ExtractPasswordValue("Passwords", "PasswordID", Data("PasswordID"), "Password", Crypto.AES_Decrypt(Common.CheckNullByte(Data("Password")))), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField1").ToString, "Generic Field 1", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField2").ToString, "Generic Field 2", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField3").ToString, "Generic Field 3", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField4").ToString, "Generic Field 4", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField5").ToString, "Generic Field 5", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField6").ToString, "Generic Field 6", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField7").ToString, "Generic Field 7", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField8").ToString, "Generic Field 8", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField9").ToString, "Generic Field 9", True), _
                                    Common.ExtractGenericFieldValue(Data("PasswordID"), Data("GenericField10").ToString, "Generic Field 10", True), _
                                    Data("AccountTypeID").ToString, _
                                    Data("AccountType").ToString, _
                                    Data("Notes").ToString, _
                                    Data("PasswordListID"), _
                                    Data("PasswordList").ToString, _
                                    Data("TreePath").ToString, _
                                    Data("ADAccount"), _
                                    Data("ADDomainNetBIOS").ToString, _
                                    Data("FQDN").ToString, _
                                    Data("ADDomainLDAP").ToString, _
                                    Data("ScheduledReset"), _
                                    Row("HostID").ToString, _
                                    Row("HostName").ToString, _
                                    Row("ScriptName").ToString, _
                                    Row("ExecutionTime"), _
                                    Row("Outcome"), _
                                    Row("ScriptResults"), _
                                    Row("Dependency"), _
                                    Row("TaskID").ToString, _
                                    Row("DependencyType").ToString, _
                                    Row("DependencyName").ToString})
                            End If
                        Next
                    End While
                End If
                Data.Close()
                Command.Dispose()
            End Using

            ' Each merged row is handled on its own, in queue ID order: password update or status
            ' flag, result audit, dependency status, optional failure copy, queue deletion, then
            ' the removal audit.
            For Each Row As DataRow In tmpDataTable.Rows
                ' Only a primary task (Dependency equal to "False") whose Outcome is "success",
                ' compared case-insensitively, changes the password record. Dependency rows never
                ' touch the Passwords table; they update ResetTasks further down.
                If Row("Dependency") = "False" And Row("Outcome").ToString.ToLower = "success" Then
                    ' Arguments are positional against UpdatePassword's signature; PasswordID and
                    ' AccountTypeID strings are converted to Integer on the call, so an empty
                    ' AccountTypeID throws and lands in the Catch. NotifyUsers is True, so
                    ' subscribers are emailed whenever their template is enabled.
                    UpdatePassword(Row("PasswordID").ToString, _
                                   Row("Title").ToString, _
                                   Row("UserName").ToString, _
                                   Row("Description").ToString, _
                                   Row("GenericField1"), _
                                   Row("GenericField2"), _
                                   Row("GenericField3"), _
                                   Row("GenericField4"), _
                                   Row("GenericField5"), _
                                   Row("GenericField6"), _
                                   Row("GenericField7"), _
                                   Row("GenericField8"), _
                                   Row("GenericField9"), _
                                   Row("GenericField10"), _
                                   Row("AccountTypeID").ToString, _
                                   Row("Notes").ToString, _
                                   Row("URL").ToString, _
                                   Row("Password"), _
                                   Row("ExpiryDate"), _
                                   Row("PasswordList").ToString, _
                                   Row("PasswordListID"), _
                                   True, _
                                   Row("ScheduledReset"))
                    ' After the record is written, the new password is handed to the shared helper
                    ' together with the account's UserName and ADAccount flag.
                    Common.UpdateSystemSettingsAndPrivilegedAccountsPasswords(Row("PasswordID"), Row("UserName"), Row("Password").ToString, Row("ADAccount"))
                    ' When Common.QueryAccessExpiresOnPasswordChange returns True for this
                    ' password, Common.RemovePasswordAccess is called with its title and list
                    ' details, with empty strings for its last three arguments.
                    If Common.QueryAccessExpiresOnPasswordChange(Row("PasswordID")) Then
                        Common.RemovePasswordAccess(Row("PasswordID"), Row("Title").ToString, Row("PasswordListID"), Row("PasswordList").ToString, "", "", "")
                    End If
                End If

                ' A failed primary task leaves the stored password unchanged and only sets
                ' ResetStatus to false with a fresh LastResetDate.
                If Row("Dependency") = "False" And Row("Outcome").ToString.ToLower <> "success" Then
                    UpdatePasswordResetStatus(Row("PasswordID"), False)
                End If

                Dim AuditMsg As String = ""

                ' FullPath joins folder path and list name for the audit text. A root TreePath of
                ' "\" with list "Servers" gives "\Servers", while TreePath "\IT" gives
                ' "\IT\Servers", so the separator is never doubled.
                If Row("TreePath").ToString = "\" Then
                    FullPath = Row("TreePath").ToString + Row("PasswordList").ToString
                Else
                    FullPath = Row("TreePath").ToString + "\" + Row("PasswordList").ToString
                End If

                ' Success text depends on the row kind: primary Active Directory accounts name the
                ' domain FQDN, the "Office 365" and "Azure Active Directory" account types name
                ' only the script and account, and other primary accounts also name the host.
                ' Dependency rows name the host unless HostID is "0" and append the dependency
                ' type and name when a type is present.
                If Row("Outcome").ToString.ToLower = "success" Then
                    If Row("Dependency") = "False" Then
                        If Row("ADAccount") = "True" Then
                            AuditMsg = String.Format("The Passwordstate API successfully reset the password for '{0}' ({1}) with the Active Directory domain '{2}'.", Row("UserName").ToString, FullPath, Row("FQDN").ToString)
                        ElseIf Row("AccountType").ToString = "Office 365" Or Row("AccountType").ToString = "Azure Active Directory" Then
                            AuditMsg = String.Format("The Passwordstate API successfully processed the Password Reset Script '{0}' for the account '{1}' ({2}).", Row("ScriptName").ToString, Row("UserName").ToString, FullPath)
                        Else
                            AuditMsg = String.Format("The Passwordstate API successfully processed the Password Reset Script '{0}' against Host '{1}' for the account '{2}' ({3}).", Row("ScriptName").ToString, Row("HostName").ToString, Row("UserName").ToString, FullPath)
                        End If
                    Else
                        If Not Row("HostID").ToString = "0" Then
                            AuditMsg = String.Format("The Passwordstate API successfully processed the Password Reset Script '{0}' against Host '{1}' for the account '{2}' " & " " & "({3}).", Row("ScriptName").ToString, Row("HostName").ToString, Row("UserName").ToString, FullPath)
                        Else
                            AuditMsg = String.Format("The Passwordstate API successfully processed the Password Reset Script '{0}' for the account '{1}' ({2}).", Row("ScriptName").ToString, Row("UserName").ToString, FullPath)
                        End If
                        If Not Row("DependencyType").ToString = "" Then
                            AuditMsg += String.Format(" Dependency Type = '{0}' and Dependency Name = '{1}'.", Row("DependencyType").ToString, Row("DependencyName").ToString)
                        End If
                    End If
                    ' Each success writes two audit entries, "Password Updated" and "Password
                    ' Reset Successful". The host argument is "0" when HostID is "0" and empty
                    ' otherwise.
                    If Row("HostID").ToString = "0" Then
                        Common.AddAuditingForAgent("Password Updated", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, Row("HostID").ToString, "WebAPI", "Web API", "Account", SiteID)
                        Common.AddAuditingForAgent("Password Reset Successful", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, Row("HostID").ToString, "WebAPI", "Web API", "Account", SiteID)
                    Else
                        Common.AddAuditingForAgent("Password Updated", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, "", "WebAPI", "Web API", "Account", SiteID)
                        Common.AddAuditingForAgent("Password Reset Successful", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, "", "WebAPI", "Web API", "Account", SiteID)
                    End If
                Else
                    ' Failure text mirrors the success branches and adds the agent's ScriptResults
                    ' as the error. For dependency rows the error text is appended only together
                    ' with a non-empty DependencyType.
                    If Row("Dependency") = "False" Then
                        If Row("ADAccount") = "True" Then
                            AuditMsg = String.Format("The Passwordstate API failed to reset the password for '{0}' ({1}) with the Active Directory domain '{2}'. As a result, no changes have been made to this record in Passwordstate. Error = {3}", Row("UserName").ToString, FullPath, Row("FQDN").ToString, Row("ScriptResults").ToString)
                        ElseIf Row("AccountType").ToString = "Office 365" Or Row("AccountType").ToString = "Azure Active Directory" Then
                            AuditMsg = String.Format("The Passwordstate API failed to process the Password Reset Script '{0}' for the account '{1}' ({2}). As a result, no changes have been made to this record in Passwordstate. Error = {3}", Row("ScriptName").ToString, Row("UserName").ToString, FullPath, Row("ScriptResults").ToString)
                        Else
                            AuditMsg = String.Format("The Passwordstate API failed to process the Password Reset Script '{0}' against Host '{1}' for the account '{2}' ({3}). As a result, no changes have been made to this record in Passwordstate. Error = {4}", Row("ScriptName").ToString, Row("HostName").ToString, Row("UserName").ToString, FullPath, Row("ScriptResults").ToString)
                        End If
                    Else
                        If Not Row("HostID").ToString = "0" Then
                            AuditMsg = String.Format("The Passwordstate API failed to process the Password Reset Script '{0}' against Host '{1}' for the account '{2}' ({3}).", Row("ScriptName").ToString, Row("HostName").ToString, Row("UserName").ToString, FullPath)
                        Else
                            AuditMsg = String.Format("The Passwordstate API failed To process the Password Reset Script '{0}' for the account '{1}' ({2}).", Row("ScriptName").ToString, Row("UserName").ToString, FullPath)
                        End If
                        If Not Row("DependencyType").ToString = "" Then
                            AuditMsg += String.Format(" Dependency Type = '{0}' and Dependency Name = '{1}'. Error = {2}", Row("DependencyType").ToString, Row("DependencyName").ToString, Row("ScriptResults").ToString)
                        End If
                    End If
                    ' A failure writes a single "Password Reset Failed" entry, with the same host
                    ' argument rule as the success entries.
                    If Row("HostID").ToString = "0" Then
                        Common.AddAuditingForAgent("Password Reset Failed", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, Row("HostID").ToString, "WebAPI", "Web API", "Account", SiteID)
                    Else
                        Common.AddAuditingForAgent("Password Reset Failed", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, "", "WebAPI", "Web API", "Account", SiteID)
                    End If
                End If

                ' Dependency rows record their outcome on their own ResetTasks row by TaskID,
                ' independently of how the primary task for the same password went.
                If Row("Dependency") = "True" Then
                    If Row("Outcome").ToString.ToLower = "success" Then
                        UpdateDependencyResetFields(Row("TaskID").ToString, True)
                    Else
                        UpdateDependencyResetFields(Row("TaskID").ToString, False)
                    End If
                End If

                ' Every merged row removes its queue entry, success or not, so the queue does not
                ' retry it. Failures are first copied to ResetTaskFailures; that copy reads the
                ' queue row, so it must run before the delete.
                If Row("Outcome").ToString.ToLower = "success" Then
                    DeleteRequestTasksQueueRecord(Row("ResetTaskQueueID"))
                Else
                    AddResetTaskFailuresHistory(Row("ResetTaskQueueID"))
                    DeleteRequestTasksQueueRecord(Row("ResetTaskQueueID"))
                End If

                ' The removal audit is written only for primary rows: it names the domain for AD
                ' accounts, adds nothing for the "Office 365" and "Azure Active Directory" types,
                ' and names the host otherwise. Dependency rows get no removal entry even though
                ' the delete above ran for them as well.
                If Row("Dependency") = "False" Then
                    If Row("ADAccount") = "True" Then
                        AuditMsg = String.Format("The Passwordstate API removed the account '{0}' (Password List = {1}, UserName = {2}, Description = {3}) from the Queue as the Process Reset Task is now complete. This account relates to an Active Directory account on the domain {4} ({5})", Row("Title").ToString, FullPath, Row("UserName").ToString, Row("Description").ToString, Row("ADDomainNetBIOS").ToString, Row("FQDN").ToString)
                    Else
                        If Row("AccountType").ToString = "Office 365" Or Row("AccountType").ToString = "Azure Active Directory" Then
                            AuditMsg = String.Format("The Passwordstate API removed the account '{0}' (Password List = {1}, UserName = {2}, Description = {3}) from the Queue as the Process Reset Task is now complete.", Row("Title").ToString, FullPath, Row("UserName").ToString, Row("Description").ToString)
                        Else
                            AuditMsg = String.Format("The Passwordstate API removed the account '{0}' (Password List = {1}, UserName = {2}, Description = {3}) from the Queue as the Process Reset Task is now complete. This account relates to the Host {4}.", Row("Title").ToString, FullPath, Row("UserName").ToString, Row("Description").ToString, Row("HostName").ToString)
                        End If
                    End If
                    If Row("HostID").ToString = "0" Then
                        Common.AddAuditingForAgent("Password Reset Removed from Queue", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, Row("HostID").ToString, "WebAPI", "Web API", "Account", SiteID)
                    Else
                        Common.AddAuditingForAgent("Password Reset Removed from Queue", AuditMsg, Row("PasswordListID"), Row("PasswordID"), 2, "", "WebAPI", "Web API", "Account", SiteID)
                    End If

                End If
            Next

            ' After all rows, the site's progress fields are updated with False and the
            ' agent-reported ElapsedTime; an exception earlier in the loop skips this call.
            Common.UpdateSiteLocationProgressFields(SiteID, False, "Password Reset", Result.ElapsedTime)
            tmpDataTable.Dispose()
            DataWithExecutionResults.Dispose()

        Catch ex As Exception
            ' The exception message becomes the HTTP reason phrase, so the agent sees it without
            ' any response body.
            Dim ErrorResponse As System.Net.Http.HttpResponseMessage = Request.CreateResponse(HttpStatusCode.InternalServerError)
            ErrorResponse.ReasonPhrase = String.Format("Message = '{0}'.", ex.Message.ToString)
            Return ErrorResponse
        End Try

        ' A 200 with an empty body covers the whole batch; no per-row status is returned to the
        ' agent.
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function


    ''' <summary>
    ''' Deletes one queue row by its ID through a positional parameter. Deleting an ID that no
    ''' longer exists affects no rows and is not reported.
    ''' </summary>
    Public Sub DeleteRequestTasksQueueRecord(ResetTaskQueueID As String)
        Dim StrSQL As String = ""
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            StrSQL = "DELETE FROM [ResetTasksQueue] WHERE (ResetTaskQueueID = ?)"
            Dim Command As New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("ResetTaskQueueID", ResetTaskQueueID)
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Copies one queue row's account fields into ResetTaskFailures before PostPasswordResets
    ''' deletes it. Password is copied as stored, without decrypting. The insert uses a second
    ''' connection because the first one still has its reader open while rows are read.
    ''' </summary>
    Public Sub AddResetTaskFailuresHistory(ResetTaskQueueID As String)
        Dim StrSQL As String = ""
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            Dim Command As New OleDbCommand(StrSQL, Connection)
            StrSQL = "SELECT * "
            StrSQL += "FROM [ResetTasksQueue] "
            StrSQL += "WHERE (ResetTaskQueueID = ?)"
            Command = New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("ResetTaskQueueID", ResetTaskQueueID)
            Dim Data As OleDbDataReader = Command.ExecuteReader()
            If Data.HasRows Then
                While Data.Read
                    Using ConnectionTwo As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        ' The column list, the placeholders and the parameters added below are
                        ' matched by position, so all three must change together.
                        StrSQL = "INSERT INTO [ResetTaskFailures] (QueuedAt, PasswordID, Title, UserName, Description, ExpiryDate, URL, Password, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, PasswordListID, PasswordList) "
                        StrSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        Dim CommandTwo As New OleDbCommand(StrSQL, ConnectionTwo)
                        CommandTwo.Parameters.AddWithValue("QueuedAt", Data("QueuedAt"))
                        CommandTwo.Parameters.AddWithValue("PasswordID", Data("PasswordID"))
                        CommandTwo.Parameters.AddWithValue("Title", Data("Title"))
                        CommandTwo.Parameters.AddWithValue("UserName", Data("UserName"))
                        CommandTwo.Parameters.AddWithValue("Description", Data("Description"))
                        CommandTwo.Parameters.AddWithValue("ExpiryDate", Data("ExpiryDate"))
                        CommandTwo.Parameters.AddWithValue("URL", Data("URL"))
                        CommandTwo.Parameters.AddWithValue("Password", Data("Password"))
                        CommandTwo.Parameters.AddWithValue("GenericField1", Data("GenericField1"))
                        CommandTwo.Parameters.AddWithValue("GenericField2", Data("GenericField2"))
                        CommandTwo.Parameters.AddWithValue("GenericField3", Data("GenericField3"))
                        CommandTwo.Parameters.AddWithValue("GenericField4", Data("GenericField4"))
                        CommandTwo.Parameters.AddWithValue("GenericField5", Data("GenericField5"))
                        CommandTwo.Parameters.AddWithValue("GenericField6", Data("GenericField6"))
                        CommandTwo.Parameters.AddWithValue("GenericField7", Data("GenericField7"))
                        CommandTwo.Parameters.AddWithValue("GenericField8", Data("GenericField8"))
                        CommandTwo.Parameters.AddWithValue("GenericField9", Data("GenericField9"))
                        CommandTwo.Parameters.AddWithValue("GenericField10", Data("GenericField10"))
                        CommandTwo.Parameters.AddWithValue("AccountTypeID", Data("AccountTypeID"))
                        CommandTwo.Parameters.AddWithValue("Notes", Data("Notes"))
                        CommandTwo.Parameters.AddWithValue("PasswordListID", Data("PasswordListID"))
                        CommandTwo.Parameters.AddWithValue("PasswordList", Data("PasswordList"))
                        ConnectionTwo.Open()
                        CommandTwo.ExecuteNonQuery()
                        ConnectionTwo.Close()
                        CommandTwo.Dispose()
                    End Using
                End While
            End If
            Data.Dispose()
            Command.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Writes a successful reset back to the Passwords table, then records history and optionally
    ''' notifies subscribers. Each generic field is encrypted or stored as given depending on the
    ''' list's column settings, and the values actually written are the ones passed on to
    ''' AddPasswordHistory.
    ''' </summary>
    Public Sub UpdatePassword(PasswordID As Integer, _
                              Title As String, _
                              UserName As String, _
                              Description As String, _
                              GenericField1 As Object, _
                              GenericField2 As Object, _
                              GenericField3 As Object, _
                              GenericField4 As Object, _
                              GenericField5 As Object, _
                              GenericField6 As Object, _
                              GenericField7 As Object, _
                              GenericField8 As Object, _
                              GenericField9 As Object, _
                              GenericField10 As Object, _
                              AccountTypeID As Integer, _
                              Notes As String, _
                              URL As String, _
                              Password As String, _
                              ExpiryDate As Object, _
                              PasswordList As String, _
                              PasswordListID As Integer, _
                              NotifyUsers As Boolean, _
                              ScheduledReset As Boolean)

        Dim StrSQL As String = ""

        ' Each settings array defaults to eight empty strings so index 7 exists when the list has
        ' no PasswordListColumnSettings row; with these defaults no generic field is encrypted.
        Dim GenericField1_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField2_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField3_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField4_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField5_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField6_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField7_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField8_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField9_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField10_Settings() As String = {"", "", "", "", "", "", "", ""}

        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            StrSQL = "SELECT * "
            StrSQL += "FROM [PasswordListColumnSettings] "
            StrSQL += "WHERE (PasswordListID = ?)"
            Dim Command As New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Dim Data As OleDbDataReader = Command.ExecuteReader()
            If Data.HasRows Then
                While Data.Read
                    ' Settings are stored as one semicolon-separated string per field, and element
                    ' 7 decides encryption below. A stored string with fewer than eight parts
                    ' makes that index lookup throw, which PostPasswordResets turns into a 500.
                    GenericField1_Settings = Data("GenericField1_Settings").Split(New Char() {";"c})
                    GenericField2_Settings = Data("GenericField2_Settings").Split(New Char() {";"c})
                    GenericField3_Settings = Data("GenericField3_Settings").Split(New Char() {";"c})
                    GenericField4_Settings = Data("GenericField4_Settings").Split(New Char() {";"c})
                    GenericField5_Settings = Data("GenericField5_Settings").Split(New Char() {";"c})
                    GenericField6_Settings = Data("GenericField6_Settings").Split(New Char() {";"c})
                    GenericField7_Settings = Data("GenericField7_Settings").Split(New Char() {";"c})
                    GenericField8_Settings = Data("GenericField8_Settings").Split(New Char() {";"c})
                    GenericField9_Settings = Data("GenericField9_Settings").Split(New Char() {";"c})
                    GenericField10_Settings = Data("GenericField10_Settings").Split(New Char() {";"c})
                End While
            End If
            Data.Dispose()
        End Using

        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' Sets the account fields, stamps LastUpdated, LastResetDate and HeartbeatPoll with
            ' the database clock, and sets ResetStatus and HeartbeatStatus to 1. Matching on both
            ' PasswordID and PasswordListID means a password moved to another list after it was
            ' queued is not updated.
            StrSQL = "UPDATE [Passwords] SET Title = ?, UserName = ?, Description = ?, GenericField1 = ?, GenericField2 = ?, GenericField3 = ?, GenericField4 = ?, GenericField5 = ?, GenericField6 = ?, GenericField7 = ?, GenericField8 = ?, GenericField9 = ?, GenericField10 = ?, AccountTypeID = ?, Notes = ?, URL = ?, Password = ?, ExpiryDate = ?, LastUpdated = GETDATE(), LastResetDate = GETDATE(), ResetStatus = 1, HeartbeatStatus = 1, HeartbeatPoll = GETDATE() "
            StrSQL += "WHERE (PasswordID = ?) AND (PasswordListID = ?)"

            Dim Command As New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("Title", Title)
            Command.Parameters.AddWithValue("UserName", UserName)
            Command.Parameters.AddWithValue("Description", Description)

            ' Nothing and DBNull are both written as NULL. When element 7 of the field's settings
            ' is "True", the value is prefixed with the PasswordID and a separator character,
            ' encrypted and stored as hex, and the local variable is replaced with that hex so the
            ' history row holds the same ciphertext. For PasswordID 42 and value "abc" the
            ' encrypted input is "42¿abc".
            If GenericField1 Is System.DBNull.Value Or GenericField1 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField1", System.DBNull.Value)
            ElseIf GenericField1_Settings(7) = "True" Then
                Dim GenericField1AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField1)
                Command.Parameters.AddWithValue("GenericField1", Crypto.ToHexString(GenericField1AES))
                GenericField1 = Crypto.ToHexString(GenericField1AES)
            Else
                Command.Parameters.AddWithValue("GenericField1", GenericField1)
            End If

            If GenericField2 Is System.DBNull.Value Or GenericField2 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField2", System.DBNull.Value)
            ElseIf GenericField2_Settings(7) = "True" Then
                Dim GenericField2AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField2)
                Command.Parameters.AddWithValue("GenericField2", Crypto.ToHexString(GenericField2AES))
                GenericField2 = Crypto.ToHexString(GenericField2AES)
            Else
                Command.Parameters.AddWithValue("GenericField2", GenericField2)
            End If

            If GenericField3 Is System.DBNull.Value Or GenericField3 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField3", System.DBNull.Value)
            ElseIf GenericField3_Settings(7) = "True" Then
                Dim GenericField3AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField3)
                Command.Parameters.AddWithValue("GenericField3", Crypto.ToHexString(GenericField3AES))
                GenericField3 = Crypto.ToHexString(GenericField3AES)
            Else
                Command.Parameters.AddWithValue("GenericField3", GenericField3)
            End If

            If GenericField4 Is System.DBNull.Value Or GenericField4 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField4", System.DBNull.Value)
            ElseIf GenericField4_Settings(7) = "True" Then
                Dim GenericField4AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField4)
                Command.Parameters.AddWithValue("GenericField4", Crypto.ToHexString(GenericField4AES))
                GenericField4 = Crypto.ToHexString(GenericField4AES)
            Else
                Command.Parameters.AddWithValue("GenericField4", GenericField4)
            End If

            If GenericField5 Is System.DBNull.Value Or GenericField5 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField5", System.DBNull.Value)
            ElseIf GenericField5_Settings(7) = "True" Then
                Dim GenericField5AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField5)
                Command.Parameters.AddWithValue("GenericField5", Crypto.ToHexString(GenericField5AES))
                GenericField5 = Crypto.ToHexString(GenericField5AES)
            Else
                Command.Parameters.AddWithValue("GenericField5", GenericField5)
            End If

            If GenericField6 Is System.DBNull.Value Or GenericField6 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField6", System.DBNull.Value)
            ElseIf GenericField6_Settings(7) = "True" Then
                Dim GenericField6AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField6)
                Command.Parameters.AddWithValue("GenericField6", Crypto.ToHexString(GenericField6AES))
                GenericField6 = Crypto.ToHexString(GenericField6AES)
            Else
                Command.Parameters.AddWithValue("GenericField6", GenericField6)
            End If

            If GenericField7 Is System.DBNull.Value Or GenericField7 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField7", System.DBNull.Value)
            ElseIf GenericField7_Settings(7) = "True" Then
                Dim GenericField7AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField7)
                Command.Parameters.AddWithValue("GenericField7", Crypto.ToHexString(GenericField7AES))
                GenericField7 = Crypto.ToHexString(GenericField7AES)
            Else
                Command.Parameters.AddWithValue("GenericField7", GenericField7)
            End If

            If GenericField8 Is System.DBNull.Value Or GenericField8 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField8", System.DBNull.Value)
            ElseIf GenericField8_Settings(7) = "True" Then
                Dim GenericField8AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField8)
                Command.Parameters.AddWithValue("GenericField8", Crypto.ToHexString(GenericField8AES))
                GenericField8 = Crypto.ToHexString(GenericField8AES)
            Else
                Command.Parameters.AddWithValue("GenericField8", GenericField8)
            End If

            If GenericField9 Is System.DBNull.Value Or GenericField9 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField9", System.DBNull.Value)
            ElseIf GenericField9_Settings(7) = "True" Then
                Dim GenericField9AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField9)
                Command.Parameters.AddWithValue("GenericField9", Crypto.ToHexString(GenericField9AES))
                GenericField9 = Crypto.ToHexString(GenericField9AES)
            Else
                Command.Parameters.AddWithValue("GenericField9", GenericField9)
            End If

            If GenericField10 Is System.DBNull.Value Or GenericField10 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField10", System.DBNull.Value)
            ElseIf GenericField10_Settings(7) = "True" Then
                Dim GenericField10AES As Byte() = Crypto.AES_Encrypt(PasswordID & "¿" & GenericField10)
                Command.Parameters.AddWithValue("GenericField10", Crypto.ToHexString(GenericField10AES))
                GenericField10 = Crypto.ToHexString(GenericField10AES)
            Else
                Command.Parameters.AddWithValue("GenericField10", GenericField10)
            End If
            ' The remaining parameters must stay in the order of the SET list: AccountTypeID,
            ' Notes, URL, Password, ExpiryDate, then the two WHERE values.
            Command.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            Command.Parameters.AddWithValue("Notes", Notes)
            Command.Parameters.AddWithValue("URL", URL)
            ' The password gets the same PasswordID prefix as encrypted generic fields but is
            ' bound as the encrypted byte array, not as a hex string.
            Command.Parameters.AddWithValue("Password", Crypto.AES_Encrypt(PasswordID & "¿" & Password))

            ' A non-null ExpiryDate is converted with CType to Date, so a value that cannot
            ' convert throws before the update runs.
            If ExpiryDate Is System.DBNull.Value Or ExpiryDate Is Nothing Then
                Command.Parameters.AddWithValue("ExpiryDate", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("ExpiryDate", CType(ExpiryDate, Date))
            End If

            Command.Parameters.AddWithValue("PasswordID", PasswordID)
            Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Using
        ' History receives the generic fields as written (hex ciphertext where encrypted) but the
        ' password as prefixed plain text, which AddPasswordHistory encrypts itself. This call
        ' runs even when the update matched no row.
        AddPasswordHistory(Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, PasswordID & "¿" & Password, ExpiryDate, PasswordList, PasswordID)

        ' PostPasswordResets always passes NotifyUsers as True, and the category used here is
        ' always "Password Updated".
        If NotifyUsers Then
            NotifySubscribers("Password Updated", PasswordListID, PasswordList, PasswordID, Title)
        End If

    End Sub

    ''' <summary>
    ''' Inserts one PasswordHistory row attributed to a fixed API user identity rather than a
    ''' person. Title, UserName and Description are cut to 255 characters and URL to 1000 with Left,
    ''' which returns shorter strings unchanged; Notes is not truncated. Generic fields are stored
    ''' exactly as received, so any encryption must already have been applied by the caller.
    ''' </summary>
    Public Sub AddPasswordHistory(ByVal Title As String, _
                                  ByVal UserName As String, _
                                  ByVal Description As String, _
                                  ByVal GenericField1 As Object, _
                                  ByVal GenericField2 As Object, _
                                  ByVal GenericField3 As Object, _
                                  ByVal GenericField4 As Object, _
                                  ByVal GenericField5 As Object, _
                                  ByVal GenericField6 As Object, _
                                  ByVal GenericField7 As Object, _
                                  ByVal GenericField8 As Object, _
                                  ByVal GenericField9 As Object, _
                                  ByVal GenericField10 As Object, _
                                  ByVal AccountTypeID As Integer, _
                                  ByVal Notes As String, _
                                  ByVal URL As String, _
                                  ByVal Password As String, _
                                  ByVal ExpiryDate As Object, _
                                  ByVal PasswordList As String, _
                                  ByVal PasswordID As Integer)

        Dim StrSQL As String = ""

        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' Column list, placeholders and parameter order below must stay aligned; OleDb binds
            ' parameters by position, not by the names given to AddWithValue.
            StrSQL = "INSERT INTO [PasswordHistory] (Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, Password, ExpiryDate, DateChanged, PasswordList, UserID, FirstName, Surname, PasswordID) "
            StrSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

            Dim Command As New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("Title", Left(Title, 255))
            Command.Parameters.AddWithValue("UserName", Left(UserName, 255))
            Command.Parameters.AddWithValue("Description", Left(Description, 255))

            If GenericField1 Is System.DBNull.Value Or GenericField1 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField1", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField1", GenericField1)
            End If

            If GenericField2 Is System.DBNull.Value Or GenericField2 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField2", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField2", GenericField2)
            End If

            If GenericField3 Is System.DBNull.Value Or GenericField3 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField3", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField3", GenericField3)
            End If

            If GenericField4 Is System.DBNull.Value Or GenericField4 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField4", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField4", GenericField4)
            End If

            If GenericField5 Is System.DBNull.Value Or GenericField5 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField5", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField5", GenericField5)
            End If

            If GenericField6 Is System.DBNull.Value Or GenericField6 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField6", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField6", GenericField6)
            End If

            If GenericField7 Is System.DBNull.Value Or GenericField7 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField7", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField7", GenericField7)
            End If

            If GenericField8 Is System.DBNull.Value Or GenericField8 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField8", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField8", GenericField8)
            End If

            If GenericField9 Is System.DBNull.Value Or GenericField9 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField9", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField9", GenericField9)
            End If

            If GenericField10 Is System.DBNull.Value Or GenericField10 Is Nothing Then
                Command.Parameters.AddWithValue("GenericField10", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("GenericField10", GenericField10)
            End If

            Command.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            Command.Parameters.AddWithValue("Notes", Notes)
            Command.Parameters.AddWithValue("URL", Left(URL, 1000))
            ' Password is encrypted here, so callers pass prefixed plain text, as UpdatePassword
            ' does with its PasswordID prefix.
            Command.Parameters.AddWithValue("Password", Crypto.AES_Encrypt(Password))
            If ExpiryDate Is System.DBNull.Value Or ExpiryDate Is Nothing Then
                Command.Parameters.AddWithValue("ExpiryDate", System.DBNull.Value)
            Else
                Command.Parameters.AddWithValue("ExpiryDate", CType(ExpiryDate, Date))
            End If
            ' DateChanged comes from Common.GetCurrentDateTime, while UpdatePassword's stamps use
            ' the database's GETDATE(), so the two timestamps come from different clocks.
            Command.Parameters.AddWithValue("DateChanged", Common.GetCurrentDateTime())
            Command.Parameters.AddWithValue("PasswordList", PasswordList)
            Command.Parameters.AddWithValue("UserID", "WebAPI")
            Command.Parameters.AddWithValue("FirstName", "Passwordstate")
            Command.Parameters.AddWithValue("Surname", "Web API")
            Command.Parameters.AddWithValue("PasswordID", PasswordID)
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Emails users who can see a password when the email template for Category is enabled.
    ''' Recipients come from two queries, list-level permissions and password-level permissions,
    ''' each combining security-group members with directly granted users. A user matched by both
    ''' queries is queued twice, since UNION removes duplicates only within one query.
    ''' </summary>
    Public Sub NotifySubscribers(ByVal Category As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal PasswordID As Integer, ByVal Title As String)
        Dim StrSQL As String = ""
        Dim Enabled As Boolean = False

        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            ' If several templates share the category, the last row read wins; with none, Enabled
            ' stays False and no email is queued. OleDb ignores the "@Category" name and binds it
            ' by position.
            StrSQL = "SELECT Enabled From [EmailTemplates] WHERE Category = ?"
            Dim Command As New OleDbCommand(StrSQL, Connection)
            Command.Parameters.AddWithValue("@Category", Category)
            Dim Data As OleDbDataReader = Command.ExecuteReader()
            If Data.HasRows Then
                While Data.Read()
                    Enabled = Data("Enabled")
                End While
            End If
            Data.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Using

        If Enabled Then
            Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Connection.Open()
                ' Both halves of the UNION skip users without an email address, ACL entries with
                ' Permissions 'G' and lists with notifications disabled; the first half reaches
                ' users through group membership, the second through direct user entries on the
                ' list ACL.
                StrSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                StrSQL += "FROM [SecurityGroupsMembership] "
                StrSQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                StrSQL += "RIGHT OUTER JOIN [PasswordListsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                StrSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                StrSQL += "WHERE (PasswordListsACL.SecurityGroupID Is Not NULL) AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.DisableNotifications = 0) "

                StrSQL += "UNION "

                StrSQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                StrSQL += "FROM [PasswordLists] INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID INNER JOIN "
                StrSQL += "[UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                StrSQL += "WHERE (PasswordLists.PasswordListID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.DisableNotifications = 0)"
                Dim Command As New OleDbCommand(StrSQL, Connection)
                ' The same value is added twice because each half of the UNION has its own
                ' positional placeholder.
                Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Dim Data As OleDbDataReader = Command.ExecuteReader()
                If Data.HasRows Then
                    While Data.Read
                        ' For the "Password Deleted" category the PasswordID argument is an empty
                        ' string, otherwise the password's ID; the only call in this controller
                        ' uses "Password Updated".
                        If Category = "Password Deleted" Then
                            Common.QueueEmail(Category, Data("UserID"), Data("EmailAddress").ToString, Data("FirstName").ToString, PasswordList, Title, "", "", "", "", PasswordListID, "", "Passwordstate", "Web API")
                        Else
                            Common.QueueEmail(Category, Data("UserID"), Data("EmailAddress").ToString, Data("FirstName").ToString, PasswordList, Title, "", "", "", "", PasswordListID, PasswordID, "Passwordstate", "Web API")
                        End If

                    End While
                End If
                Data.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End Using

            Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Connection.Open()
                ' Password-level recipients: group members and directly listed users on the
                ' password's own ACL. Unlike the list query no Permissions filter applies here,
                ' but the list's DisableNotifications flag still suppresses these emails.
                StrSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                StrSQL += "FROM [SecurityGroupsMembership] "
                StrSQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                StrSQL += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                StrSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID" & ChrW(160)
                StrSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                StrSQL += "WHERE (PasswordsACL.SecurityGroupID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordLists.DisableNotifications = 0) "

                StrSQL += "UNION "

                StrSQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                StrSQL += "FROM [UserAccounts] "
                StrSQL += "INNER JOIN [PasswordsACL] ON UserAccounts.UserID = PasswordsACL.UserID "
                StrSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID" & ChrW(160)
                StrSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                StrSQL += "WHERE (PasswordsACL.UserID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordLists.DisableNotifications = 0)"
                Dim Command As New OleDbCommand(StrSQL, Connection)
                Command.Parameters.AddWithValue("PasswordID", PasswordID)
                Command.Parameters.AddWithValue("PasswordID", PasswordID)
                Dim Data As OleDbDataReader = Command.ExecuteReader()
                If Data.HasRows Then
                    While Data.Read
                        If Category = "Password Deleted" Then
                            Common.QueueEmail(Category, Data("UserID"), Data("EmailAddress").ToString, Data("FirstName").ToString, PasswordList, Title, "", "", "", "", PasswordListID, "", "Passwordstate", "Web API")
                        Else
                            Common.QueueEmail(Category, Data("UserID"), Data("EmailAddress").ToString, Data("FirstName").ToString, PasswordList, Title, "", "", "", "", PasswordListID, PasswordID, "Passwordstate", "Web API")
                        End If

                    End While
                End If
                Data.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets only the reset status and LastResetDate for a password, leaving its value untouched;
    ''' PostPasswordResets calls it with False after a failed primary task. The match is on
    ''' PasswordID alone, while UpdatePassword also checks the list.
    ''' </summary>
    Public Sub UpdatePasswordResetStatus(PasswordID As Integer, ResetStatus As Boolean)
        Dim strSQL As String = ""
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            strSQL = "UPDATE [Passwords] SET ResetStatus = ?, LastResetDate = GETDATE() "
            strSQL += "WHERE (PasswordID = ?)"

            Dim Command As New OleDbCommand(strSQL, Connection)
            Command.Parameters.AddWithValue("ResetStatus", ResetStatus)
            Command.Parameters.AddWithValue("PasswordID", PasswordID)
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Records a dependency task's outcome on its ResetTasks row by TaskID. LastResetDate comes
    ''' from Common.GetCurrentDateTime rather than GETDATE(), and ResetStatus is bound from the
    ''' Boolean passed in by PostPasswordResets.
    ''' </summary>
    Private Sub UpdateDependencyResetFields(TaskID As String, ResetStatus As Boolean)
        Dim strSQL As String = ""
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            strSQL = "UPDATE [ResetTasks] SET ResetStatus = ?, LastResetDate = ? WHERE TaskID = ?"
            Dim Command As New OleDbCommand(strSQL, Connection)
            Command.Parameters.AddWithValue("ResetStatus", ResetStatus)
            Command.Parameters.AddWithValue("LastResetDate", Common.GetCurrentDateTime)
            Command.Parameters.AddWithValue("TaskID", TaskID)
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Using
    End Sub


End Class
