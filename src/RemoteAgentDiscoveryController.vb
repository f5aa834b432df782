' Serves the Web API that a remote site agent calls to collect its due discovery jobs and to post
' back the hosts, local accounts, Active Directory accounts and service dependencies it found.
' Every endpoint first calls ValidateAPICall, which checks the caller and returns the site's
' in-transit key. That key decrypts each posted payload and encrypts the job list sent out.
' GetDiscoveryJobs flags each job it hands out as in progress. Each Post handler, once it has
' applied the results, clears that flag through UpdateJobStatus and sets the next run through
' UpdateNextAgentSchedule. The helpers that run SQL each open their own connection per call.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Configuration
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' Inherits ApiController, so Request is the current HTTP request: ValidateAPICall reads its
''' headers, and the Post handlers build their 404, 500 and 200 replies from it with
''' Request.CreateResponse.
''' </summary>
Public Class RemoteAgentDiscoveryController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Gate for every endpoint in this class, returning the site's in-transit key after checking,
    ''' in order: that a SiteID was given, maintenance mode, that an APIChecksum header exists, that
    ''' the caller's address is inside the site's AllowedIPRanges when any are set, and that the
    ''' checksum decrypts under the site key to exactly the SiteID. Each failed check is reported
    ''' through Common.ShowHttpResponseMessage, with Unauthorized, or with Forbidden for the IP
    ''' check.
    ''' </summary>
    Function ValidateAPICall(ByVal SiteID As String) As Byte()
        Dim CheckSumProvided As String = ""
        Dim CheckSumCalculated As String = ""
        Dim AllowedIPRanges As String = ""
        Dim InTransitKey As Byte() = Nothing

        ' An empty SiteID is reported before any database work is done.
        If SiteID = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No SiteID was specified."), True)
        End If

        ' Check for Maintenance Mode
        Common.CheckMaintenanceMode()

        ' The site's key and IP list are read on a connection that is closed at End Using, before
        ' any header is examined.
        Using SQLConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConn.Open()

            Dim EmptySQLCmd As New SqlCommand
            ' CheckSumCalculated briefly holds the query text here. It is cleared and reused for
            ' the decrypted checksum further down.
            CheckSumCalculated = "SELECT SiteID, InTransitKey, AllowedIPRanges "
            CheckSumCalculated &= "FROM [SiteLocations] "
            CheckSumCalculated &= "WHERE (SiteID = @SiteID)"
            Dim SQLCmd As New SqlCommand(CheckSumCalculated, SQLConn)
            SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

            ' Both columns are stored encrypted at rest. AES_Decrypt recovers the in-transit key
            ' as hex text, which ToHexBytes turns into raw key bytes, and it recovers the IP range
            ' list as plain text. If several rows share the SiteID, the last one read wins.
            If SQLReader.HasRows Then
                While SQLReader.Read()
                    InTransitKey = Crypto.ToHexBytes(Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("InTransitKey"))))
                    AllowedIPRanges = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("AllowedIPRanges")))
                End While
            End If
        End Using

        ' The checksum travels in a header rather than the body, so the same check serves both the
        ' GET and the POST endpoints. Only the first value of the header is used.
        If Not Request.Headers.Contains("APIChecksum") Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No APIChecksum Header was found."), True)
        Else
            CheckSumProvided = Request.Headers.GetValues("APIChecksum").FirstOrDefault()
        End If

        ' Check IP Address being used against allowed IP's, if enabled
        Dim ipAddressOK As Boolean = True
        ' An empty AllowedIPRanges means the feature is off and every address passes. Otherwise
        ' Common.IsIpAddressValidForSiteLocation decides, using the decrypted list.
        If AllowedIPRanges <> "" Then
            If Common.IsIpAddressValidForSiteLocation(AllowedIPRanges) Then
                ipAddressOK = True
            Else
                ipAddressOK = False
            End If
        Else
            ipAddressOK = True
        End If

        If ipAddressOK = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address for Remote Site Location was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' The agent proves it holds the site key by sending the SiteID encrypted with that key and
        ' hex-encoded, and decrypting it with the stored key must give back the SiteID exactly.
        ' Example: for site "3", a checksum the agent made with this site's key decrypts to "3"
        ' and passes. One made with another site's key yields different text and is reported as a
        ' mismatch.
        CheckSumCalculated = ""
        CheckSumCalculated = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(CheckSumProvided), InTransitKey)

        If SiteID <> CheckSumCalculated Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - Checksum did not match."), True)
        End If

        ' Every caller uses the returned key to decrypt the agent's EncryptedData.
        ' GetDiscoveryJobs also uses it to encrypt its reply.
        ValidateAPICall = InTransitKey
    End Function



    ''' <summary>
    ''' Returns the site's due discovery jobs as one hex string: a DataTable of job settings, with
    ''' stored secrets decrypted from their at-rest form, serialised to JSON and encrypted with the
    ''' site's in-transit key. Each job returned is flagged in progress as it is read, so later
    ''' polls skip it until its results are posted.
    ''' </summary>
    <System.Web.Http.ActionName("DiscoveryJobs")>
    Function GetDiscoveryJobs(ByVal id As String) As Net.Http.HttpResponseMessage
        Dim sql As String = ""
        ' The route id is the SiteID, and every filter below uses this value.
        Dim SiteID As String = id

        Dim InTransitKey As Byte() = Nothing
        ' Validation runs before anything is read, and the key it returns is kept for encrypting
        ' the response at the end.
        InTransitKey = ValidateAPICall(SiteID)

        Dim dt As New DataTable
        dt = New DataTable
        ' Column order here must match the positional values passed to dt.Rows.Add below, so
        ' adding or moving a column means moving its value to the same place in that call. Only a
        ' few columns are typed (Int32, DateTime, Boolean). The rest default to String, so most
        ' IDs reach the agent as text.
        dt.Columns.Add("DiscoveryJobID").DataType = GetType(System.Int32)
        dt.Columns.Add("JobName")
        dt.Columns.Add("JobDescription")
        dt.Columns.Add("JobType")
        dt.Columns.Add("DiscoverDependencies")
        dt.Columns.Add("LastLogon").DataType = GetType(System.DateTime)
        dt.Columns.Add("OperatingSystems")
        dt.Columns.Add("PasswordListID")
        dt.Columns.Add("InitialPassword")
        dt.Columns.Add("Title")
        dt.Columns.Add("Description")
        dt.Columns.Add("ScriptID")
        dt.Columns.Add("WindowsServicesScriptID")
        dt.Columns.Add("IISAppPoolsScriptID")
        dt.Columns.Add("ScheduledTasksScriptID")
        dt.Columns.Add("PrivilegedAccountID")
        dt.Columns.Add("PrivilegedAccountUserName")
        dt.Columns.Add("PrivilegedAccountPassword")
        dt.Columns.Add("EnablePassword")
        dt.Columns.Add("KeyType")
        dt.Columns.Add("PassPhrase")
        dt.Columns.Add("PrivateKey")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("EnablePasswordResetSchedule")
        dt.Columns.Add("PasswordResetSchedule")
        dt.Columns.Add("AddDaysToExpiryDate")
        dt.Columns.Add("TreePath")
        dt.Columns.Add("PopulateTagWithOU").DataType = GetType(System.Boolean)
        dt.Columns.Add("SimulationMode").DataType = GetType(System.Boolean)
        dt.Columns.Add("RemoteConnectionType")
        dt.Columns.Add("RemoteConnectionPortNumber")
        dt.Columns.Add("HostNotFound")
        dt.Columns.Add("AccountsToDiscover")
        dt.Columns.Add("AccountsToExclude")
        dt.Columns.Add("PasswordResetEnabled")
        dt.Columns.Add("RequiresCheckOut")
        dt.Columns.Add("ChangeOnCheckin")
        dt.Columns.Add("CheckInSchedule")
        dt.Columns.Add("GenRandomPassword").DataType = GetType(System.Boolean)
        dt.Columns.Add("ResetPassword").DataType = GetType(System.Boolean)
        dt.Columns.Add("ADAccountTypeID")
        dt.Columns.Add("WindowsAccountTypeID")
        dt.Columns.Add("ADDomainID")
        dt.Columns.Add("ADDomainNetBIOS")
        dt.Columns.Add("FQDN")
        dt.Columns.Add("PasswordGeneratorID")
        dt.Columns.Add("ValidationScriptID")
        dt.Columns.Add("IncHostName")
        dt.Columns.Add("IncTagName")
        dt.Columns.Add("ExcHostName")
        dt.Columns.Add("ExcTagName")
        dt.Columns.Add("AdminGroupName")
        dt.Columns.Add("LDAP").DataType = GetType(System.Boolean)
        dt.Columns.Add("OUs")
        dt.Columns.Add("SecurityGroups")

        ' The Active Directory and Windows account type IDs are looked up once per call and copied
        ' unchanged into every job row.
        Dim ADAccountTypeID As String = Common.QueryAccountTypeID("Active Directory")
        Dim WindowsAccountTypeID As String = Common.QueryAccountTypeID("Windows")

        Using SQLConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConn.Open()

            Dim SQLCmd As New SqlCommand
            ' PrivilegedAccounts is an INNER JOIN, so a job whose PrivilegedAccountID matches no
            ' privileged account is never returned. PasswordLists and ADDomains are FULL OUTER
            ' JOINs, so a Hosts job with no list or no domain still comes back with those columns
            ' null. The ToString calls below turn those nulls into empty strings.
            sql = "SELECT DiscoveryJobs.*, PrivilegedAccounts.UserName AS PrivilegedAccountUserName, PrivilegedAccounts.Password AS PrivilegedAccountPassword, PrivilegedAccounts.KeyType, PrivilegedAccounts.PassPhrase, PrivilegedAccounts.PrivateKey, PrivilegedAccounts.EnablePassword, ADDomains.ADDomainID, ADDomains.FQDN, ADDomains.LDAP, ADDomains.ADDomainNetBIOS, "
            sql &= "PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordGeneratorID "
            sql &= "FROM [DiscoveryJobs] "
            sql &= "FULL OUTER JOIN [PasswordLists] ON PasswordLists.PasswordListID = DiscoveryJobs.PasswordListID "
            sql &= "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = DiscoveryJobs.PrivilegedAccountID "
            sql &= "FULL OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = DiscoveryJobs.ADDomainID "
            ' Non-Hosts jobs also need a list with PasswordResetEnabled = 1. A job is due when
            ' RunNow is set, or when NextAgentSchedule has passed and the job is not already in
            ' progress. NextAgentSchedule only moves when results are posted.
            sql &= "WHERE (DiscoveryJobs.Enabled = 1) AND ((DiscoveryJobs.JobType <> 'Hosts' AND PasswordLists.PasswordResetEnabled = 1) OR (DiscoveryJobs.JobType = 'Hosts')) AND (DiscoveryJobs.SiteID = @SiteID) AND ((DiscoveryJobs.RunNow = 1) OR ((NextAgentSchedule <= GetDate()) AND (ISNULL(DiscoveryJobs.InProgress, 0) = 0))) "
            SQLCmd = New SqlCommand(sql, SQLConn)
            SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

            If SQLReader.HasRows Then

                ' The five secret columns are decrypted per row from their stored form. The table
                ' then holds them as plain text until it is serialised and encrypted with the
                ' in-transit key below.
                While SQLReader.Read()
                    Dim PrivilegedAccountPassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("PrivilegedAccountPassword")))
                    Dim EnablePassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("EnablePassword")))
                    Dim PassPhrase = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("PassPhrase")))
                    Dim PrivateKey = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("PrivateKey")))
                    Dim InitialPassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("InitialPassword")))

                    ' Values are passed by position in the same order as the columns defined
                    ' above. Values passed without ToString keep their database type until the
                    ' typed column converts them, and a null there is stored as DBNull.
                    dt.Rows.Add(SQLReader("DiscoveryJobID"), SQLReader("JobName"), SQLReader("JobDescription").ToString(), SQLReader("JobType").ToString(), SQLReader("DiscoverDependencies").ToString(), SQLReader("LastLogon"), SQLReader("OperatingSystems").ToString(), SQLReader("PasswordListID"),
                     InitialPassword, SQLReader("Title").ToString(), SQLReader("Description").ToString(), SQLReader("ScriptID").ToString(), SQLReader("WindowsServicesScriptID").ToString(), SQLReader("IISAppPoolsScriptID").ToString(), SQLReader("ScheduledTasksScriptID").ToString(), SQLReader("PrivilegedAccountID").ToString(),
                     SQLReader("PrivilegedAccountUserName").ToString(), PrivilegedAccountPassword, EnablePassword, SQLReader("KeyType").ToString(), PassPhrase, PrivateKey, SQLReader("PasswordList").ToString(), SQLReader("EnablePasswordResetSchedule").ToString(), SQLReader("PasswordResetSchedule").ToString(), SQLReader("AddDaysToExpiryDate").ToString(), SQLReader("TreePath").ToString(),
                     SQLReader("PopulateTagWithOU"), SQLReader("SimulationMode"), SQLReader("RemoteConnectionType").ToString(), SQLReader("RemoteConnectionPortNumber").ToString(), SQLReader("HostNotFound"), SQLReader("AccountsToDiscover").ToString(), SQLReader("AccountsToExclude").ToString(), SQLReader("PasswordResetEnabled"), SQLReader("RequiresCheckOut"), SQLReader("ChangeOnCheckin"), SQLReader("CheckInSchedule").ToString(),
                     SQLReader("GenRandomPassword"), SQLReader("ResetPassword"), ADAccountTypeID, WindowsAccountTypeID, SQLReader("ADDomainID").ToString(), SQLReader("ADDomainNetBIOS").ToString(), SQLReader("FQDN").ToString(), SQLReader("PasswordGeneratorID").ToString(), SQLReader("ValidationScriptID").ToString(), SQLReader("IncHostName").ToString(), SQLReader("IncTagName").ToString(), SQLReader("ExcHostName").ToString(), SQLReader("ExcTagName").ToString(), SQLReader("AdminGroupName").ToString(), SQLReader("LDAP"), SQLReader("OUs").ToString(), SQLReader("SecurityGroups").ToString())

                    ' Sets InProgress = 1 and clears RunNow as soon as the job is read, using a
                    ' separate connection while this reader is still open. Together with the WHERE
                    ' clause, this keeps the job from being handed out again on the next poll
                    ' until its results are posted.
                    UpdateJobStatus(SQLReader("DiscoveryJobID"), "")
                End While

                ' Update Site Locations Status Table
                Common.UpdateSiteLocationProgressFields(SiteID, True, "Discovery Job", "")

            End If
            SQLReader.Close()
            SQLCmd.Dispose()
        End Using

        ' The whole table is serialised, so a poll with no due jobs still sends an encrypted empty
        ' JSON array. The hex string is the entire response body.
        Dim JsonDataToEncrypt As String = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(dt), InTransitKey))
        dt.Dispose()

        ' The body is plain text holding the hex string, not a JSON document, so the agent has to
        ' hex-decode and decrypt it before parsing.
        Return New Net.Http.HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(JsonDataToEncrypt)}

    End Function

    ''' <summary>
    ''' Two states share one routine. An empty DiscoveryTook means the job has just been handed out
    ''' (InProgress = 1). Any other value means its results arrived (InProgress = 0, with the
    ''' duration stored). Both clear RunNow. OleDb placeholders are positional, so DiscoveryTook
    ''' must be added before DiscoveryJobID to match the order of the ? marks.
    ''' </summary>
    Sub UpdateJobStatus(ByVal DiscoveryJobID As String, ByVal DiscoveryTook As String)
        Dim sql As String = ""
        ' The SQL Server connection string is reused for OleDb by putting the SQL Server Native
        ' Client provider in front of it. Every OleDb connection in this class is built the same
        ' way.
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            If DiscoveryTook = "" Then
                sql = "UPDATE [DiscoveryJobs] SET InProgress = 1, RunNow = 0 WHERE DiscoveryJobID = ?"
                Dim DBCmd As New OleDbCommand(sql, DBConnection)
                DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
                DBConnection.Open()
                DBCmd.ExecuteNonQuery()
                DBConnection.Close()
                DBCmd.Dispose()
                DBConnection.Dispose()

            Else
                sql = "UPDATE [DiscoveryJobs] SET InProgress = 0, RunNow = 0, DiscoveryTook = ? WHERE DiscoveryJobID = ?"
                Dim DBCmd As New OleDbCommand(sql, DBConnection)
                DBCmd.Parameters.AddWithValue("DiscoveryTook", DiscoveryTook)
                DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
                DBConnection.Open()
                DBCmd.ExecuteNonQuery()
                DBConnection.Close()
                DBCmd.Dispose()
                DBConnection.Dispose()
            End If
        End Using

    End Sub



    ''' <summary>
    ''' Applies a host discovery run posted by the agent. It decrypts the list of hosts found and
    ''' compares it by HostName with the site's existing hosts, queuing unknown ones as "Host
    ''' Added". It then marks or deletes this job's hosts that were not found, according to the
    ''' job's HostNotFound setting. Finally it adds the new hosts, writes history, emails, audits
    ''' and closes the job. In simulation mode every decision is still reported and written to
    ''' history, but no host is added, changed, marked or deleted.
    ''' </summary>
    <System.Web.Http.ActionName("hostdiscovery")>
    Function PostHostDiscovery(<FromUri()> ByVal id As String, <FromBody()> ByVal Result As AgentPostResults) As Net.Http.HttpResponseMessage
        Dim sql As String = ""
        Dim SiteID As String = id
        ' One timestamp is taken up front, so every history row from this run shares the same
        ' ExecutedAt.
        Dim CurrentDateTime As Date = Common.GetCurrentDateTime()

        Dim InTransitKey As Byte() = Nothing
        ' This call sits outside the Try, so a validation failure is not turned into the 500
        ' response that the Catch below produces.
        InTransitKey = ValidateAPICall(SiteID)

        Try
            Dim DiscoveryJobID As String = Result.DiscoveryJobID
            ' EncryptedData is hex text encrypted with the site's in-transit key. The decrypted
            ' result is DataTable JSON whose rows must carry HostName, OperatingSystem, Tag and
            ' HostType, the columns read below.
            Dim DecryptedData = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(Result.EncryptedData), InTransitKey)

            Dim table As New DataTable
            table.Columns.Add("HostName")
            table.Columns.Add("OperatingSystem")
            table.Columns.Add("Tag")
            table.Columns.Add("HostType")
            table.Columns.Add("Status")
            table = JsonConvert.DeserializeObject(Of DataTable)(DecryptedData)

            Dim JobName As String = ""
            Dim JobDescription As String = ""
            Dim JobType As String = ""
            ' PopulateTagWithOU is kept as text, read through ToString from the job row, and is
            ' compared with "True" wherever it is used.
            Dim PopulateTagWithOU As String = "False"
            Dim SimulationMode As Boolean = False
            ' HostNotFound chooses what happens to a host of this job that the agent no longer
            ' reports. A value of 1 marks it unmanaged, 2 deletes it if nothing uses it, and any
            ' other value leaves it alone.
            Dim HostNotFound As Integer = 0
            Dim Interval As String = ""
            Dim DiscoveryHour As Integer = 0
            Dim DiscoveryMinute As Integer = 0
            Dim DayOfWeek As Integer = 0
            Dim DayOfMonth As Integer = 0
            Dim RemoteConnectionType As String = ""
            Dim RemoteConnectionPortNumber As String = ""

            Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                DBConnection.Open()

                Dim EmptySQLCmd As New SqlCommand
                sql = "SELECT * "
                sql &= "FROM [DiscoveryJobs] "
                ' Filtering on SiteID as well as DiscoveryJobID means a site can only post results
                ' for its own jobs. Any other job ID gets a 404 before any data changes.
                sql &= "WHERE (DiscoveryJobID = @DiscoveryJobID) AND (SiteID = @SiteID)"
                Dim SQLCmd As New SqlCommand(sql, DBConnection)
                SQLCmd.Parameters.AddWithValue("@DiscoveryJobID", DiscoveryJobID)
                SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

                If Not SQLReader.HasRows Then
                    ' Returning inside the Using still closes the connection. For an unknown job,
                    ' no status, schedule or history is touched.
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If

                If SQLReader.HasRows Then
                    While SQLReader.Read()
                        PopulateTagWithOU = SQLReader("PopulateTagWithOU").ToString()
                        ' These direct assignments rely on implicit conversion, so a null in
                        ' SimulationMode, HostNotFound or the schedule integers raises an error,
                        ' which the Catch reports as a 500.
                        SimulationMode = SQLReader("SimulationMode")
                        RemoteConnectionType = SQLReader("RemoteConnectionType").ToString()
                        RemoteConnectionPortNumber = SQLReader("RemoteConnectionPortNumber").ToString()
                        JobName = SQLReader("JobName").ToString()
                        JobDescription = SQLReader("JobDescription").ToString()
                        JobType = SQLReader("JobType").ToString()
                        HostNotFound = SQLReader("HostNotFound")
                        ' Interval and the hour, minute and day fields are kept only for
                        ' UpdateNextAgentSchedule at the end of the run.
                        Interval = SQLReader("Interval").ToString()
                        DiscoveryHour = SQLReader("DiscoveryHour")
                        DiscoveryMinute = SQLReader("DiscoveryMinute")
                        DayOfWeek = SQLReader("DayOfWeek")
                        DayOfMonth = SQLReader("DayOfMonth")
                    End While
                End If
            End Using

            Dim ExistingHosts As New DataTable
            ExistingHosts.Columns.Add("HostID")
            ExistingHosts.Columns.Add("HostName")
            ExistingHosts.Columns.Add("OperatingSystem")
            ExistingHosts.Columns.Add("Tag")
            ExistingHosts.Columns.Add("ADOU")
            ExistingHosts.Columns.Add("HostType")
            ExistingHosts.Columns.Add("DiscoveryJobID")
            ExistingHosts.Columns.Add("Unmanaged").DataType = GetType(System.Boolean)

            Dim fullHostDiscoverResults As New DataTable
            fullHostDiscoverResults.Columns.Add("HostName")
            fullHostDiscoverResults.Columns.Add("OperatingSystem")
            fullHostDiscoverResults.Columns.Add("Tag")
            fullHostDiscoverResults.Columns.Add("HostType")
            fullHostDiscoverResults.Columns.Add("Status")

            ' ExistingHosts is a snapshot of every non-folder host in the site, whichever job
            ' added it, taken before any host is added. A discovered name that another job already
            ' added is therefore treated as known and is not added again.
            ExistingHosts = QueryExistingHosts(DiscoveryJobID, SiteID)

            ' The first pass runs over what the agent found. A HostName absent from the whole site
            ' becomes a pending "Host Added" row. A known host only gets its Tag refreshed, and
            ' only when tags follow the OU and simulation is off.
            For Each Row As DataRow In table.Rows

                If Common.QueryValueExistsInDataTable(ExistingHosts, "HostName", Row("HostName").ToString()) = False Then
                    fullHostDiscoverResults.Rows.Add(Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("Tag").ToString(), Row("HostType").ToString(), "Host Added")
                Else
                    ' Check Tag matches up with OU value in AD - if Tag column is populated with the OU value
                    If PopulateTagWithOU = "True" Then
                        If SimulationMode = False Then
                            CheckHostOUCorrect(Row("HostName").ToString(), Row("Tag").ToString(), ExistingHosts)
                        End If
                    End If
                End If
            Next

            ' The second pass runs over what the site already has. Only hosts owned by this job
            ' are candidates, and only when the agent did not report them and they are not already
            ' unmanaged. Example: with HostNotFound = 2, such a host is deleted and reported only
            ' when HostInUse finds no passwords and no reset tasks on it. A host still in use is
            ' left alone and is not reported.
            For Each Row As DataRow In ExistingHosts.Rows
                ' QueryExistingHosts stores DiscoveryJobID as text, so this compares text with the
                ' posted job ID. A host with no DiscoveryJobID holds an empty string and is never
                ' a candidate.
                If Row("DiscoveryJobID") = DiscoveryJobID Then
                    If Common.QueryValueExistsInDataTable(table, "HostName", Row("HostName").ToString()) = False Then
                        If Row("Unmanaged").ToString() <> "True" Then
                            If HostNotFound = 1 Then	' Mark Host as Unmanaged
                                If SimulationMode = False Then
                                    SetHostToUnmanaged(Row("HostID"), Row("HostName"), JobName, SiteID)
                                End If
                                fullHostDiscoverResults.Rows.Add(Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("Tag").ToString(), Row("HostType").ToString(), "Host Set to Unmanaged")
                            End If
                            If HostNotFound = 2 Then	' Delete Host Off PasswordState if it's not associated with any passwords.
                                If HostInUse(Row("HostID")) = False Then
                                    If SimulationMode = False Then
                                        DeleteHost(Row("HostID"), Row("HostName"), JobName, SiteID)
                                    End If
                                    fullHostDiscoverResults.Rows.Add(Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("Tag").ToString(), Row("HostType").ToString(), "Host Deleted")
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The third pass turns pending rows into changes. Hosts are inserted only here and
            ' only outside simulation, while every result row, whether added, unmanaged or
            ' deleted, gets a history record flagged with the job's SimulationMode.
            For Each Row As DataRow In fullHostDiscoverResults.Rows
                If SimulationMode = False Then
                    If Row("Status") = "Host Added" Then
                        AddHost(Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("Tag").ToString(), Row("HostType").ToString(), PopulateTagWithOU, DiscoveryJobID, RemoteConnectionType, RemoteConnectionPortNumber, SiteID)
                    End If
                End If

                AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), Row("HostType").ToString(), Row("OperatingSystem").ToString(), Row("Tag").ToString(), "", "", "", Row("Status").ToString())
            Next

            ' Email off results to users		
            If Common.CheckIfEmailTemplateEnabled("Discovery Job Results") Then
                ' The email goes out only when the "Discovery Job Results" template is enabled,
                ' and it lists the same rows that were written to history.
                SendNewDiscoveryJobResultsEmailReport(fullHostDiscoverResults, DiscoveryJobID, JobName, JobDescription, JobType, SimulationMode)
            End If

            ' Add auditing
            Common.AddAuditingForAgent("Discovery Job Completed", "The Passwordstate API finished executing the Host Discovery Job called '" & JobName & "'.", 0, 0, 2, "0", "WebAPI", "Web API", "Account", SiteID)

            ' These closing steps sit at the end of the Try. An exception earlier in the run skips
            ' them, leaving InProgress at 1, as it was set when the job was handed out, and
            ' leaving NextAgentSchedule unchanged.
            UpdateJobStatus(DiscoveryJobID, Result.ElapsedTime)

            ' Update Site Locations Status Table
            Common.UpdateSiteLocationProgressFields(SiteID, False, "Discovery Job", Result.ElapsedTime)

            ' Uses the Interval, hour, minute, weekday and month-day values read from the job row
            ' at the start of this handler.
            UpdateNextAgentSchedule(DiscoveryJobID, Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth)

            fullHostDiscoverResults.Dispose()
            table.Dispose()
            ExistingHosts.Dispose()
        Catch ex As Exception
            Dim resp = Request.CreateResponse(HttpStatusCode.InternalServerError)
            ' The exception message is returned in the reason phrase of the 500 response, and the
            ' closing updates of the job are skipped.
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp

        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function


    ''' <summary>
    ''' Writes one DiscoveryJobHistory row per reported result. Callers fill only the fields that
    ''' fit the job type and pass empty strings for the rest; account jobs, for example, pass a
    ''' UserName but empty HostType, OperatingSystem and Tag. Values bind positionally, so the
    ''' AddWithValue order must follow the column list of the INSERT.
    ''' </summary>
    Sub AddDiscoveryJobHistory(ByVal DiscoveryJobID As String, ByVal ExecutedAt As DateTime, ByVal JobType As String, ByVal SimulationMode As Boolean, ByVal HostName As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal Tag As String, ByVal UserName As String, ByVal DependencyType As String, ByVal DependencyName As String, ByVal Results As String)
        Dim sql As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim DBCmd As New OleDbCommand(sql, DBConnection)

            sql = "INSERT INTO [DiscoveryJobHistory] (DiscoveryJobID, ExecutedAt, JobType, SimulationMode, HostName, HostType, OperatingSystem, Tag, UserName, DependencyType, DependencyName, Results) "
            sql &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            DBCmd = New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            DBCmd.Parameters.AddWithValue("ExecutedAt", ExecutedAt)
            DBCmd.Parameters.AddWithValue("JobType", JobType)
            DBCmd.Parameters.AddWithValue("SimulationMode", SimulationMode)
            DBCmd.Parameters.AddWithValue("HostName", HostName)
            DBCmd.Parameters.AddWithValue("HostType", HostType)
            DBCmd.Parameters.AddWithValue("OperatingSystem", OperatingSystem)
            DBCmd.Parameters.AddWithValue("Tag", Tag)
            DBCmd.Parameters.AddWithValue("UserName", UserName)
            DBCmd.Parameters.AddWithValue("DependencyType", DependencyType)
            DBCmd.Parameters.AddWithValue("DependencyName", DependencyName)
            DBCmd.Parameters.AddWithValue("Results", Results)
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Applies a local account discovery run. Each reported account is looked up among the site's
    ''' reset-enabled passwords for the same user, host and account type. Any account not found is
    ''' added to the job's password list, optionally with a freshly generated password and an
    ''' immediate reset. Failure rows from the agent are reported instead of added, and so are
    ''' already-stored accounts when ReportAllActivities is "True". Results go to history and email,
    ''' then the job is closed and rescheduled as in the host handler.
    ''' </summary>
    <System.Web.Http.ActionName("accountdiscovery")>
    Function PostAccountDiscovery(<FromUri()> ByVal id As String, <FromBody()> ByVal Result As AgentPostResults) As Net.Http.HttpResponseMessage
        Dim sql As String = ""
        Dim SiteID As String = id
        Dim CurrentDateTime As Date = Common.GetCurrentDateTime()

        Dim InTransitKey As Byte() = Nothing
        InTransitKey = ValidateAPICall(SiteID)

        Try
            Dim DiscoveryJobID As String = Result.DiscoveryJobID
            Dim DecryptedData = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(Result.EncryptedData), InTransitKey)

            Dim table As New DataTable
            table.Columns.Add("HostID")
            table.Columns.Add("HostName")
            table.Columns.Add("OperatingSystem")
            table.Columns.Add("UserName")
            table.Columns.Add("NewTitle")
            table.Columns.Add("AccountTypeID")
            table.Columns.Add("NewDescription")
            table.Columns.Add("Results")
            ' The decrypted rows must carry HostID, HostName, OperatingSystem, UserName, NewTitle,
            ' AccountTypeID, NewDescription and Results. HostID and AccountTypeID are used as
            ' stored IDs, both for matching and for the insert.
            table = JsonConvert.DeserializeObject(Of DataTable)(DecryptedData)

            Dim JobName As String = ""
            Dim JobDescription As String = ""
            Dim JobType As String = ""
            Dim SimulationMode As Boolean = False
            Dim HostID As String = ""
            Dim Interval As String = ""
            Dim DiscoveryHour As Integer = 0
            Dim DiscoveryMinute As Integer = 0
            Dim DayOfWeek As Integer = 0
            Dim DayOfMonth As Integer = 0
            Dim PasswordList As String = ""
            Dim PasswordListID As String = ""
            Dim EnablePasswordResetSchedule As Boolean = False
            Dim PasswordResetSchedule As String = ""
            Dim AddDaysToExpiryDate As String = ""
            Dim GenRandomPassword As Boolean = False
            Dim PasswordGeneratorID As Integer = 0
            Dim ReportAllActivities As String = ""
            Dim PasswordResetEnabled As Boolean = False
            Dim PrivilegedAccountID As Integer = 0
            Dim ScriptID As Integer = 0
            Dim RequiresCheckOut As Boolean = False
            Dim ChangeOnCheckin As Boolean = False
            Dim CheckInSchedule As String = ""
            Dim ValidationScriptID As Integer = 0
            Dim InitialPassword As String = ""
            Dim ResetPassword As Boolean = False
            Dim HeartbeatEnabled As Boolean = False

            Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                DBConnection.Open()

                Dim EmptySQLCmd As New SqlCommand
                sql = "SELECT DiscoveryJobs.*, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordGeneratorID "
                sql &= "FROM [DiscoveryJobs] "
                ' The INNER JOIN on PasswordLists means a job with no matching list gets a 404
                ' below, so every account added here lands in a list.
                sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = DiscoveryJobs.PasswordListID "
                sql &= "WHERE (DiscoveryJobs.DiscoveryJobID = @DiscoveryJobID) AND (DiscoveryJobs.SiteID = @SiteID)"
                Dim SQLCmd As New SqlCommand(sql, DBConnection)
                SQLCmd.Parameters.AddWithValue("@DiscoveryJobID", DiscoveryJobID)
                SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

                If Not SQLReader.HasRows Then
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If

                If SQLReader.HasRows Then
                    While SQLReader.Read()
                        SimulationMode = SQLReader("SimulationMode")
                        JobName = SQLReader("JobName").ToString()
                        JobDescription = SQLReader("JobDescription").ToString()
                        JobType = SQLReader("JobType").ToString()
                        Interval = SQLReader("Interval").ToString()
                        DiscoveryHour = SQLReader("DiscoveryHour")
                        DiscoveryMinute = SQLReader("DiscoveryMinute")
                        DayOfWeek = SQLReader("DayOfWeek")
                        DayOfMonth = SQLReader("DayOfMonth")
                        PasswordList = SQLReader("PasswordList").ToString()
                        PasswordListID = SQLReader("PasswordListID").ToString()
                        ' Boolean and Integer locals are filled from ToString text and converted
                        ' implicitly. A bit column reads as "True" and becomes True, while a null
                        ' becomes "" and raises a conversion error, which the Catch reports as a
                        ' 500.
                        EnablePasswordResetSchedule = SQLReader("EnablePasswordResetSchedule").ToString()
                        PasswordResetSchedule = SQLReader("PasswordResetSchedule").ToString()
                        AddDaysToExpiryDate = SQLReader("AddDaysToExpiryDate").ToString()
                        PasswordResetEnabled = SQLReader("PasswordResetEnabled").ToString()
                        PrivilegedAccountID = SQLReader("PrivilegedAccountID").ToString()
                        ScriptID = SQLReader("ScriptID").ToString()
                        RequiresCheckOut = SQLReader("RequiresCheckOut").ToString()
                        ChangeOnCheckin = SQLReader("ChangeOnCheckin").ToString()
                        CheckInSchedule = SQLReader("CheckInSchedule").ToString()
                        ValidationScriptID = SQLReader("ValidationScriptID").ToString()
                        GenRandomPassword = SQLReader("GenRandomPassword").ToString()
                        ' The job's InitialPassword is decrypted once and used for every new
                        ' account, unless GenRandomPassword replaces it per account below.
                        InitialPassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("InitialPassword")))
                        ResetPassword = SQLReader("ResetPassword").ToString()
                        PasswordGeneratorID = SQLReader("PasswordGeneratorID")
                        ' ReportAllActivities stays text and is compared with "True". Any other
                        ' value, including an empty one, suppresses the informational rows.
                        ReportAllActivities = SQLReader("ReportAllActivities").ToString()
                        HeartbeatEnabled = SQLReader("HeartbeatEnabled").ToString()
                    End While
                End If
            End Using

            Dim ExistingPasswords As New DataTable
            ExistingPasswords = New DataTable
            ExistingPasswords.Columns.Add("PasswordID")
            ExistingPasswords.Columns.Add("Title")
            ExistingPasswords.Columns.Add("UserName")
            ExistingPasswords.Columns.Add("HostName")

            Dim DiscoveryResults As New DataTable
            DiscoveryResults = New DataTable
            DiscoveryResults.Columns.Add("HostName")
            DiscoveryResults.Columns.Add("UserName")
            DiscoveryResults.Columns.Add("Results")

            ' An empty payload is not an error. The job still completes normally, and the only
            ' visible trace is the summary row when ReportAllActivities is on.
            If table.Rows.Count <> 0 Then

                For Each Row As DataRow In table.Rows
                    ' Rows whose Results begins with "failure:" in any letter case are errors from
                    ' the agent. For example, "Failure: access denied" is reported and logged, but
                    ' it is never looked up or added.
                    If Left(Row("Results").ToString().ToLower(), 8) = "failure:" Then
                        DiscoveryResults.Rows.Add(Row("HostName").ToString(), "", Row("Results").ToString())
                        AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", "", "", "", Row("Results").ToString())
                    Else
                        ' HostID receives the new PasswordID from AddPassword, so it is cleared
                        ' for each row to keep an earlier account's ID from carrying over.
                        HostID = ""

                        ' Check to see if the account discovered already exists in Passwordstate
                        ExistingPasswords = QueryExistingLocalAccount(Row("UserName").ToString(), Row("HostID").ToString(), Row("AccountTypeID").ToString(), SiteID)

                        ' Only a zero count leads to an insert. One or more matches in any
                        ' reset-enabled list of the site count as already stored.
                        If ExistingPasswords.Rows.Count = 0 Then

                            If SimulationMode = False Then

                                ' Create new random password first, if this option has been selected
                                If GenRandomPassword = True Then
                                    ' Asks the generator for one password using the list's
                                    ' PasswordGeneratorID, and the first entry overwrites
                                    ' InitialPassword. This runs for every new account, so each
                                    ' one gets its own generated value.
                                    Dim passwords As New List(Of GeneratePassword)
                                    passwords = Common.GetRandomPassword(PasswordGeneratorID, "1", PasswordListID)
                                    InitialPassword = passwords(0).Password
                                End If

                                ' Per-account copies let Mac OS X hosts opt out without changing
                                ' the job settings for the remaining rows. For "mac os x" in any
                                ' letter case, the account is stored with reset disabled and no
                                ' reset is queued.
                                Dim AccountResetEnabled As Boolean = PasswordResetEnabled
                                Dim AccountResetPassword As Boolean = ResetPassword
                                If Row("OperatingSystem").ToLower() = "mac os x" Then
                                    AccountResetEnabled = False
                                    AccountResetPassword = False
                                End If

                                ' Add new Account to Passwordstate
                                HostID = AddPassword("0", Row("HostID"), Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("NewTitle").ToString(), Row("UserName").ToString(), Row("AccountTypeID"), InitialPassword,
                                 PasswordList, PasswordListID, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, AccountResetEnabled, Row("NewDescription").ToString(), PrivilegedAccountID, ScriptID, RequiresCheckOut,
                                 ChangeOnCheckin, CheckInSchedule, ValidationScriptID, SiteID, HeartbeatEnabled)

                                If AccountResetPassword = True Then
                                    ' Me is needed because the local Boolean ResetPassword hides
                                    ' the method of the same name. The new PasswordID and the
                                    ' value just stored are passed in, so the reset starts from
                                    ' that value.
                                    Me.ResetPassword(HostID, False, "Account Discovery", InitialPassword, JobName, Row("HostID"), SiteID)
                                End If
                            End If
                            ' The agent's own Results text is reported for new accounts. In
                            ' simulation mode the row is reported even though nothing was stored.
                            DiscoveryResults.Rows.Add(Row("HostName").ToString(), Row("UserName").ToString(), Row("Results").ToString())
                            AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), "", "", Row("Results").ToString())
                        Else
                            ' Each row QueryExistingLocalAccount returns is reported on its own,
                            ' naming the list and tree path where the account lives. An account
                            ' stored in two lists, or a password with several reset tasks,
                            ' therefore gives several rows.
                            If ReportAllActivities = "True" Then
                                For Each Row2 As DataRow In ExistingPasswords.Rows
                                    Dim ResultsAlreadyExists As String = ""
                                    ResultsAlreadyExists = "The account '" + Row("UserName").ToString() + "' for Host '" + Row("HostName").ToString() + "' already exists in the Passwordstate database, and stored in the Password List '" + Row2("PasswordList").ToString() + "' (" + Row2("TreePath").ToString() + ")."
                                    DiscoveryResults.Rows.Add(Row("HostName").ToString(), Row("UserName").ToString(), ResultsAlreadyExists)
                                    AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), "", "", ResultsAlreadyExists)
                                Next
                            End If
                        End If

                    End If
                Next

            Else

                ' With no rows from the agent and ReportAllActivities on, one summary row stands
                ' in for the whole run. Without it, the email shows the no-accounts note instead.
                If ReportAllActivities = "True" Then
                    DiscoveryResults.Rows.Add("All Hosts Scanned", "", "There were no new accounts found when executing this Discovery Job.")
                End If

            End If


            ' Email off results to users		
            If Common.CheckIfEmailTemplateEnabled("Discovery Job Results") Then
                ' The report table is built from DiscoveryResults, so the email shows HostName,
                ' UserName and Results in that column order.
                SendNewDiscoveryJobResultsEmailReport(DiscoveryResults, DiscoveryJobID, JobName, JobDescription, JobType, SimulationMode)
            End If


            ' Add auditing
            Common.AddAuditingForAgent("Discovery Job Completed", "The Passwordstate API finished executing the Host Discovery Job called '" & JobName & "'.", 0, 0, 2, "0", "WebAPI", "Web API", "Account", SiteID)

            ' The closing sequence matches PostHostDiscovery: InProgress is cleared with the
            ' elapsed time, site progress is updated and the next run is scheduled. None of it
            ' runs if an exception occurred above.
            UpdateJobStatus(DiscoveryJobID, Result.ElapsedTime)

            ' Update Site Locations Status Table
            Common.UpdateSiteLocationProgressFields(SiteID, False, "Discovery Job", Result.ElapsedTime)

            UpdateNextAgentSchedule(DiscoveryJobID, Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth)

            DiscoveryResults.Dispose()
            ExistingPasswords.Dispose()
            table.Dispose()

        Catch ex As Exception
            Dim resp = Request.CreateResponse(HttpStatusCode.InternalServerError)
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp

        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function


    ''' <summary>
    ''' Applies an Active Directory account discovery run. Accounts are matched by UserName within
    ''' the job's domain rather than per host. New ones are stored against the domain, with host "0"
    ''' and reset script "0". The job row must join to both a password list and an AD domain;
    ''' otherwise a 404 is returned before anything changes.
    ''' </summary>
    <System.Web.Http.ActionName("adaccountdiscovery")>
    Function PostADAccountDiscovery(<FromUri()> ByVal id As String, <FromBody()> ByVal Result As AgentPostResults) As Net.Http.HttpResponseMessage
        Dim sql As String = ""
        Dim SiteID As String = id
        Dim CurrentDateTime As Date = Common.GetCurrentDateTime()

        Dim InTransitKey As Byte() = Nothing
        InTransitKey = ValidateAPICall(SiteID)

        Try
            Dim DiscoveryJobID As String = Result.DiscoveryJobID
            Dim DecryptedData = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(Result.EncryptedData), InTransitKey)

            Dim table As New DataTable
            table.Columns.Add("HostID")
            table.Columns.Add("HostName")
            table.Columns.Add("OperatingSystem")
            table.Columns.Add("UserName")
            table.Columns.Add("NewTitle")
            table.Columns.Add("AccountTypeID")
            table.Columns.Add("NewDescription")
            table.Columns.Add("Results")
            table = JsonConvert.DeserializeObject(Of DataTable)(DecryptedData)

            Dim JobName As String = ""
            Dim JobDescription As String = ""
            Dim JobType As String = ""
            Dim SimulationMode As Boolean = False
            Dim HostID As String = ""
            Dim Interval As String = ""
            Dim DiscoveryHour As Integer = 0
            Dim DiscoveryMinute As Integer = 0
            Dim DayOfWeek As Integer = 0
            Dim DayOfMonth As Integer = 0
            Dim PasswordList As String = ""
            Dim PasswordListID As String = ""
            Dim EnablePasswordResetSchedule As Boolean = False
            Dim PasswordResetSchedule As String = ""
            Dim AddDaysToExpiryDate As String = ""
            Dim GenRandomPassword As Boolean = False
            Dim PasswordGeneratorID As Integer = 0
            Dim ReportAllActivities As String = ""
            Dim PasswordResetEnabled As Boolean = False
            Dim PrivilegedAccountID As Integer = 0
            Dim RequiresCheckOut As Boolean = False
            Dim ChangeOnCheckin As Boolean = False
            Dim CheckInSchedule As String = ""
            Dim ValidationScriptID As Integer = 0
            Dim InitialPassword As String = ""
            Dim ResetPassword As Boolean = False
            Dim HeartbeatEnabled As Boolean = False
            Dim ADDomainID As String = ""
            Dim FQDN As String = ""

            Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                DBConnection.Open()

                Dim EmptySQLCmd As New SqlCommand
                sql = "SELECT DiscoveryJobs.*, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordGeneratorID, ADDomains.FQDN "
                sql &= "FROM [DiscoveryJobs] "
                sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = DiscoveryJobs.PasswordListID "
                ' INNER JOIN on ADDomains: the FQDN read here is used only in the "already exists"
                ' message, and ADDomainID scopes both the lookup and the insert.
                sql &= "INNER JOIN [ADDomains] ON ADDomains.ADDomainID = DiscoveryJobs.ADDomainID "
                sql &= "WHERE (DiscoveryJobs.DiscoveryJobID = @DiscoveryJobID) AND (DiscoveryJobs.SiteID = @SiteID)"
                Dim SQLCmd As New SqlCommand(sql, DBConnection)
                SQLCmd.Parameters.AddWithValue("@DiscoveryJobID", DiscoveryJobID)
                SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

                If Not SQLReader.HasRows Then
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If

                If SQLReader.HasRows Then
                    While SQLReader.Read()
                        SimulationMode = SQLReader("SimulationMode")
                        JobName = SQLReader("JobName").ToString()
                        JobDescription = SQLReader("JobDescription").ToString()
                        JobType = SQLReader("JobType").ToString()
                        Interval = SQLReader("Interval").ToString()
                        DiscoveryHour = SQLReader("DiscoveryHour")
                        DiscoveryMinute = SQLReader("DiscoveryMinute")
                        DayOfWeek = SQLReader("DayOfWeek")
                        DayOfMonth = SQLReader("DayOfMonth")
                        PasswordList = SQLReader("PasswordList").ToString()
                        PasswordListID = SQLReader("PasswordListID").ToString()
                        EnablePasswordResetSchedule = SQLReader("EnablePasswordResetSchedule").ToString()
                        PasswordResetSchedule = SQLReader("PasswordResetSchedule").ToString()
                        AddDaysToExpiryDate = SQLReader("AddDaysToExpiryDate").ToString()
                        PasswordResetEnabled = SQLReader("PasswordResetEnabled").ToString()
                        PrivilegedAccountID = SQLReader("PrivilegedAccountID").ToString()
                        RequiresCheckOut = SQLReader("RequiresCheckOut").ToString()
                        ChangeOnCheckin = SQLReader("ChangeOnCheckin").ToString()
                        CheckInSchedule = SQLReader("CheckInSchedule").ToString()
                        ValidationScriptID = SQLReader("ValidationScriptID").ToString()
                        GenRandomPassword = SQLReader("GenRandomPassword").ToString()
                        InitialPassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("InitialPassword")))
                        ResetPassword = SQLReader("ResetPassword").ToString()
                        PasswordGeneratorID = SQLReader("PasswordGeneratorID")
                        ReportAllActivities = SQLReader("ReportAllActivities").ToString()
                        HeartbeatEnabled = SQLReader("HeartbeatEnabled").ToString()
                        ADDomainID = SQLReader("ADDomainID").ToString()
                        FQDN = SQLReader("FQDN").ToString()
                    End While
                End If
            End Using

            Dim ExistingPasswords As New DataTable
            ExistingPasswords = New DataTable
            ExistingPasswords.Columns.Add("PasswordID")
            ExistingPasswords.Columns.Add("Title")
            ExistingPasswords.Columns.Add("UserName")
            ExistingPasswords.Columns.Add("PasswordList")
            ExistingPasswords.Columns.Add("TreePath")

            Dim DiscoveryResults As New DataTable
            DiscoveryResults = New DataTable
            DiscoveryResults.Columns.Add("HostName")
            DiscoveryResults.Columns.Add("UserName")
            DiscoveryResults.Columns.Add("Results")

            If table.Rows.Count <> 0 Then

                For Each Row As DataRow In table.Rows
                    ' In this handler failure rows carry no host name, so the result row and the
                    ' history entry keep only the agent's message.
                    If Left(Row("Results").ToString().ToLower(), 8) = "failure:" Then
                        DiscoveryResults.Rows.Add("", "", Row("Results").ToString())
                        AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, "", "", "", "", "", "", "", Row("Results").ToString())
                    Else
                        HostID = ""

                        ' Check to see if the account discovered already exists in Passwordstate
                        ExistingPasswords = QueryExistingADAccount(Row("UserName").ToString(), ADDomainID, Row("AccountTypeID").ToString(), SiteID)

                        ' There is no Mac OS X exception here. The job's PasswordResetEnabled and
                        ' ResetPassword settings apply to every new domain account.
                        If ExistingPasswords.Rows.Count = 0 Then

                            If SimulationMode = False Then

                                ' Create new random password first, if this option has been selected
                                If GenRandomPassword = True Then
                                    Dim passwords As New List(Of GeneratePassword)
                                    passwords = Common.GetRandomPassword(PasswordGeneratorID, "1", PasswordListID)
                                    InitialPassword = passwords(0).Password
                                End If

                                ' Add new Account to Passwordstate
                                HostID = AddPassword(ADDomainID, "0", "", "", Row("NewTitle").ToString(), Row("UserName").ToString(), Row("AccountTypeID"), InitialPassword, PasswordList, PasswordListID, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled,
                                  Row("NewDescription").ToString(), PrivilegedAccountID, "0", RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID, SiteID, HeartbeatEnabled)

                                ' HostID holds the new PasswordID. "0" is passed as the host
                                ' because domain accounts are stored without one.
                                If ResetPassword = True Then
                                    Me.ResetPassword(HostID, False, "Account Discovery", InitialPassword, JobName, "0", SiteID)
                                End If
                            End If

                            DiscoveryResults.Rows.Add("", Row("UserName").ToString(), Row("Results").ToString())
                            AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, "", "", "", "", Row("UserName").ToString(), "", "", Row("Results").ToString())
                        Else
                            If ReportAllActivities = "True" Then
                                For Each Row2 As DataRow In ExistingPasswords.Rows
                                    Dim ResultsAlreadyExists As String = ""
                                    ' The message uses the job's FQDN, while
                                    ' QueryExistingADAccount supplies PasswordList and TreePath
                                    ' for each match.
                                    ResultsAlreadyExists = "The account '" + Row("UserName").ToString() + "' for Domain '" + FQDN + "' already exists in the Passwordstate database, and stored in the Password List '" + Row2("PasswordList").ToString() + "' (" + Row2("TreePath").ToString() + ")."
                                    DiscoveryResults.Rows.Add("", Row("UserName").ToString(), ResultsAlreadyExists)
                                    AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, "", "", "", "", Row("UserName").ToString(), "", "", ResultsAlreadyExists)
                                Next
                            End If
                        End If

                    End If
                Next

            Else

                If ReportAllActivities = "True" Then
                    DiscoveryResults.Rows.Add("", "", "There were no new accounts found when executing this Discovery Job.")
                End If

            End If


            ' Email off results to users		
            If Common.CheckIfEmailTemplateEnabled("Discovery Job Results") Then
                SendNewDiscoveryJobResultsEmailReport(DiscoveryResults, DiscoveryJobID, JobName, JobDescription, JobType, SimulationMode)
            End If


            ' Add auditing
            Common.AddAuditingForAgent("Discovery Job Completed", "The Passwordstate API finished executing the Host Discovery Job called '" & JobName & "'.", 0, 0, 2, "0", "WebAPI", "Web API", "Account", SiteID)

            ' The closing sequence is the same as in the other handlers and is skipped if an
            ' exception occurred earlier in the Try.
            UpdateJobStatus(DiscoveryJobID, Result.ElapsedTime)

            ' Update Site Locations Status Table
            Common.UpdateSiteLocationProgressFields(SiteID, False, "Discovery Job", Result.ElapsedTime)

            UpdateNextAgentSchedule(DiscoveryJobID, Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth)

            DiscoveryResults.Dispose()
            ExistingPasswords.Dispose()
            table.Dispose()

        Catch ex As Exception
            Dim resp = Request.CreateResponse(HttpStatusCode.InternalServerError)
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp

        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function


    ''' <summary>
    ''' Lists non-deleted passwords with the given UserName, ADDomainID and AccountTypeID in
    ''' reset-enabled lists of the site, along with list name and tree path for reporting. An empty
    ''' table means the account is new. The reader is disposed only when rows were found, and End
    ''' Using closes the connection in either case.
    ''' </summary>
    Shared Function QueryExistingADAccount(ByVal UserName As String, ByVal ADDomainID As String, ByVal AccountTypeID As String, ByVal SiteID As String) As DataTable
        Dim sql As String = ""

        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("PasswordID")
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("TreePath")

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            sql = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.UserName, PasswordLists.PasswordList, PasswordLists.TreePath "
            sql &= "FROM [Passwords] "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.ADDomainID = ?) AND (PasswordLists.PasswordResetEnabled = 1) AND (Passwords.AccountTypeID = ?) AND (PasswordLists.SiteID = ?) "
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("UserName", UserName)
            DBCmd.Parameters.AddWithValue("ADDomainID", ADDomainID)
            DBCmd.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            DBCmd.Parameters.AddWithValue("SiteID", SiteID)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    dt.Rows.Add(DBReader("PasswordID").ToString(), DBReader("Title").ToString(), DBReader("UserName").ToString(), DBReader("PasswordList").ToString(), DBReader("TreePath").ToString())
                End While
                DBReader.Dispose()
                DBCmd.Dispose()
            End If

        End Using

        ' Marks the added rows unchanged, so the table reads as freshly loaded rather than as
        ' pending inserts.
        dt.AcceptChanges()

        Return dt

    End Function


    ''' <summary>
    ''' Applies a dependency discovery run, where each row is a Windows service, IIS application
    ''' pool or scheduled task on a host, along with the account it runs under. Each dependency
    ''' falls into one of four cases. It may already be linked to another account, or already be
    ''' linked to the reported stored password. It may be new but use a stored password, in which
    ''' case a reset task is added to that password. Or it may be new with an unknown account, in
    ''' which case the account is added and the task attached to it.
    ''' </summary>
    <System.Web.Http.ActionName("dependencydiscovery")> _
    Function PostDependencyDiscovery(<FromUri()> ByVal id As String, <FromBody()> ByVal Result As AgentPostResults) As Net.Http.HttpResponseMessage
        Dim sql As String = ""
        Dim SiteID As String = id
        Dim CurrentDateTime As Date = Common.GetCurrentDateTime()

        Dim InTransitKey As Byte() = Nothing
        InTransitKey = ValidateAPICall(SiteID)

        Try
            Dim DiscoveryJobID As String = Result.DiscoveryJobID
            Dim DecryptedData = Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(Result.EncryptedData), InTransitKey)

            Dim table As New DataTable
            table.Columns.Add("HostID")
            table.Columns.Add("HostName")
            table.Columns.Add("OperatingSystem")
            table.Columns.Add("UserName")
            table.Columns.Add("NewTitle")
            table.Columns.Add("NewDescription")
            table.Columns.Add("AccountType")
            table.Columns.Add("AccountTypeID")
            table.Columns.Add("ValidationScriptID")
            table.Columns.Add("DependencyType")
            table.Columns.Add("DependencyName")
            table.Columns.Add("Results")
            ' The decrypted rows carry the account and the dependency; AccountType decides how the
            ' account is matched, and ValidationScriptID is taken per row rather than from the
            ' job.
            table = JsonConvert.DeserializeObject(Of DataTable)(DecryptedData)

            Dim JobName As String = ""
            Dim JobDescription As String = ""
            Dim JobType As String = ""
            Dim SimulationMode As Boolean = False
            Dim HostID As String = ""
            Dim Interval As String = ""
            Dim DiscoveryHour As Integer = 0
            Dim DiscoveryMinute As Integer = 0
            Dim DayOfWeek As Integer = 0
            Dim DayOfMonth As Integer = 0
            Dim PasswordList As String = ""
            Dim PasswordListID As String = ""
            Dim EnablePasswordResetSchedule As Boolean = False
            Dim PasswordResetSchedule As String = ""
            Dim AddDaysToExpiryDate As String = ""
            Dim GenRandomPassword As Boolean = False
            Dim PasswordGeneratorID As Integer = 0
            Dim PasswordResetEnabled As Boolean = False
            Dim PrivilegedAccountID As Integer = 0
            Dim RequiresCheckOut As Boolean = False
            Dim ChangeOnCheckin As Boolean = False
            Dim CheckInSchedule As String = ""
            Dim InitialPassword As String = ""
            ' ADDomainID starts as "0" and is overwritten from the job row. It comes back as an
            ' empty string when the FULL OUTER JOIN finds no domain.
            Dim ADDomainID As String = "0"
            Dim WindowsServicesScriptID As String = ""
            Dim IISAppPoolsScriptID As String = ""
            Dim ScheduledTasksScriptID As String = ""
            Dim TreePath As String = ""
            Dim ExistingPassword As String = ""
            Dim NewResetPasswordScript As String = ""
            Dim ReportAllActivities As String = ""
            Dim HeartbeatEnabled As Boolean = False

            Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                DBConnection.Open()

                Dim EmptySQLCmd As New SqlCommand
                sql = "SELECT DiscoveryJobs.*, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordGeneratorID, PasswordLists.TreePath, "
                sql &= "ADDomains.ADDomainID, ADDomains.FQDN, ADDomains.ADDomainNetBIOS "
                sql &= "FROM [DiscoveryJobs] "
                sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = DiscoveryJobs.PasswordListID "
                ' The FULL OUTER JOIN on ADDomains lets jobs without a domain through, while the
                ' INNER JOIN on PasswordLists requires a list.
                sql &= "FULL OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = DiscoveryJobs.ADDomainID "
                sql &= "WHERE (DiscoveryJobs.DiscoveryJobID = @DiscoveryJobID) AND (DiscoveryJobs.SiteID = @SiteID)"
                Dim SQLCmd As New SqlCommand(sql, DBConnection)
                SQLCmd.Parameters.AddWithValue("@DiscoveryJobID", DiscoveryJobID)
                SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

                If Not SQLReader.HasRows Then
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If

                If SQLReader.HasRows Then
                    While SQLReader.Read()
                        SimulationMode = SQLReader("SimulationMode")
                        JobName = SQLReader("JobName").ToString()
                        JobDescription = SQLReader("JobDescription").ToString()
                        JobType = SQLReader("JobType").ToString()
                        Interval = SQLReader("Interval").ToString()
                        DiscoveryHour = SQLReader("DiscoveryHour")
                        DiscoveryMinute = SQLReader("DiscoveryMinute")
                        DayOfWeek = SQLReader("DayOfWeek")
                        DayOfMonth = SQLReader("DayOfMonth")
                        PasswordList = SQLReader("PasswordList").ToString()
                        PasswordListID = SQLReader("PasswordListID").ToString()
                        EnablePasswordResetSchedule = SQLReader("EnablePasswordResetSchedule").ToString()
                        PasswordResetSchedule = SQLReader("PasswordResetSchedule").ToString()
                        AddDaysToExpiryDate = SQLReader("AddDaysToExpiryDate").ToString()
                        PasswordResetEnabled = SQLReader("PasswordResetEnabled").ToString()
                        PrivilegedAccountID = SQLReader("PrivilegedAccountID").ToString()
                        RequiresCheckOut = SQLReader("RequiresCheckOut").ToString()
                        ChangeOnCheckin = SQLReader("ChangeOnCheckin").ToString()
                        CheckInSchedule = SQLReader("CheckInSchedule").ToString()
                        InitialPassword = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("InitialPassword")))
                        ADDomainID = SQLReader("ADDomainID").ToString()
                        WindowsServicesScriptID = SQLReader("WindowsServicesScriptID").ToString()
                        IISAppPoolsScriptID = SQLReader("IISAppPoolsScriptID").ToString()
                        ScheduledTasksScriptID = SQLReader("ScheduledTasksScriptID").ToString()
                        TreePath = SQLReader("TreePath").ToString()
                        ReportAllActivities = SQLReader("ReportAllActivities").ToString()
                        HeartbeatEnabled = SQLReader("HeartbeatEnabled").ToString()
                    End While
                End If
            End Using

            Dim AllDependenciesDiscovered As New DataTable
            AllDependenciesDiscovered = New DataTable
            AllDependenciesDiscovered.Columns.Add("HostName")
            AllDependenciesDiscovered.Columns.Add("DependencyType")
            AllDependenciesDiscovered.Columns.Add("DependencyName")
            AllDependenciesDiscovered.Columns.Add("UserName")
            AllDependenciesDiscovered.Columns.Add("Results")

            If table.Rows.Count <> 0 Then

                For Each Row As DataRow In table.Rows
                    ' Agent failures are split in two. "No Dependencies found on Host" is
                    ' informational and shown only with ReportAllActivities, while any other
                    ' failure text is always shown. Both kinds go to history.
                    If Left(Row("Results").ToString().ToLower(), 8) = "failure:" Then

                        If Row("Results").ToString().Contains("Failure: No Dependencies found on Host") Then
                            If ReportAllActivities = "True" Then
                                AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), "", "", "", "No Dependencies found on Host '" + Row("HostName").ToString() + "'.")
                            End If
                        Else
                            AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), "", "", "", Row("Results").ToString())
                        End If

                        AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", "", "", "", Row("Results").ToString())
                    Else

                        ' A row mentioning unknown Windows dependency accounts is shown as
                        ' received, with no history, lookup or insert.
                        If Row("Results").ToString().Contains("Unknown Windows Dependency Accounts Discovered") Then
                            AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), "", "", "", Row("Results").ToString())
                        Else
                            ' Active Directory accounts are matched by user name within the job's
                            ' domain. Every other account type is matched by user name on the
                            ' reported host, which is signalled by passing "0" as the domain.
                            If Row("AccountType").ToString() = "Active Directory" Then
                                ExistingPassword = QueryExistingDependencyPassword(Row("UserName"), ADDomainID, Row("HostID"), SiteID)
                            Else
                                ExistingPassword = QueryExistingDependencyPassword(Row("UserName"), "0", Row("HostID"), SiteID)
                            End If

                            ' HostID receives the PasswordID of any account added for this row.
                            ' Clearing it per row keeps an earlier row's ID out of this row's
                            ' reset task.
                            HostID = ""

                            ' True when a reset task for this host, type and name already exists
                            ' under a reset-enabled list. DependencyExistsForHost does not filter
                            ' by site.
                            If DependencyExistsForHost(Row("HostID"), Row("DependencyType").ToString(), Row("DependencyName").ToString()) Then

                                ' An existing dependency with no stored password for its reported
                                ' account means the task is tied to some other password, and the
                                ' query below finds which one for the message.
                                If ExistingPassword = "" Then
                                    Dim AuditDescription As String = ""

                                    Using UnlinkedDBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                                        Dim UnlinkedDBCmd As New OleDbCommand(sql, UnlinkedDBConnection)
                                        UnlinkedDBConnection.Open()

                                        ' Same joins as DependencyExistsForHost plus a site
                                        ' filter, returning the linked password's details. If
                                        ' several rows match, the last one forms the message. If
                                        ' none match, for example for a host of another site,
                                        ' AuditDescription stays empty and an empty result is
                                        ' still reported.
                                        sql = "SELECT Hosts.HostID, Passwords.PasswordID, Passwords.UserName, Passwords.Title, PasswordLists.PasswordList, PasswordLists.TreePath "
                                        sql &= "FROM [Hosts] "
                                        sql &= "INNER JOIN [ResetTasks] ON ResetTasks.HostID = Hosts.HostID "
                                        sql &= "INNER JOIN [Passwords] ON Passwords.PasswordID = ResetTasks.PasswordID "
                                        sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                                        sql &= "WHERE (Hosts.Folder = 0) AND (Hosts.HostID = ?) AND (ResetTasks.DependencyType = ?) AND (ResetTasks.DependencyName = ?) AND (PasswordLists.PasswordResetEnabled = 1) AND (Hosts.SiteID = ?)"
                                        UnlinkedDBCmd = New OleDbCommand(sql, UnlinkedDBConnection)
                                        UnlinkedDBCmd.Parameters.AddWithValue("HostID", Row("HostID").ToString())
                                        UnlinkedDBCmd.Parameters.AddWithValue("DependencyType", Row("DependencyType").ToString())
                                        UnlinkedDBCmd.Parameters.AddWithValue("DependencyName", Row("DependencyName").ToString())
                                        UnlinkedDBCmd.Parameters.AddWithValue("SiteID", SiteID)
                                        Dim UnlinkedDBReader As OleDbDataReader = UnlinkedDBCmd.ExecuteReader()

                                        If UnlinkedDBReader.HasRows Then
                                            While UnlinkedDBReader.Read()
                                                Dim PasswordListTreePath As String = ""
                                                ' A TreePath of "\" marks the root, so the path is
                                                ' joined without a second backslash. List "Servers"
                                                ' at the root gives "\Servers", while TreePath "\IT"
                                                ' gives "\IT\Servers".
                                                If UnlinkedDBReader("TreePath").ToString = "\" Then
                                                    PasswordListTreePath = UnlinkedDBReader("TreePath").ToString() & UnlinkedDBReader("PasswordList").ToString()
                                                Else
                                                    PasswordListTreePath = UnlinkedDBReader("TreePath").ToString() & "\" & UnlinkedDBReader("PasswordList").ToString()
                                                End If

                                                AuditDescription = "The Dependency of type '" & Row("DependencyType").ToString() & "' called '" & Row("DependencyName").ToString() & "' already exists in the Passwordstate database, but is linked to a different account. The account it is linked to is Title = '" & UnlinkedDBReader("Title").ToString() & ", UserName = '" & UnlinkedDBReader("UserName").ToString() & "' (" & PasswordListTreePath & ")."
                                            End While
                                        End If
                                        UnlinkedDBReader.Dispose()
                                        UnlinkedDBCmd.Dispose()
                                    End Using

                                    AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("UserName").ToString(), AuditDescription)
                                    AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), AuditDescription)
                                Else
                                    ' report on the one account for multiple dependency scenario
                                    If ReportAllActivities = "True" Then
                                        ' The dependency is already tied to the reported account.
                                        ' Nothing changes, and it is reported only with
                                        ' ReportAllActivities.
                                        Dim AuditDescription As String = ReturnAuditDescriptionForExistingDependencyFound(ExistingPassword, Row("DependencyType").ToString(), Row("DependencyName").ToString())
                                        AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("UserName").ToString(), AuditDescription)
                                        AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), AuditDescription)
                                    End If
                                End If
                            Else
                                ' A new dependency whose account is already stored gets a reset
                                ' task under that existing password instead of a new password.
                                If ExistingPassword <> "" Then

                                    ' QueryPasswordDetails returns "listID¿list¿path" with the
                                    ' path already joined, and an unknown PasswordID yields three
                                    ' empty parts. Example: list 7 named "Servers" at the root
                                    ' splits into "7", "Servers" and "\Servers".
                                    Dim PasswordDetails = QueryPasswordDetails(ExistingPassword).Split("¿")
                                    Dim PasswordListID2 = PasswordDetails(0)
                                    Dim PasswordList2 = PasswordDetails(1)
                                    Dim TreePathUserName = PasswordDetails(2)
                                    Dim DescriptionForResultsDataTable As String = ""
                                    DescriptionForResultsDataTable = TreePathUserName + " -> " + Row("UserName").ToString()

                                    ' Only the three recognised dependency types get a reset task,
                                    ' each with the job's script ID for that type. Any other
                                    ' non-empty type gets no task, yet the success message below
                                    ' is still reported.
                                    If SimulationMode = False Then
                                        If Row("DependencyType").ToString() <> "" Then

                                            If Row("DependencyType").ToString() = "Windows Service" Then
                                                ' The script name is looked up only for
                                                ' AddResetTask's audit text; the task itself stores
                                                ' the script ID.
                                                NewResetPasswordScript = QueryPasswordResetScriptName(WindowsServicesScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID2, ExistingPassword, WindowsServicesScriptID, NewResetPasswordScript, DescriptionForResultsDataTable, SiteID)
                                            End If
                                            If Row("DependencyType").ToString() = "IIS Application Pool" Then
                                                NewResetPasswordScript = QueryPasswordResetScriptName(IISAppPoolsScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID2, ExistingPassword, IISAppPoolsScriptID, NewResetPasswordScript, DescriptionForResultsDataTable, SiteID)
                                            End If
                                            If Row("DependencyType").ToString() = "Scheduled Task" Then
                                                NewResetPasswordScript = QueryPasswordResetScriptName(ScheduledTasksScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID2, ExistingPassword, ScheduledTasksScriptID, NewResetPasswordScript, DescriptionForResultsDataTable, SiteID)
                                            End If
                                        End If
                                    End If
                                    ' This row is reported in simulation mode too, where no task
                                    ' was added, and the message text is the same in both modes.
                                    AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("UserName").ToString(), "New Dependency has been found which is using a Password already stored in the Password List " + TreePathUserName + ". New Dependency has been added and the appropriate Password Reset Script has also be associated with it.")
                                    AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), "New Dependency has been found which is using a Password already stored in the Password List " + TreePathUserName + ". New Dependency has been added and the appropriate Password Reset Script has also be associated with it.")
                                Else
                                    ' The account is not stored anywhere. Outside simulation it is
                                    ' first added to the job's password list, and the reset task
                                    ' is then attached to the new password.
                                    If SimulationMode = False Then
                                        If Row("AccountType").ToString() = "Active Directory" Then
                                            ' Domain accounts are stored with the job's domain,
                                            ' host "0" and ScriptID "0". The ValidationScriptID
                                            ' comes from the agent's row rather than from the job.
                                            HostID = AddPassword(ADDomainID, "0", Row("HostName").ToString(), "", Row("NewTitle").ToString(), Row("UserName").ToString(), Row("AccountTypeID").ToString(), InitialPassword, PasswordList, PasswordListID, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled,
                                         Row("NewDescription").ToString(), PrivilegedAccountID, "0", RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, Row("ValidationScriptID").ToString(), SiteID, HeartbeatEnabled)
                                        Else
                                            Dim WindowsResetPasswordScriptID As String = ""
                                            ' Local accounts get the built-in "Reset Windows
                                            ' Password" script as their own reset script.
                                            ' GetScriptID returns 0 when no built-in script has
                                            ' that name.
                                            WindowsResetPasswordScriptID = GetScriptID("Reset Windows Password", True)

                                            HostID = AddPassword("0", Row("HostID").ToString(), Row("HostName").ToString(), Row("OperatingSystem").ToString(), Row("NewTitle").ToString(), Row("UserName").ToString(), Row("AccountTypeID").ToString(), InitialPassword, PasswordList, PasswordListID, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled,
                                            Row("NewDescription").ToString(), PrivilegedAccountID, WindowsResetPasswordScriptID, RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, Row("ValidationScriptID").ToString(), SiteID, HeartbeatEnabled)
                                        End If
                                    End If

                                    ' PasswordListTreePath includes the account, in the form
                                    ' "\IT\Servers -> svc01", for the reset-task audit.
                                    ' DescriptionForResultsDataTable is the list path alone, for
                                    ' the result row.
                                    Dim PasswordListTreePath As String = ""
                                    Dim DescriptionForResultsDataTable As String = ""

                                    If TreePath = "\" Then
                                        PasswordListTreePath = TreePath & PasswordList & " -> " & Row("UserName").ToString()
                                        DescriptionForResultsDataTable = TreePath & PasswordList
                                    Else
                                        PasswordListTreePath = TreePath & "\" & PasswordList & " -> " & Row("UserName").ToString()
                                        DescriptionForResultsDataTable = TreePath & "\" & PasswordList
                                    End If

                                    ' HostID is non-empty only when AddPassword ran, which happens
                                    ' only outside simulation. With an empty DependencyType, the
                                    ' account is still added but produces no task, result row or
                                    ' history.
                                    If HostID <> "" Then
                                        If Row("DependencyType").ToString() <> "" Then

                                            If Row("DependencyType").ToString() = "Windows Service" Then
                                                NewResetPasswordScript = QueryPasswordResetScriptName(WindowsServicesScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID, HostID, WindowsServicesScriptID, NewResetPasswordScript, PasswordListTreePath, SiteID)
                                            End If
                                            If Row("DependencyType").ToString() = "IIS Application Pool" Then
                                                NewResetPasswordScript = QueryPasswordResetScriptName(IISAppPoolsScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID, HostID, IISAppPoolsScriptID, NewResetPasswordScript, PasswordListTreePath, SiteID)
                                            End If
                                            If Row("DependencyType").ToString() = "Scheduled Task" Then
                                                NewResetPasswordScript = QueryPasswordResetScriptName(ScheduledTasksScriptID)
                                                AddResetTask(Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("HostID").ToString(), Row("HostName").ToString(), PasswordListID, HostID, ScheduledTasksScriptID, NewResetPasswordScript, PasswordListTreePath, SiteID)
                                            End If

                                            AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("UserName").ToString(), "New Dependency And domain account found, And added To Passwordstate In the Password List " + DescriptionForResultsDataTable + ". The appropriate Password Reset Script has also be associated With the New record.")
                                            AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), "New Dependency And domain account found, And added To Passwordstate In the Password List " + DescriptionForResultsDataTable + ". The appropriate Password Reset Script has also be associated With the New record.")
                                        End If
                                    Else
                                        ' Simulation Mode
                                        If SimulationMode = True Then
                                            ' In simulation mode the same message is reported
                                            ' without anything stored, again only for rows that
                                            ' name a dependency type.
                                            If Row("DependencyType").ToString() <> "" Then
                                                AllDependenciesDiscovered.Rows.Add(Row("HostName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), Row("UserName").ToString(), "New Dependency And domain account found, And added to Passwordstate in the Password List " + DescriptionForResultsDataTable + ". The appropriate Password Reset Script has also be associated with the new record.")
                                                AddDiscoveryJobHistory(DiscoveryJobID, CurrentDateTime, JobType, SimulationMode, Row("HostName").ToString(), "", "", "", Row("UserName").ToString(), Row("DependencyType").ToString(), Row("DependencyName").ToString(), "New Dependency And domain account found, And added to Passwordstate in the Password List " + DescriptionForResultsDataTable + ". The appropriate Password Reset Script has also be associated with the new record.")
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next

            Else

                ' Unlike the account handlers, this summary row is added whether or not
                ' ReportAllActivities is on, so the email always shows a table.
                AllDependenciesDiscovered.Rows.Add("All Hosts Scanned", "", "", "", "There were no New Dependencies found when executing this Discovery Job.")

            End If


            ' Email off results to users		
            If Common.CheckIfEmailTemplateEnabled("Discovery Job Results") Then
                SendNewDiscoveryJobResultsEmailReport(AllDependenciesDiscovered, DiscoveryJobID, JobName, JobDescription, JobType, SimulationMode)
            End If

            ' Add auditing
            Common.AddAuditingForAgent("Discovery Job Completed", "The Passwordstate API finished executing the Host Discovery Job called '" & JobName & "'.", 0, 0, 2, "0", "WebAPI", "Web API", "Account", SiteID)

            UpdateJobStatus(DiscoveryJobID, Result.ElapsedTime)

            ' Update Site Locations Status Table
            Common.UpdateSiteLocationProgressFields(SiteID, False, "Discovery Job", Result.ElapsedTime)

            UpdateNextAgentSchedule(DiscoveryJobID, Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth)

            AllDependenciesDiscovered.Dispose()
            table.Dispose()

        Catch ex As Exception
            Dim resp = Request.CreateResponse(HttpStatusCode.InternalServerError)
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp

        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function


    ''' <summary>
    ''' Builds the "already exists" message for a dependency whose account is the given stored
    ''' password, naming that password's list path. Returns an empty string when the PasswordID has
    ''' no row, and the last row's text if several rows come back.
    ''' </summary>
    Function ReturnAuditDescriptionForExistingDependencyFound(ByVal PasswordID As String, ByVal DependencyType As String, ByVal DependencyName As String) As String
        Dim sql As String = ""

        Dim AuditDescription As String = ""
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBConnection.Open()

            sql = "SELECT PasswordLists.PasswordList, PasswordLists.TreePath "
            sql &= "FROM [PasswordLists] "
            sql &= "INNER JOIN [Passwords] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
            sql &= "WHERE (Passwords.PasswordID = ?)"
            DBCmd = New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            Dim ePasswordReader As OleDbDataReader = DBCmd.ExecuteReader()

            If ePasswordReader.HasRows Then
                While ePasswordReader.Read()
                    Dim PasswordListTreePath As String = ""
                    If ePasswordReader("TreePath").ToString() = "\" Then
                        PasswordListTreePath = ePasswordReader("TreePath").ToString() & ePasswordReader("PasswordList").ToString()
                    Else
                        PasswordListTreePath = ePasswordReader("TreePath").ToString() & "\" & ePasswordReader("PasswordList").ToString()
                    End If
                    AuditDescription = "The Dependency of type '" & DependencyType & "' called '" & DependencyName & "' already exists in the Passwordstate database, and stored in the Password List '" & PasswordListTreePath & "'."
                End While
            End If
            ePasswordReader.Dispose()
            DBCmd.Dispose()
        End Using

        Return AuditDescription

    End Function

    ''' <summary>
    ''' Finds a script ID by exact name, among built-in scripts when Inbuilt is True and among
    ''' custom ones otherwise. Returns 0 when nothing matches, and the last row read when several
    ''' do.
    ''' </summary>
    Shared Function GetScriptID(ByVal ScriptName As String, ByVal Inbuilt As Boolean) As Integer
        Dim sql As String = ""
        Dim ScriptID As Integer = 0

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()

            sql = "SELECT ScriptID "
            sql &= "FROM [Scripts] "
            If Inbuilt Then
                sql &= "WHERE (ScriptName = ?) AND (Inbuilt = 1)"
            Else
                sql &= "WHERE (ScriptName = ?) AND (Inbuilt = 0)"
            End If
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("ScriptName", ScriptName)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    ScriptID = DBReader("ScriptID")
                End While
            End If
        End Using

        Return ScriptID

    End Function


    ''' <summary>
    ''' Attaches a reset script to a stored password for one dependency on a host, then audits it.
    ''' DependencyType and DependencyName are cut to 50 and 200 characters for the insert, but the
    ''' audit text uses the full values. PasswordListID, PasswordID and ScriptID are Integer
    ''' parameters, so string IDs from callers are converted on the call.
    ''' </summary>
    Shared Sub AddResetTask(ByVal DependencyType As String, ByVal DependencyName As String, ByVal HostID As String, ByVal HostName As String, ByVal PasswordListID As Integer, ByVal PasswordID As Integer, ByVal ScriptID As Integer, ByVal ScriptName As String, ByVal TreePathUserName As String, ByVal SiteID As String)
        Dim sql As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "INSERT INTO [ResetTasks] (DependencyType, DependencyName, HostID, PasswordID, ScriptID, OrderIndex) "
            sql &= "VALUES (?, ?, ?, ?, ?, ?) "
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("DependencyType", Left(DependencyType, 50))
            DBCmd.Parameters.AddWithValue("DependencyName", Left(DependencyName, 200))
            DBCmd.Parameters.AddWithValue("HostID", HostID)
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            DBCmd.Parameters.AddWithValue("ScriptID", ScriptID)
            DBCmd.Parameters.AddWithValue("OrderIndex", "0")	' Default the order for all new Password Reset Scripts added by the Active Directory related Discovery Job
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
            DBCmd.Dispose()

            ' Add Auditing
            Dim Description As String = ""
            ' An empty DependencyType produces the shorter audit text, with no dependency name.
            ' Both forms end with the password path passed in as TreePathUserName.
            If DependencyType <> "" Then
                Description = "The Passwordstate API "
                Description &= "associated a new " & DependencyType & " Dependency called '" & DependencyName & "' and Password Reset Script called '" & ScriptName & "' to Host '" & HostName & "'. Password being used is '" & TreePathUserName & ".'"
            Else
                Description = "The Passwordstate API "
                Description &= "associated the Password Reset Script called '" & ScriptName & "' to Host '" & HostName & "'. Password being used is '" & TreePathUserName & ".'"
            End If

            Common.AddAuditingForAgent("Password Reset Task Added", Description, PasswordListID, PasswordID, "2", HostID, "WebAPI", "Web API", "Account", SiteID)
        End Using

    End Sub


    ''' <summary>
    ''' Returns the script's name for audit text, or an empty string when the ScriptID has no row.
    ''' </summary>
    Shared Function QueryPasswordResetScriptName(ByVal ScriptID As String) As String
        Dim sql As String = ""

        Dim ScriptName As String = ""
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()

            sql = "SELECT ScriptName "
            sql &= "FROM [Scripts] "
            sql &= "WHERE (ScriptID = ?) "
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("ScriptID", ScriptID)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    ScriptName = DBReader("ScriptName").ToString()
                End While
                DBReader.Dispose()
                DBCmd.Dispose()
            End If
        End Using

        Return ScriptName

    End Function


    ''' <summary>
    ''' Packs the password's list ID, list name and full list path into one string joined by "¿",
    ''' which PostDependencyDiscovery splits back apart. The separator therefore must not appear in
    ''' list names or paths, or the parts shift.
    ''' </summary>
    Shared Function QueryPasswordDetails(ByVal PasswordID As Integer) As String
        Dim sql As String = ""

        Dim PasswordList As String = ""
        Dim PasswordListTreePath As String = ""
        Dim PasswordListID As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()
            sql = "SELECT Passwords.PasswordListID, PasswordLists.TreePath, PasswordLists.PasswordList "
            sql &= "FROM [Passwords] "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql &= "WHERE (Passwords.PasswordID = ?) "
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    PasswordListID = DBReader("PasswordListID").ToString()
                    PasswordList = DBReader("PasswordList").ToString()
                    If DBReader("TreePath").ToString() = "\" Then
                        PasswordListTreePath = DBReader("TreePath").ToString() & DBReader("PasswordList").ToString()
                    Else
                        PasswordListTreePath = DBReader("TreePath").ToString() & "\" & DBReader("PasswordList").ToString()
                    End If
                End While
                DBReader.Dispose()
                DBCmd.Dispose()
            End If
        End Using

        Return PasswordListID & "¿" & PasswordList & "¿" & PasswordListTreePath

    End Function


    ''' <summary>
    ''' True when a non-folder host has a reset task with exactly this DependencyType and
    ''' DependencyName, linked to a password in a reset-enabled list. Deleted passwords and the site
    ''' are not filtered, so any such task counts.
    ''' </summary>
    Shared Function DependencyExistsForHost(ByVal HostID As String, ByVal DependencyType As String, ByVal DependencyName As String) As Boolean
        Dim sql As String = ""
        ' The result starts as False and changes only when the reader has rows.
        DependencyExistsForHost = False

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBConnection.Open()
            sql = "SELECT Hosts.HostID "
            sql &= "FROM [Hosts] "
            sql &= "INNER JOIN [ResetTasks] ON ResetTasks.HostID = Hosts.HostID "
            sql &= "INNER JOIN [Passwords] ON Passwords.PasswordID = ResetTasks.PasswordID "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql &= "WHERE (Hosts.Folder = 0) AND (Hosts.HostID = ?) AND (ResetTasks.DependencyType = ?) AND (ResetTasks.DependencyName = ?) AND (PasswordLists.PasswordResetEnabled = 1)"
            DBCmd = New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("HostID", HostID)
            DBCmd.Parameters.AddWithValue("DependencyType", DependencyType)
            DBCmd.Parameters.AddWithValue("DependencyName", DependencyName)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                DependencyExistsForHost = True
            End If
            DBReader.Dispose()
            DBCmd.Dispose()
            DBConnection.Dispose()
        End Using

    End Function


    ''' <summary>
    ''' Returns the ID of a non-deleted password for UserName in a reset-enabled list of the site.
    ''' It matches by ADDomainID unless that is "0", and then matches by HostID instead. Returns ""
    ''' when nothing matches and the last ID read when several do; callers treat "" as an account
    ''' that is not stored.
    ''' </summary>
    Shared Function QueryExistingDependencyPassword(ByVal UserName As String, ByVal ADDomainID As String, ByVal HostID As String, ByVal SiteID As String) As String
        Dim sql As String = ""
        Dim PasswordID As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            sql = "SELECT Passwords.PasswordID "
            sql &= "FROM [Passwords] "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            ' The SQL text and the parameter list branch on the same test, so the second ? always
            ' receives the value its clause expects.
            If ADDomainID <> "0" Then
                sql &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.ADDomainID = ?) AND (PasswordLists.PasswordResetEnabled = 1) AND (PasswordLists.SiteID = ?) "
            Else
                sql &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.HostID = ?) AND (PasswordLists.PasswordResetEnabled = 1) AND (PasswordLists.SiteID = ?) "
            End If
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("UserName", UserName)
            If ADDomainID <> "0" Then
                DBCmd.Parameters.AddWithValue("ADDomainID", ADDomainID)
            Else
                DBCmd.Parameters.AddWithValue("HostID", HostID)
            End If
            DBCmd.Parameters.AddWithValue("SiteID", SiteID)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    PasswordID = DBReader("PasswordID").ToString()
                End While
                DBReader.Dispose()
                DBCmd.Dispose()
            End If
        End Using

        Return PasswordID

    End Function


    ''' <summary>
    ''' Applies a new value to a stored password in one of two ways. When the password has reset
    ''' enabled, a reset task is queued through Common.QueueNewResetTask carrying all of the
    ''' password's fields. Otherwise the value is written straight to the record through
    ''' UpdatePasswordValue. Both callers in this file pass ScheduledReset = False and the value
    ''' that was just stored.
    ''' </summary>
    Sub ResetPassword(ByVal PasswordID As Integer, ByVal ScheduledReset As Boolean, ByVal InitiatedBy As String, ByVal UseNewPassword As String, ByVal DiscoveryJob As String, ByVal HostID As String, ByVal SiteID As String)
        Dim sql As String = ""
        Dim Password As String = ""
        Dim NewPasswordValue As String = ""
        Dim IsADAccount As Boolean = False
        Dim DaysToAddToExpiryDate As Integer = 0
        Dim ExpiryDate As Object = Common.GetCurrentDateTime()

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            DBConnection.Open()

            ' The joins bring in list settings, account type, domain and host, so one row holds
            ' everything the reset task needs. PasswordListAddDaysToExpiryDate is aliased so that
            ' the list default stays apart from the password's own AddDaysToExpiryDate.
            sql = "SELECT Passwords.*, AccountTypes.AccountType, PasswordListColumnSettings.*, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.TreePath, PasswordLists.AddDaysToExpiryDate AS PasswordListAddDaysToExpiryDate, PasswordLists.SiteID, ADDomains.ADDomainNetBIOS, ADDomains.ADDomainLDAP, ADDomains.FQDN, "
            sql &= "Hosts.HostName, Hosts.HostType, Hosts.OperatingSystem, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber "
            sql &= "FROM [Passwords] "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql &= "FULL OUTER JOIN [PasswordListColumnSettings] ON Passwords.PasswordListID = PasswordListColumnSettings.PasswordListID "
            sql &= "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            sql &= "WHERE (Passwords.PasswordID = ?)"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    ' When the password itself has reset enabled, the change goes through a queued
                    ' reset task rather than a direct update.
                    If DBReader("PasswordResetEnabled") = "True" Then

                        Dim gf(7), gf2(7), gf3(7), gf4(7), gf5(7), gf6(7), gf7(7), gf8(7), gf9(7), gf10(7) As String
                        ' Each generic field's settings string is split on ";", and its element 7
                        ' is passed to ExtractGenericFieldValue, so each settings string needs at
                        ' least eight parts. The arrays returned by Split replace the sized
                        ' declarations above.
                        gf = DBReader("GenericField1_Settings").ToString().Split(";")
                        gf2 = DBReader("GenericField2_Settings").ToString().Split(";")
                        gf3 = DBReader("GenericField3_Settings").ToString().Split(";")
                        gf4 = DBReader("GenericField4_Settings").ToString().Split(";")
                        gf5 = DBReader("GenericField5_Settings").ToString().Split(";")
                        gf6 = DBReader("GenericField6_Settings").ToString().Split(";")
                        gf7 = DBReader("GenericField7_Settings").ToString().Split(";")
                        gf8 = DBReader("GenericField8_Settings").ToString().Split(";")
                        gf9 = DBReader("GenericField9_Settings").ToString().Split(";")
                        gf10 = DBReader("GenericField10_Settings").ToString().Split(";")

                        ' The reset task receives the value just stored as both the current and
                        ' the new password.
                        NewPasswordValue = UseNewPassword
                        Password = UseNewPassword

                        ' For a scheduled reset, the expiry is recomputed as today's date plus the
                        ' password's own AddDaysToExpiryDate, or the list's value when the
                        ' password's is blank. Otherwise the existing ExpiryDate is kept. Example:
                        ' blank on the password and 90 on the list gives midnight today plus 90
                        ' days.
                        If ScheduledReset Then

                            If Not DBReader("AddDaysToExpiryDate").ToString() = "" Then
                                DaysToAddToExpiryDate = DBReader("AddDaysToExpiryDate")
                            Else
                                DaysToAddToExpiryDate = DBReader("PasswordListAddDaysToExpiryDate")
                            End If
                            Dim dTemp As Date = Common.GetCurrentDateTime()
                            dTemp = dTemp.Date
                            ExpiryDate = dTemp.AddDays(DaysToAddToExpiryDate)
                        Else
                            ExpiryDate = DBReader("ExpiryDate")
                        End If

                        ' The account type is compared in lower case, so "Active Directory" in any
                        ' letter case sets the AD flag.
                        If DBReader("AccountType").ToString.ToLower() = "active directory" Then
                            IsADAccount = True
                        End If

                        Common.QueueNewResetTask(DBReader("PasswordID"), DBReader("Title").ToString(), DBReader("UserName").ToString(), DBReader("Description").ToString(), ExpiryDate, DBReader("URL").ToString(), Password, NewPasswordValue,
                     Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField1").ToString(), "Generic Field 1", gf(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField2").ToString(), "Generic Field 2", gf2(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField3").ToString(), "Generic Field 3", gf3(7)),
                     Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField4").ToString(), "Generic Field 4", gf4(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField5").ToString(), "Generic Field 5", gf5(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField6").ToString(), "Generic Field 6", gf6(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField7").ToString(), "Generic Field 7", gf7(7)),
                     Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField8").ToString(), "Generic Field 8", gf8(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField9").ToString(), "Generic Field 9", gf9(7)), Common.ExtractGenericFieldValue(DBReader("PasswordID"), DBReader("GenericField10").ToString(), "Generic Field 10", gf10(7)),
                     DBReader("AccountTypeID").ToString(), DBReader("AccountType").ToString(), DBReader("Notes").ToString(), DBReader("PasswordListID"), DBReader("PasswordList").ToString(), DBReader("TreePath").ToString(), IsADAccount, DBReader("ADDomainNetBIOS").ToString(), DBReader("FQDN").ToString(),
                     DBReader("ADDomainLDAP").ToString(), ScheduledReset, DBReader("ScriptID").ToString(), DBReader("PrivilegedAccountID").ToString(), DBReader("HostID").ToString(), DBReader("HostName").ToString(), DBReader("HostType").ToString(), DBReader("OperatingSystem").ToString(), DBReader("SQLInstanceName").ToString(), DBReader("DatabasePortNumber").ToString(), DBReader("RemoteConnectionPortNumber").ToString(), SystemSettings.DelayPasswordResetTasks, DBReader("SiteID").ToString(), "")
                    Else
                        ' Reset is not enabled, so the value is written directly. The expiry
                        ' always moves forward by the same rule as a scheduled reset: today's date
                        ' plus the password's day count, or the list's.
                        Dim PasswordListID As Integer = DBReader("PasswordListID")
                        Dim PasswordList As String = DBReader("PasswordList").ToString()
                        PasswordID = DBReader("PasswordID")
                        Dim Title As String = DBReader("Title").ToString()
                        Dim UserName As String = DBReader("UserName").ToString()
                        Dim TreePath As String = DBReader("TreePath").ToString()
                        Dim LinkID As String = DBReader("LinkID").ToString()

                        If Not DBReader("AddDaysToExpiryDate").ToString() = "" Then
                            DaysToAddToExpiryDate = DBReader("AddDaysToExpiryDate")
                        Else
                            DaysToAddToExpiryDate = DBReader("PasswordListAddDaysToExpiryDate")
                        End If
                        Dim dTemp As Date = Common.GetCurrentDateTime()
                        dTemp = dTemp.Date
                        ExpiryDate = dTemp.AddDays(DaysToAddToExpiryDate)
                        NewPasswordValue = UseNewPassword
                        Password = UseNewPassword

                        Dim PasswordListPath As String = ""
                        If DBReader("TreePath").ToString() = "\" Then
                            PasswordListPath = DBReader("TreePath").ToString() + DBReader("PasswordList").ToString()
                        Else
                            PasswordListPath = DBReader("TreePath").ToString() + "\" + DBReader("PasswordList").ToString()
                        End If

                        ' The generic fields are passed through unchanged as Object, so nulls stay
                        ' DBNull in the password history.
                        UpdatePasswordValue(DBReader("PasswordID"), DBReader("Title").ToString(), DBReader("UserName").ToString(), DBReader("Description").ToString(), DBReader("GenericField1"), DBReader("GenericField2"), DBReader("GenericField3"), DBReader("GenericField4"), DBReader("GenericField5"),
                     DBReader("GenericField6"), DBReader("GenericField7"), DBReader("GenericField8"), DBReader("GenericField9"), DBReader("GenericField10"), DBReader("AccountTypeID").ToString(), DBReader("Notes").ToString(), DBReader("URL").ToString(), Password, ExpiryDate, DBReader("PasswordList").ToString(), DBReader("PasswordListID"), True, ScheduledReset, InitiatedBy, DiscoveryJob, HostID, SiteID)
                    End If
                End While
            End If
            DBReader.Dispose()

        End Using
    End Sub


    ''' <summary>
    ''' Stores a new password value with its expiry, then records the change in password history and
    ''' auditing. The value is encrypted together with its own PasswordID as "ID¿password", the same
    ''' form AddPassword writes, and the same combined text goes to Common.AddPasswordHistory.
    ''' Example: PasswordID 42 with value "x" stores the encryption of "42¿x".
    ''' </summary>
    Shared Sub UpdatePasswordValue(ByVal PasswordID As Integer, ByVal Title As String, ByVal UserName As String, ByVal Description As String, ByVal GenericField1 As Object, ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object, ByVal GenericField7 As Object,
    ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As Integer, ByVal Notes As String, ByVal URL As String, ByVal Password As String, ByVal ExpiryDate As Object, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal NotifyUsers As Boolean, ByVal ScheduledReset As Boolean, ByVal InitiatedBy As String, ByVal DiscoveryJob As String, ByVal HostID As String, ByVal SiteID As String)
        Dim sql As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "UPDATE [Passwords] SET Password = ?, ExpiryDate = ?, LastUpdated = GETDATE() WHERE (PasswordID = ?)"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("Password", Crypto.AES_Encrypt(CType(PasswordID, String) + "¿" + Password))
            ' Both DBNull and Nothing are stored as NULL, so a password with no expiry keeps none.
            If ExpiryDate Is DBNull.Value Or ExpiryDate Is Nothing Then
                DBCmd.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
            Else
                DBCmd.Parameters.AddWithValue("ExpiryDate", CType(ExpiryDate, Date))
            End If
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
            DBCmd.Dispose()
            DBConnection.Dispose()
        End Using

        Common.AddPasswordHistory(PasswordListID, Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, CType(PasswordID, String) + "¿" + Password, ExpiryDate, PasswordList, PasswordID, "WebAPI", "Passwordstate", "Web API")

        ' Add Auditing
        Dim Description2 As String = ""
        Dim Title2 As String = Title
        Dim UserName2 As String = UserName
        Dim Description3 As String = Description
        Dim Url2 As String = URL

        ' The audit text names the discovery job passed in and adds UserName and Description only
        ' when they are not empty. Example: Title "Web", an empty UserName and Description "svc"
        ' give "(Title = Web, Description = svc).".
        Description2 = "The Passwordstate API updated the Password '" & Title & "' (" & PasswordList & ") as a result of the Account Discovery Job '" & DiscoveryJob & "'."

        Dim UpdatedInfo As String = "(Title = " & Title2
        If UserName2 <> "" Then
            UpdatedInfo &= ", UserName = " & UserName2
        End If
        If Description3 <> "" Then
            UpdatedInfo &= ", Description = " & Description3
        End If
        Description2 &= UpdatedInfo & ")."

        Common.AddAuditingForAgent("Password Updated", Description2, PasswordListID, PasswordID, "2", HostID, "WebAPI", "Web API", "Account", SiteID)

    End Sub

    ''' <summary>
    ''' Inserts a discovered account into a password list and returns its new PasswordID as text.
    ''' The insert and the password value are two statements because the encrypted value embeds the
    ''' PasswordID, which exists only after the insert. Expiry and reset-schedule fields are stored
    ''' only when the list's reset schedule is enabled. A heartbeat time of day is picked from the
    ''' operating system's heartbeat window.
    ''' </summary>
    Shared Function AddPassword(ByVal ADDomainID As String, ByVal HostID As String, ByVal HostName As String, ByVal OperatingSystem As String, ByVal Title As String, ByVal UserName As String, ByVal AccountTypeID As Integer, ByVal InitialPassword As String, ByVal PasswordList As String, ByVal PasswordListID As Integer,
    ByVal EnablePasswordResetSchedule As Boolean, ByVal PasswordResetSchedule As String, ByVal AddDaysToExpiryDate As String, ByVal PasswordResetEnabled As Boolean, ByVal Description As String, ByVal PrivilegedAccountID As Integer, ByVal ScriptID As Integer, ByVal RequiresCheckOut As Boolean,
    ByVal ChangeOnCheckin As Boolean, ByVal CheckInSchedule As String, ByVal ValidationScriptID As Integer, ByVal SiteID As String, ByVal HeartbeatEnabled As Boolean) As String
        Dim sql As String = ""
        Dim PasswordID As Integer = 0

        ' Expiry is now plus AddDaysToExpiryDate days, computed before the schedule check, and
        ' AddDays converts the string to a number.
        Dim ExpiryDate As Object = Common.GetCurrentDateTime().AddDays(AddDaysToExpiryDate)

        ' Work out a random time for when the discovered account will be checked in the next day, if Heartbeat has been enabled.
        Dim RandomHeartbeatTime = GenerateRandomHeartbeatTime(OperatingSystem)
        Dim NextAgentSchedule As DateTime = DateTime.MinValue
        Dim CurrentDateTime As Date = Common.GetCurrentDateTime()
        Dim Heartarr() As String = RandomHeartbeatTime.Split(":")
        ' The heartbeat string is used as a clock time today, or tomorrow if it has passed.
        ' Example: at 10:00, a value of "07:30" gives 07:30 the next day.
        NextAgentSchedule = CurrentDateTime.Date.AddHours(Heartarr(0)).AddMinutes(Heartarr(1))
        If NextAgentSchedule < Common.GetCurrentDateTime Then
            NextAgentSchedule = NextAgentSchedule.AddHours(24)
        End If

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' SET NOCOUNT ON stops the insert's row count from coming back as a result, so
            ' ExecuteScalar reads SELECT @@IDENTITY as the new PasswordID.
            sql = "SET NOCOUNT ON "
            sql &= "INSERT INTO [Passwords] (Title, UserName, Description, AccountTypeID, AllowExport, ExpiryDate, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, AddedFromDiscovery, PasswordListID, PrivilegedAccountID, ScriptID, RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID, HostID, ADDomainID, HeartbeatEnabled, HeartbeatSchedule, NextAgentSchedule) "
            sql &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "
            sql &= "SELECT @@IDENTITY "
            sql &= "SET NOCOUNT OFF"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            ' Left cuts the text fields to 255 characters before the insert; shorter values pass
            ' unchanged.
            DBCmd.Parameters.AddWithValue("Title", Left(Title, 255))
            DBCmd.Parameters.AddWithValue("UserName", Left(UserName, 255))
            DBCmd.Parameters.AddWithValue("Description", Left(Description, 255))
            DBCmd.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            DBCmd.Parameters.AddWithValue("AllowExport", True)
            ' With the list's reset schedule off, expiry and all schedule fields are stored as
            ' NULL, even though ExpiryDate was computed above.
            If EnablePasswordResetSchedule = True Then
                DBCmd.Parameters.AddWithValue("ExpiryDate", CType(ExpiryDate, Date))
                DBCmd.Parameters.AddWithValue("EnablePasswordResetSchedule", EnablePasswordResetSchedule)
                DBCmd.Parameters.AddWithValue("PasswordResetSchedule", PasswordResetSchedule)
                DBCmd.Parameters.AddWithValue("AddDaysToExpiryDate", AddDaysToExpiryDate)
            Else
                DBCmd.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
                DBCmd.Parameters.AddWithValue("EnablePasswordResetSchedule", DBNull.Value)
                DBCmd.Parameters.AddWithValue("PasswordResetSchedule", DBNull.Value)
                DBCmd.Parameters.AddWithValue("AddDaysToExpiryDate", DBNull.Value)
            End If
            DBCmd.Parameters.AddWithValue("PasswordResetEnabled", PasswordResetEnabled)
            DBCmd.Parameters.AddWithValue("AddedFromDiscovery", True)
            DBCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
            ' Accounts on "Mac OS X", matched in this exact case, are stored with
            ' PrivilegedAccountID 0 instead of the job's privileged account.
            If OperatingSystem = "Mac OS X" Then
                DBCmd.Parameters.AddWithValue("PrivilegedAccountID", "0")
            Else
                DBCmd.Parameters.AddWithValue("PrivilegedAccountID", PrivilegedAccountID)
            End If
            DBCmd.Parameters.AddWithValue("ScriptID", ScriptID)
            DBCmd.Parameters.AddWithValue("RequiresCheckOut", RequiresCheckOut)
            DBCmd.Parameters.AddWithValue("ChangeOnCheckin", ChangeOnCheckin)
            DBCmd.Parameters.AddWithValue("CheckInSchedule", CheckInSchedule)
            DBCmd.Parameters.AddWithValue("ValidationScriptID", ValidationScriptID)
            DBCmd.Parameters.AddWithValue("HostID", HostID)
            DBCmd.Parameters.AddWithValue("ADDomainID", ADDomainID)

            DBCmd.Parameters.AddWithValue("HeartbeatEnabled", HeartbeatEnabled)
            DBCmd.Parameters.AddWithValue("HeartbeatSchedule", RandomHeartbeatTime)
            DBCmd.Parameters.AddWithValue("NextAgentSchedule", NextAgentSchedule)

            DBConnection.Open()
            PasswordID = CLng(DBCmd.ExecuteScalar())
            DBConnection.Close()
            DBCmd.Dispose()
        End Using

        ' Update new GUID field now
        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' The second statement writes the value encrypted as "ID¿password", along with a GUID
            ' derived by HMAC from the PasswordID and PasswordListID joined as text. Example: ID
            ' 15 in list 3 hashes "153".
            sql = "UPDATE [Passwords] SET Password = ?, GUID = ? WHERE (PasswordID = ?) AND (PasswordListID = ?)"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("Password", Crypto.AES_Encrypt(CType(PasswordID, String) + "¿" + InitialPassword))
            DBCmd.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(PasswordID.ToString() + PasswordListID.ToString()))
            DBCmd.Parameters.AddWithValue("PasswordID", PasswordID)
            DBCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
            DBCmd.Dispose()
        End Using

        ' History receives the combined "ID¿password" text, with empty generic fields, notes and
        ' URL to match a fresh record.
        Common.AddPasswordHistory(PasswordListID, Title, UserName, Description, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, AccountTypeID, "", "", CType(PasswordID, String) + "¿" + InitialPassword, ExpiryDate, PasswordList, PasswordID, "WebAPI", "Passwordstate", "Web API")

        ' Add Auditing
        Dim Description2 As String = ""
        Dim Title2 As String = Title
        Dim UserName2 As String = UserName
        Dim Description3 As String = Description

        ' Unlike UpdatePasswordValue, this audit always lists Title, UserName and Description,
        ' even when they are empty.
        Description2 = "The Passwordstate API added the new Password '" & UserName & "' (" & PasswordList & ") as a result of a Account Discovery Job. "

        Dim UpdatedInfo As String = "(Title = " & Title2
        UpdatedInfo &= ", UserName = " & UserName2
        UpdatedInfo &= ", Description = " & Description3
        Description2 &= UpdatedInfo & ")."

        Common.AddAuditingForAgent("Password Added", Description2, PasswordListID, PasswordID, "2", HostID, "WebAPI", "Web API", "Account", SiteID)

        Return CType(PasswordID, String)

    End Function

    ''' <summary>
    ''' Finds non-deleted passwords for a local account with the same UserName, HostID and
    ''' AccountTypeID, in a reset-enabled list of the site, with host name, list name and tree path
    ''' for reporting. The outer joins to ResetTasks and Scripts add no filter, so a password with
    ''' several reset tasks comes back once per task. Callers use the count only to decide whether
    ''' to insert, and list every row when reporting.
    ''' </summary>
    Shared Function QueryExistingLocalAccount(ByVal UserName As String, ByVal HostID As String, ByVal AccountTypeID As String, ByVal SiteID As String) As DataTable
        Dim sql As String = ""

        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("PasswordID")
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("HostName")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("TreePath")

        Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            Dim SQLCmd As New SqlCommand

            sql = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.UserName, Hosts.HostName, PasswordLists.PasswordList, PasswordLists.TreePath "
            sql &= "FROM [Passwords] "
            sql &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql &= "FULL OUTER JOIN [ResetTasks] ON ResetTasks.PasswordID = Passwords.PasswordID "
            sql &= "FULL OUTER JOIN [Scripts] ON Scripts.ScriptID = ResetTasks.ScriptID "
            sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            sql &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = @UserName) AND (Passwords.HostID = @HostID) AND (PasswordLists.PasswordResetEnabled = 1) AND (Passwords.AccountTypeID = @AccountTypeID) AND (PasswordLists.SiteID = @SiteID) "
            SQLCmd = New SqlCommand(sql, DBConnection)
            SQLCmd.Parameters.AddWithValue("@UserName", UserName)
            SQLCmd.Parameters.AddWithValue("@HostID", HostID)
            SQLCmd.Parameters.AddWithValue("@AccountTypeID", AccountTypeID)
            SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

            If SQLReader.HasRows Then
                While SQLReader.Read()
                    dt.Rows.Add(SQLReader("PasswordID").ToString(), SQLReader("Title").ToString(), SQLReader("UserName").ToString(), SQLReader("HostName").ToString(), SQLReader("PasswordList").ToString(), SQLReader("TreePath").ToString())
                End While
                SQLReader.Dispose()
                SQLCmd.Dispose()
            End If

        End Using

        dt.AcceptChanges()

        Return dt

    End Function


    ''' <summary>
    ''' Returns every non-folder host of the site, whichever job added it, with its owning
    ''' DiscoveryJobID as text and the Unmanaged flag as a Boolean. PostHostDiscovery uses it both
    ''' to skip known names and to pick out this job's hosts that were not found.
    ''' </summary>
    Shared Function QueryExistingHosts(ByVal DiscoveryJobID As Integer, ByVal SiteID As String) As DataTable
        Dim sql As String = ""

        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostName")
        dt.Columns.Add("OperatingSystem")
        dt.Columns.Add("Tag")
        dt.Columns.Add("DiscoveryJobID")
        dt.Columns.Add("HostType")
        dt.Columns.Add("Unmanaged").DataType = GetType(System.Boolean)

        Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            Dim SQLCmd As New SqlCommand

            sql = "SELECT HostID, HostName, OperatingSystem, Tag, DiscoveryJobID, HostType, Unmanaged "
            sql &= "FROM [Hosts] "
            sql &= "WHERE (Hosts.Folder = 0) AND (Hosts.SiteID = @SiteID)"
            SQLCmd = New SqlCommand(sql, DBConnection)
            SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

            If SQLReader.HasRows Then
                While SQLReader.Read()
                    ' HostID and Unmanaged keep their database types, while the text columns go
                    ' through ToString, so a null DiscoveryJobID or Tag becomes an empty string.
                    dt.Rows.Add(SQLReader("HostID"), SQLReader("HostName").ToString(), SQLReader("OperatingSystem").ToString(), SQLReader("Tag").ToString(), SQLReader("DiscoveryJobID").ToString(), SQLReader("HostType").ToString(), SQLReader("Unmanaged"))
                End While
                SQLReader.Dispose()
                SQLCmd.Dispose()
            End If

        End Using

        dt.AcceptChanges()

        Return dt

    End Function


    ''' <summary>
    ''' Flags the host Unmanaged and audits why, keeping the host and its passwords.
    ''' PostHostDiscovery skips it on later runs because it checks this flag before acting on a
    ''' missing host.
    ''' </summary>
    Shared Sub SetHostToUnmanaged(ByVal HostID As String, ByVal HostName As String, ByVal DiscoveryJob As String, ByVal SiteID As String)
        Dim sql As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "UPDATE [Hosts] SET Unmanaged = 1 WHERE (HostID = ?)"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("HostID", HostID)
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
            DBCmd.Dispose()

            ' Add Auditing
            Common.AddAuditingForAgent("Host Updated", "The Passwordstate API marked the Host called '" + HostName + "' as Unmanaged, due to the host no longer being found in any specified OU's for the Discovery Job '" + DiscoveryJob + "'.", 0, 0, 2, HostID, "WebAPI", "Web API", "Account", SiteID)
        End Using

    End Sub


    ''' <summary>
    ''' True when any password or any reset task references the host. The result defaults to False,
    ''' which is what the function returns when both counts are zero. A subselect returns both
    ''' counts in one row, so only one row is read.
    ''' </summary>
    Shared Function HostInUse(ByVal HostID As Integer) As Boolean
        Dim sql As String = ""

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "SELECT COUNT(HostID) AS PasswordsCount, (SELECT COUNT(HostID) FROM [ResetTasks] WHERE HostID = " & HostID & ") AS ResetTasks "
            sql &= "FROM [Passwords] WHERE HostID = " & HostID
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBConnection.Open()
            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()
            If DBReader.HasRows Then
                While DBReader.Read()
                    If DBReader("PasswordsCount") <> "0" Or DBReader("ResetTasks") <> "0" Then
                        HostInUse = True
                    End If
                End While
            End If
        End Using

    End Function


    ''' <summary>
    ''' Removes the host's audit records before the host itself, then writes a new audit entry for
    ''' the deletion, so that entry is not removed along with the others. PostHostDiscovery calls
    ''' this only after HostInUse found no passwords or reset tasks on the host.
    ''' </summary>
    Shared Sub DeleteHost(ByVal HostID As String, ByVal HostName As String, ByVal DiscoveryJob As String, ByVal SiteID As String)

        Common.CommonDeleteRoutine("Auditing", "HostID", HostID)
        Common.CommonDeleteRoutine("Hosts", "HostID", HostID)

        ' Add Auditing
        Common.AddAuditingForAgent("Host Deleted", "The Passwordstate API deleted the Host called '" + HostName + "', due to the host no longer being found in any specified OU's for the Discovery Job '" + DiscoveryJob + "'.", 0, 0, 2, HostID, "WebAPI", "Web API", "Account", SiteID)

    End Sub


    Shared Sub AddHost(ByVal HostName As String, ByVal OperatingSystem As String, ByVal Tag As String, ByVal HostType As String, ByVal PopulateTagWithOU As String, ByVal DiscoveryJobID As String, ByVal RemoteConnectionType As String, ByVal RemoteConnectionPortNumber As String, ByVal SiteID As String)
        Dim sql As String = ""
        Dim HostID As Integer = 0
        Dim RandomHeartbeatTime = GenerateRandomHeartbeatTime(OperatingSystem)

        ' Work out when the host is due for a heartbeat.
        Dim HeartbeatHour As Integer = 0
        Dim HeartbeatMinute As Integer = 0
        Dim Vmachine As Boolean = False

        ' The "HH:MM" heartbeat text is split, and its parts are stored as the hour and minute
        ' columns. Example: "07:05" gives 7 and 5.
        Dim arrsTempict() As String = RandomHeartbeatTime.Split(":")
        HeartbeatHour = arrsTempict(0)
        HeartbeatMinute = arrsTempict(1)
        Dim DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        sql = "SET NOCOUNT ON "
        sql &= "INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, SQLInstanceName, DatabasePortNumber, RemoteConnectionType, RemoteConnectionPortNumber, RemoteConnectionParameters, Unmanaged, Tag, DiscoveryJobID, HeartbeatHour, HeartbeatMinute, VirtualMachine, VirtualMachineType, SiteID) "
        sql &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        sql &= "SELECT @@IDENTITY "
        sql &= "SET NOCOUNT OFF"
        Dim DBCmd As New OleDbCommand(sql, DBConnection)
        ' Spaces are removed from the stored host name and it is cut to 200 characters. Folder
        ' matching and the audit text below use the name as received.
        DBCmd.Parameters.AddWithValue("HostName", Left(HostName.Replace(" ", ""), 200))
        DBCmd.Parameters.AddWithValue("HostType", Left(HostType, 50))
        DBCmd.Parameters.AddWithValue("OperatingSystem", Left(OperatingSystem, 50))
        DBCmd.Parameters.AddWithValue("SQLInstanceName", DBNull.Value)
        DBCmd.Parameters.AddWithValue("DatabasePortNumber", DBNull.Value)
        DBCmd.Parameters.AddWithValue("RemoteConnectionType", Left(RemoteConnectionType, 50))
        DBCmd.Parameters.AddWithValue("RemoteConnectionPortNumber", RemoteConnectionPortNumber)
        DBCmd.Parameters.AddWithValue("RemoteConnectionParameters", DBNull.Value)
        DBCmd.Parameters.AddWithValue("Unmanaged", False)

        ' The OU-based tag is kept only when the job populates tags from the OU; otherwise Tag is
        ' NULL.
        If PopulateTagWithOU = "True" Then
            DBCmd.Parameters.AddWithValue("Tag", Left(Tag, 1000))
        Else
            DBCmd.Parameters.AddWithValue("Tag", DBNull.Value)
        End If

        DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
        DBCmd.Parameters.AddWithValue("HeartbeatHour", HeartbeatHour)
        DBCmd.Parameters.AddWithValue("HeartbeatMinute", HeartbeatMinute)

        ' VirtualMachine is True only for these exact operating system names, and any other
        ' spelling gives False.
        If OperatingSystem = "Oracle Enterprise Linux" Or OperatingSystem = "RedHat Enterprise Linux" Or OperatingSystem = "Solaris x86/Intel" Or OperatingSystem = "SUSE Linux Enterprise Server" Or OperatingSystem = "Windows Server 2003" Or OperatingSystem = "Windows Small Business Server 2003" Or OperatingSystem = "Windows Server 2008" Or OperatingSystem = "Windows Server Foundation 2008" Or OperatingSystem = "Windows Essential Business Server 2008" Or OperatingSystem = "Windows Small Business Server 2008" Or OperatingSystem = "Windows Web Server 2008" Or OperatingSystem = "Windows MultiPoint Server 2010" Or OperatingSystem = "Windows MultiPoint Server 2011" Or OperatingSystem = "Windows Small Business Server 2011" Or OperatingSystem = "Windows Server 2012" Or OperatingSystem = "Windows MultiPoint Server 2012" Or OperatingSystem = "Windows Server 2016" Or OperatingSystem = "Windows Storage Server 2016 Standard" Then
            Vmachine = True
        Else
            Vmachine = False
        End If

        DBCmd.Parameters.AddWithValue("VirtualMachine", Vmachine)
        DBCmd.Parameters.AddWithValue("VirtualMachineType", SystemSettings.VirtualMachineType)
        DBCmd.Parameters.AddWithValue("SiteID", SiteID)
        DBConnection.Open()
        HostID = CLng(DBCmd.ExecuteScalar())
        DBConnection.Close()
        DBCmd.Dispose()
        DBConnection.Dispose()

        Dim dt As New DataTable
        ' Folder matching receives the tag even when it was not stored. The empty
        ' DatabaseServerType limits matches to folders with no database server type.
        dt = QueryFoldersForHostInclusion(HostName, Tag, HostType, OperatingSystem, "", SiteID)
        For Each Row As DataRow In dt.Rows
            ' One tree view record per matching folder places the new host under it; Row("HostID")
            ' here is the folder's ID.
            AddHostTreeViewStateRecord(HostID, Row("HostID"))
        Next

        dt.Dispose()

        ' Add Auditing
        Common.AddAuditingForAgent("Host Added", "The Passwordstate API added a new Host called '" & HostName & "' of Type 'Windows' and Operating System of '" & OperatingSystem & "'.", 0, 0, 2, HostID, "WebAPI", "Web API", "Account", SiteID)

    End Sub


    ''' <summary>
    ''' Updates the stored Tag of every existing host with the discovered name whose Tag differs
    ''' from the one the agent reported. PostHostDiscovery calls it only outside simulation and when
    ''' tags follow the OU.
    ''' </summary>
    Shared Sub CheckHostOUCorrect(ByVal DiscoveredHostName As String, ByVal Tag As String, ByVal ExistingHosts As DataTable)
        Dim sql As String = ""

        For Each Row As DataRow In ExistingHosts.Rows
            If DiscoveredHostName = Row("HostName") Then
                If Tag <> Row("Tag") Then

                    Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        sql = "UPDATE [Hosts] SET Tag = ? WHERE (HostID = ?)"
                        Dim DBCmd As New OleDbCommand(sql, DBConnection)
                        DBCmd.Parameters.AddWithValue("Tag", Tag)
                        DBCmd.Parameters.AddWithValue("HostID", Row("HostID"))
                        DBConnection.Open()
                        DBCmd.ExecuteNonQuery()
                        DBConnection.Close()
                        DBCmd.Dispose()
                    End Using

                End If
            End If
        Next

    End Sub



    ''' <summary>
    ''' Stores the job's next run time. An Interval other than "D", "W" or "M" makes
    ''' GetNextAgentSchedule return DateTime.MinValue, and that is what gets written.
    ''' </summary>
    Shared Sub UpdateNextAgentSchedule(ByVal DiscoveryJobID As String, ByVal Interval As String, ByVal DiscoveryHour As Integer, ByVal DiscoveryMinute As Integer, ByVal DayOfWeek As Integer, ByVal DayOfMonth As Integer)
        Dim sql As String = ""

        Dim NextAgentSchedule As DateTime = GetNextAgentSchedule(Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth)

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "UPDATE [DiscoveryJobs] SET NextAgentSchedule = ? WHERE DiscoveryJobID = ?"
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("NextAgentSchedule", NextAgentSchedule)
            DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            DBConnection.Open()
            DBCmd.ExecuteNonQuery()
            DBConnection.Close()
            DBCmd.Dispose()
            DBConnection.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Computes the next run from today's date at DiscoveryHour:DiscoveryMinute: daily for "D",
    ''' weekly for "W" and monthly for "M". When that moment has already passed, it moves one period
    ''' ahead.
    ''' </summary>
    Shared Function GetNextAgentSchedule(ByVal Interval As String, ByVal DiscoveryHour As Integer, ByVal DiscoveryMinute As Integer, ByVal DayOfWeek As Integer, ByVal DayOfMonth As Integer) As DateTime
        Dim NextAgentSchedule As DateTime = DateTime.MinValue

        Dim dTemp As Date = DateTime.Today

        ' Used for the purposes of "Daily" Discovery Jobs
        If Interval = "D" Then
            ' Calculate what date/time the Discovery Job will next run
            NextAgentSchedule = dTemp.AddHours(DiscoveryHour).AddMinutes(DiscoveryMinute)
            ' Example: hour 2, minute 30, computed at 10:00, gives 02:30 today; that has passed,
            ' so the result is 02:30 tomorrow.
            If NextAgentSchedule < Common.GetCurrentDateTime Then NextAgentSchedule = NextAgentSchedule.AddDays(1)
        End If

        ' Used for the purposes of "Weekly" Discovery Jobs
        If Interval = "W" Then
            ' DayOfWeek is 1-based with 1 for Sunday, because the offset subtracts 1 before
            ' comparing with .NET's day numbers, where Sunday is 0. Example: a stored 2 on a
            ' Wednesday (3) gives 2 - 1 - 3 = -2 days, Monday of this week. That has passed, so 7
            ' days are added, giving next Monday.
            dTemp = dTemp.AddDays(DayOfWeek - 1 - dTemp.DayOfWeek)
            ' Calculate what date/time the Discovery Job will next run
            NextAgentSchedule = dTemp.AddHours(DiscoveryHour).AddMinutes(DiscoveryMinute)
            If NextAgentSchedule < Common.GetCurrentDateTime Then NextAgentSchedule = NextAgentSchedule.AddDays(7)
        End If

        ' Used for the purposes of "Monthly" Discovery Jobs
        If Interval = "M" Then
            Dim myYear As Integer = dTemp.Year
            Dim myMonth As Integer = dTemp.Month

            ' Add the appropriate day of month. But if 31 days are selected, then depending on which month it is, get the last day of the month instead
            If DayOfMonth = "0" Then	' This will mean the last day of the month
                ' In December, GetLastDayOfMonth receives myMonth + 1 = 13 from the fallback
                ' below, and DateSerial rolls that into the last day of January of the next year.
                dTemp = GetLastDayOfMonth(myMonth, myYear)
                NextAgentSchedule = dTemp.AddHours(DiscoveryHour).AddMinutes(DiscoveryMinute)
                ' A passed last day moves to the last day of the following month.
                If NextAgentSchedule < Common.GetCurrentDateTime Then NextAgentSchedule = GetLastDayOfMonth(myMonth + 1, myYear).AddHours(DiscoveryHour).AddMinutes(DiscoveryMinute)
            Else
                ' The day is first tried as a real date, and a day the month lacks falls back to
                ' the month's last day. Example: day 31 in a 30-day month becomes the 30th, and if
                ' that has passed, AddMonths(1) gives the 30th of the next month.
                If IsDate(myYear.ToString() + "-" + myMonth.ToString() + "-" + DayOfMonth.ToString()) Then
                    ' Assigning the "year-month-day" text to a Date relies on implicit
                    ' string-to-date conversion of the same form that IsDate has just accepted.
                    dTemp = myYear & "-" & myMonth & "-" & DayOfMonth
                Else
                    dTemp = GetLastDayOfMonth(myMonth, myYear)
                End If
                NextAgentSchedule = dTemp.AddHours(DiscoveryHour).AddMinutes(DiscoveryMinute)
                If NextAgentSchedule < Common.GetCurrentDateTime Then NextAgentSchedule = NextAgentSchedule.AddMonths(1)
            End If

        End If


        GetNextAgentSchedule = NextAgentSchedule

    End Function

    ''' <summary>
    ''' DateSerial with day 0 returns the day before the first of the following month. Example:
    ''' month 4 gives DateSerial(year, 5, 0), which is day 30 of month 4.
    ''' </summary>
    Shared Function GetLastDayOfMonth(ByVal intMonth As Integer, ByVal intYear As Integer) As DateTime
        Dim dteResult As DateTime

        dteResult = CDate(DateSerial(intYear, intMonth + 1, 0))

        Return dteResult

    End Function


    ''' <summary>
    ''' Builds one HTML body for the run and queues it to each recipient of the job; sql holds HTML
    ''' here, not a query. Job name, description and type pass through Common.StripHTML before being
    ''' placed in the markup.
    ''' </summary>
    Shared Sub SendNewDiscoveryJobResultsEmailReport(ByVal DataTable As DataTable, ByVal DiscoveryJobID As String, ByVal JobName As String, ByVal JobDescription As String, ByVal JobType As String, ByVal SimulationMode As Boolean)
        Dim sql As String = ""
        Dim dt As New DataTable
        ' Recipients are fetched first. With an empty list the body is still built, but nothing is
        ' queued.
        dt = QueryUsersToEmailDiscoveryReportTo(DiscoveryJobID)

        ' Get details for email template
        sql = "<strong>Discovery Job Name</strong>: " & Common.StripHTML(JobName) & "<br />"
        sql &= "<strong>Description</strong>: " & Common.StripHTML(JobDescription) & "<br />"
        ' The job type follows the word "New", so a host job reads "New Hosts".
        sql &= "<strong>Job Type</strong>: New " & Common.StripHTML(JobType) & "<br /><br />"

        If SimulationMode = True Then
            sql &= "<span style='color: #CC0033;'><strong>Simulation Mode:</strong> This Discovery Job was run in Simulation Mode, and no data was added/updated in the database.</span><br /><br />"
        End If

        ' An empty result table gets a note worded by JobType instead of a table. "Hosts" and
        ' "Dependencies" have their own wording, and any other type is treated as accounts.
        If DataTable.Rows.Count = 0 Then
            If JobType = "Hosts" Then
                sql &= "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Hosts found when executing this Discovery Job.</span><br />"
            ElseIf JobType = "Dependencies" Then
                sql &= "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Depencencies found when executing this Discovery Job.</span><br />"
            Else
                sql &= "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Accounts found when executing this Discovery Job.</span><br />"
            End If
        Else
            ' Only "Active Directory Accounts" jobs sort by UserName, since their rows carry an
            ' empty HostName; all other job types sort by HostName.
            If JobType = "Active Directory Accounts" Then
                sql &= FormatNewHostsResultsDataTable(Common.SortDataTable(DataTable, "UserName", "ASC"))	' Sort data table by UserName column
            Else
                sql &= FormatNewHostsResultsDataTable(Common.SortDataTable(DataTable, "HostName", "ASC"))
            End If
        End If

        For Each Row As DataRow In dt.Rows
            ' Each recipient gets the same body; only the user ID, address and first name differ
            ' per queued email.
            Common.QueueEmail("Discovery Job Results", Row("UserID"), Row("EmailAddress").ToString(), Row("FirstName").ToString(), "", "", "", "", "", sql, 0, 0, "Passwordstate", "Web API")
        Next

        dt.Dispose()

    End Sub


    ''' <summary>
    ''' Renders any DataTable as an inline-styled HTML table: a header row from the column names,
    ''' then one row per record, with every cell passed through Common.StripHTML. Columns appear in
    ''' the table's own order, so each handler's result columns show as they were defined.
    ''' </summary>
    Shared Function FormatNewHostsResultsDataTable(ByVal dt As DataTable) As String

        Dim sHtml As String = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"
        sHtml += "<tr>"
        For i = 0 To dt.Columns.Count - 1
            sHtml += "<td style='background-color: " + SystemSettings.BaseColor + "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" + Common.StripHTML(dt.Columns(i).ColumnName) + "</td>"
        Next
        sHtml += "</tr>"
        For j = 0 To dt.Rows.Count - 1
            sHtml += "<tr>"
            For k = 0 To dt.Columns.Count - 1
                ' A cell is highlighted when it contains "Failure", "but is linked to a different
                ' account" or "Unknown Windows Dependency Accounts Discovered". String.Contains is
                ' case-sensitive, so "failure" in lower case is not highlighted.
                If dt.Rows(j)(k).ToString().Contains("Failure") Or dt.Rows(j)(k).ToString().Contains("but is linked to a different account") Or dt.Rows(j)(k).ToString().Contains("Unknown Windows Dependency Accounts Discovered") Then
                    ' Setting cell colour to red to highlight it as an issue
                    sHtml += "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" + Common.StripHTML(dt.Rows(j)(k).ToString()) + "</td>"
                Else
                    sHtml += "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" + Common.StripHTML(dt.Rows(j)(k).ToString()) + "</td>"
                End If
            Next
            sHtml += "</tr>"
        Next
        sHtml = sHtml + "</table>"

        Return sHtml

    End Function


    ''' <summary>
    ''' Returns the IDs of host folders whose filters accept a host with the given name, tag, type,
    ''' operating system and database server type. Type, operating system, database server type and
    ''' site are filtered in SQL, and each folder's HostNameMatch and TagMatch lists are then
    ''' applied in code.
    ''' </summary>
    Shared Function QueryFoldersForHostInclusion(ByVal HostName As String, ByVal Tag As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal DatabaseServerType As String, ByVal SiteID As String) As DataTable
        Dim sql As String = ""
        Dim HostIDs_dt As New DataTable
        HostIDs_dt.Columns.Add("HostID").DataType = GetType(System.Int32)

        Using DBConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            Dim SQLCmd As New SqlCommand

            sql = "SELECT Hosts.HostID, Hosts.HostNameMatch, Hosts.TagMatch "
            sql &= "FROM [Hosts] "
            ' A folder with an empty HostType, or "All Host Types", accepts any host type.
            sql &= "WHERE (Folder = 1) AND (HostsFilter = 1) AND (HostType = '' OR HostType = @HostType OR HostType = 'All Host Types') "
            If OperatingSystem <> "" Then
                ' A comma-separated OperatingSystem becomes OR'd LIKE tests with parameters
                ' @OperatingSystem, @OperatingSystem1 and so on. Example: "Windows,Linux" adds
                ' "(OperatingSystem = '' OR OperatingSystem LIKE @OperatingSystem OR
                ' OperatingSystem LIKE @OperatingSystem1)", bound to "%Windows%" and "%Linux%".
                ' Folders with an empty OperatingSystem match any system.
                Dim osa() As String = OperatingSystem.Split(",")
                Dim j As Integer = 0

                If osa.Count = 1 Then
                    sql &= " AND (OperatingSystem = '' OR OperatingSystem LIKE @OperatingSystem)"
                Else
                    sql &= " AND (OperatingSystem = '' OR "
                    For j = 0 To osa.Count - 1
                        If j = 0 Then
                            sql &= "OperatingSystem LIKE @OperatingSystem"
                        Else
                            sql &= " OR OperatingSystem LIKE @OperatingSystem" & j
                        End If
                    Next
                    sql &= ")"
                End If
            End If
            ' With a DatabaseServerType given, the comma list is handled like the operating
            ' systems, but with no empty-column escape. With none given, only folders with an
            ' empty or null type match.
            If DatabaseServerType <> "" Then
                Dim dba() As String = DatabaseServerType.Split(",")
                Dim j As Integer = 0

                If dba.Count = 1 Then
                    sql &= " AND (DatabaseServerType LIKE @DatabaseServerType)"
                Else
                    sql &= " AND ("
                    For j = 0 To dba.Count - 1
                        If j = 0 Then
                            sql &= "DatabaseServerType LIKE @DatabaseServerType"
                        Else
                            sql &= " OR DatabaseServerType LIKE @DatabaseServerType" & j
                        End If
                    Next
                    sql &= ")"
                End If
            Else
                sql &= " AND (DatabaseServerType = '' OR DatabaseServerType IS NULL)"
            End If
            If SiteID <> "" Then
                sql &= " AND (Hosts.SiteID = @SiteID) "
            End If

            sql &= "ORDER BY HostName"
            SQLCmd = New SqlCommand(sql, DBConnection)
            SQLCmd.Parameters.AddWithValue("@HostType", HostType)
            ' Parameters are added by splitting the same strings in the same way as the SQL text
            ' above, so each named placeholder gets its value. The two blocks must stay in step.
            If OperatingSystem <> "" Then
                Dim osa() As String = OperatingSystem.Split(",")
                Dim j As Integer = 0

                If osa.Count = 1 Then
                    SQLCmd.Parameters.AddWithValue("@OperatingSystem", "%" & osa(j) & "%")
                Else
                    For j = 0 To osa.Count - 1
                        If j = 0 Then
                            SQLCmd.Parameters.AddWithValue("@OperatingSystem", "%" & osa(j) & "%")
                        Else
                            SQLCmd.Parameters.AddWithValue("@OperatingSystem" & j, "%" & osa(j) & "%")
                        End If
                    Next
                End If
            End If
            If DatabaseServerType <> "" Then
                Dim dba() As String = DatabaseServerType.Split(",")
                Dim j As Integer = 0

                If dba.Count = 1 Then
                    SQLCmd.Parameters.AddWithValue("@DatabaseServerType", "%" & dba(j) & "%")
                Else
                    For j = 0 To dba.Count - 1
                        If j = 0 Then
                            SQLCmd.Parameters.AddWithValue("@DatabaseServerType", "%" & dba(j) & "%")
                        Else
                            SQLCmd.Parameters.AddWithValue("@DatabaseServerType" & j, "%" & dba(j) & "%")
                        End If
                    Next
                End If
            End If
            If SiteID <> "" Then
                SQLCmd.Parameters.AddWithValue("@SiteID", SiteID)
            End If

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()


            If SQLReader.HasRows Then
                While SQLReader.Read()
                    Dim IncludeHostNameMatch As Boolean = False
                    Dim IncludeTagMatch As Boolean = False
                    Dim HostNamesToMatch As String = SQLReader("HostNameMatch").ToString()
                    ' Each ";"-separated entry is a substring test on the host name; "web;db"
                    ' accepts "prodweb01". An empty entry, such as one left by a trailing ";",
                    ' matches every name, because Contains("") is True.
                    If HostNamesToMatch <> "" Then
                        Dim osa1() As String = HostNamesToMatch.Split(";")
                        Dim i As Integer = 0
                        For i = 0 To osa1.Count - 1
                            If HostName.Contains(osa1(i)) Then
                                IncludeHostNameMatch = True
                            End If
                        Next
                    End If
                    Dim TagsToMatch As String = SQLReader("TagMatch").ToString()
                    If TagsToMatch <> "" Then
                        Dim osa2() As String = TagsToMatch.Split(";")
                        Dim i As Integer = 0
                        For i = 0 To osa2.Count - 1
                            If Tag.Contains(osa2(i)) Then
                                IncludeTagMatch = True
                            End If
                        Next
                    End If
                    ' A folder with neither list accepts every host that passed the SQL filters.
                    ' With both lists, the host must match one entry of each. With one list, only
                    ' that list decides.
                    If HostNamesToMatch = "" And TagsToMatch = "" Then
                        HostIDs_dt.Rows.Add(SQLReader("HostID"))
                    ElseIf HostNamesToMatch <> "" And TagsToMatch <> "" Then
                        If IncludeHostNameMatch = True And IncludeTagMatch = True Then
                            HostIDs_dt.Rows.Add(SQLReader("HostID"))
                        End If
                    ElseIf HostNamesToMatch <> "" And TagsToMatch = "" Then
                        If IncludeHostNameMatch = True Then
                            HostIDs_dt.Rows.Add(SQLReader("HostID"))
                        End If
                    ElseIf HostNamesToMatch = "" And TagsToMatch <> "" Then
                        If IncludeTagMatch = True Then
                            HostIDs_dt.Rows.Add(SQLReader("HostID"))
                        End If
                    End If
                End While
            End If

        End Using

        Return HostIDs_dt

    End Function


    ''' <summary>
    ''' Inserts one row placing HostID under ParentHostID in HostsTreeViewState; each call adds a
    ''' new row.
    ''' </summary>
    Shared Sub AddHostTreeViewStateRecord(ByVal HostID As Integer, ByVal ParentHostID As Integer)
        Dim sql As String = ""

        Dim DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        sql = "INSERT INTO [HostsTreeViewState] (HostID, ParentHostID) "
        sql &= "VALUES (?, ?)"
        Dim DBCmd As New OleDbCommand(sql, DBConnection)
        DBCmd.Parameters.AddWithValue("HostID", HostID)
        DBCmd.Parameters.AddWithValue("ParentHostID", ParentHostID)
        DBConnection.Open()
        DBCmd.ExecuteNonQuery()
        DBConnection.Close()
        DBCmd.Dispose()
        DBConnection.Dispose()

    End Sub


    ''' <summary>
    ''' Picks a random "HH:MM" time inside the heartbeat window of the given operating system, read
    ''' from OperatingSystems. An empty OperatingSystem, or one with no row, leaves both hours at 0,
    ''' which allows any hour.
    ''' </summary>
    Shared Function GenerateRandomHeartbeatTime(ByVal OperatingSystem As String) As String
        Dim randomTimeHour As Integer = 0
        Dim randomTimeMinute As Integer = 0
        Dim HeartbeatStartHour As Integer = 0
        Dim HeartbeatEndHour As Integer = 0

        ' Random.Next(min, max) excludes max, which is why the upper bounds below add 1 or use 24.
        Dim r As New Random()

        ' Get OS level heartbeat times
        Dim sql As String = ""

        If OperatingSystem <> "" Then

            Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                DBConnection.Open()
                sql = "SELECT HeartbeatStartHour, HeartbeatEndHour "
                sql &= "FROM [OperatingSystems] "
                sql &= "WHERE (OperatingSystem = ?)"
                Dim DBCmd As New OleDbCommand(sql, DBConnection)
                DBCmd.Parameters.AddWithValue("OperatingSystem", OperatingSystem)
                Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

                If DBReader.HasRows Then
                    While DBReader.Read()
                        HeartbeatStartHour = CInt(DBReader("HeartbeatStartHour"))
                        HeartbeatEndHour = CInt(DBReader("HeartbeatEndHour"))
                    End While
                End If
                DBCmd.Dispose()
            End Using
        End If

        ' Discover hours
        If HeartbeatStartHour = 0 And HeartbeatEndHour = 0 Then
            ' Example: the open window 0 to 0 draws any hour from 0 to 23.
            randomTimeHour = r.Next(0, 24)
        ElseIf HeartbeatStartHour > HeartbeatEndHour Then
            ' Choose a random hour, between start and Midnight, or between Midnight and End time, when start is after end time e.g. Start = 20 and End = 6
            If (r.Next(0, 2) = 0) Then
                ' r.Next(0, 2) is a coin flip, so each side of midnight is chosen half the time,
                ' however many hours it spans. Example: window 22 to 2 draws from 22–23 or from
                ' 0–2.
                randomTimeHour = r.Next(HeartbeatStartHour, 24)
            Else
                randomTimeHour = r.Next(0, HeartbeatEndHour + 1)
            End If
        Else
            ' Choose a general random hour, when start is before end time
            randomTimeHour = r.Next(HeartbeatStartHour, HeartbeatEndHour + 1)
        End If

        ' Discover minutes
        randomTimeMinute = r.Next(0, 60)

        ' A drawn end hour is stepped back by one, wrapping below 0 to 23. Example: window 8 to 17
        ' turns a drawn 17 into 16, and the open window 0 to 0 turns a drawn 0 into 23.
        If randomTimeHour = HeartbeatEndHour Then
            randomTimeHour = randomTimeHour - 1
            If randomTimeHour = -1 Then
                randomTimeHour = 23
            End If
        End If

        ' Due to SQL column sort issues, if we select values such as 23:08 and 0:04, sort order will not be ideal. Therefore pre-pad with a 0 to the hour and minute text
        Dim HeartbeatHour As String = ""
        Dim HeartbeatMinute As String = ""

        If randomTimeHour.ToString().Length = 1 Then
            HeartbeatHour = "0" & randomTimeHour.ToString()
        Else
            HeartbeatHour = randomTimeHour.ToString()
        End If

        If randomTimeMinute.ToString().Length = 1 Then
            HeartbeatMinute = "0" & randomTimeMinute.ToString()
        Else
            HeartbeatMinute = randomTimeMinute.ToString()
        End If


        ' Sometimes we get a random hour/minute from the above functions that is a minus value, such as 0-24 or 0-09, so we'll just set to 00 in these cases.
        If HeartbeatHour.Contains("-") Then HeartbeatHour = "00"
        If HeartbeatMinute.Contains("-") Then HeartbeatMinute = "00"

        ' Example: hour 7 and minute 5 return "07:05", which AddHost and AddPassword split back on
        ' ":".
        Return HeartbeatHour.ToString() & ":" & HeartbeatMinute

    End Function


    ''' <summary>
    ''' Finds the recipients of a job's result email. An ACL row for the job with UserID 0 and
    ''' SecurityGroupID 0 makes every enabled user with an email address a recipient. Otherwise the
    ''' recipients are enabled users with an email address who either belong to a security group on
    ''' the job's ACL or are listed on it directly, and UNION removes duplicates.
    ''' </summary>
    Shared Function QueryUsersToEmailDiscoveryReportTo(ByVal DiscoveryJobID As String) As DataTable
        Dim sql As String = ""
        Dim AllAdministrators As Boolean = False

        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")

        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBConnection.Open()

            sql = "SELECT UserID, SecurityGroupID "
            sql &= "FROM [DiscoveryJobsACL] "
            sql &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserID = '0') AND (SecurityGroupID = '0')"
            DBCmd = New OleDbCommand(sql, DBConnection)
            DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Dim PermissionReader As OleDbDataReader = DBCmd.ExecuteReader()

            If PermissionReader.HasRows Then
                While PermissionReader.Read()
                    AllAdministrators = True
                End While
            End If
            PermissionReader.Dispose()
            DBCmd.Dispose()
            DBConnection.Dispose()
        End Using


        Using DBConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim DBCmd As New OleDbCommand(sql, DBConnection)
            DBConnection.Open()

            ' Get list of users who should receive the email
            If AllAdministrators = False Then
                sql = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                sql &= "FROM [DiscoveryJobsACL] "
                sql &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = DiscoveryJobsACL.SecurityGroupID "
                sql &= "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                sql &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                sql &= "UNION "
                sql &= "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                sql &= "FROM [DiscoveryJobsACL] "
                sql &= "INNER JOIN UserAccounts ON UserAccounts.UserID = DiscoveryJobsACL.UserID "
                sql &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '')"
                DBCmd = New OleDbCommand(sql, DBConnection)
                ' The query has two ? marks, both for the job ID, so the same value is added
                ' twice, in order.
                DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
                DBCmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Else
                sql = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                sql &= "FROM [UserAccounts] "
                sql &= "WHERE (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                DBCmd = New OleDbCommand(sql, DBConnection)
            End If

            Dim DBReader As OleDbDataReader = DBCmd.ExecuteReader()

            If DBReader.HasRows Then
                While DBReader.Read()
                    dt.Rows.Add(DBReader("UserID"), DBReader("FirstName"), DBReader("Surname").ToString(), DBReader("EmailAddress").ToString())
                End While
            End If
            DBReader.Dispose()
            DBCmd.Dispose()
            DBConnection.Dispose()
        End Using

        Return dt

    End Function


End Class
