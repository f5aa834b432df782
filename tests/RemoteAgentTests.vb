Imports Newtonsoft.Json.Linq
Imports System.Net

''' <summary>
''' The remote agent's calls (reference data, discovery jobs and their results) through HTTP against
''' the started program. Each test acts as the agent of a SiteLocations row it makes: the APIChecksum
''' header is the SiteID encrypted with the site's in-transit key, and replies are decrypted with it.
''' </summary>
Public Class RemoteAgentTests

    ''' <summary>
    ''' Returns the first 10 hex digits of a new GUID in "N" format (32 digits, no hyphens). Each
    ''' test appends this suffix to the names it creates, so its rows can be told apart from rows
    ''' that other tests and earlier runs leave in the shared tables.
    ''' </summary>
    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>An agent of one site: its SiteID and in-transit key.</summary>
    Private Class Agent
        ''' <summary>
        ''' Identity of the SiteLocations row that the constructor inserts. It is sent as the id
        ''' query value on every call and is the plain text inside the default checksum.
        ''' </summary>
        Public SiteID As Integer
        ''' <summary>
        ''' Key(31) declares 32 bytes. The constructor fills them with random values, and the same
        ''' array encrypts checksums and result payloads and decrypts replies.
        ''' </summary>
        Public Key(31) As Byte

        Public Sub New(Optional allowedIPRanges As String = "")
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                ' The key must be filled before the INSERT, because the row stores the key's hex
                ' form encrypted under the server key. The server can only decrypt this agent's
                ' checksums with that same stored key.
                rng.GetBytes(Key)
            End Using
            ' The poll settings inserted here (frequency 5, RefreshTables 1, maintenance
            ' '01:00'–'02:00', the gateway URL) are the values the AgentPoll test expects back.
            ' SELECT SCOPE_IDENTITY() returns the new SiteID in the same batch. Nothing is passed
            ' for empty ranges rather than encrypting an empty string.
            SiteID = CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation, InTransitKey, AllowedIPRanges, PollFrequency, RefreshTables, MaintenanceStart, MaintenanceFinish, GatewayURL) " &
                                   "VALUES (@s, @k, @a, 5, 1, '01:00', '02:00', 'https://gateway.example:7273'); SELECT SCOPE_IDENTITY()",
                                   "@s", "Site " & Unique(), "@k", Passwordstate.Crypto.AES_Encrypt(Passwordstate.Crypto.ToHexString(Key)), "@a", If(allowedIPRanges = "", Nothing, Passwordstate.Crypto.AES_Encrypt(allowedIPRanges))))
        End Sub

        ''' <summary>
        ''' Builds the APIChecksum header: the id text encrypted with this agent's key, as hex. With
        ''' no id it encrypts the agent's own SiteID. Passing another site's SiteID produces a
        ''' checksum that decrypts correctly but names the wrong site, which the refusal test relies
        ''' on.
        ''' </summary>
        Public Function Checksum(Optional id As String = Nothing) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"APIChecksum", Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(If(id, CStr(SiteID)), Key))}}
        End Function

        ''' <summary>
        ''' Encrypts a JSON payload with the agent's key and hex-encodes it. This is the form
        ''' PostResults puts in EncryptedData.
        ''' </summary>
        Public Function Encrypt(json As String) As String
            Return Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(json, Key))
        End Function

        ''' <summary>
        ''' Replies arrive as hex text. The body is turned back into bytes and decrypted with the
        ''' agent's key, so a reply encrypted for another site would not decrypt here.
        ''' </summary>
        Public Function Decrypt(response As HttpResponseMessage) As String
            Return Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(Api.Body(response)), Key)
        End Function

        ''' <summary>GET api/RemoteAgent/{action}, asserts 200 and returns the decrypted reply.</summary>
        Public Function GetData(action As String) As JArray
            ' The SiteID is sent both as the id query value and, encrypted, in the default
            ' checksum. The server must find both naming the same site.
            Dim r = Api.Send("GET", "api/RemoteAgent/" & action & "?id=" & SiteID, Nothing, Checksum())
            ' Assert.True with a message is used so that a failure reports the action and the raw
            ' response body, instead of only the two status codes.
            Assert.True(HttpStatusCode.OK = r.StatusCode, action & " " & Api.Body(r))
            ' Every reference-data reply is expected to decrypt to a JSON array, even when it
            ' holds a single row, as AgentPoll's does.
            Return JArray.Parse(Decrypt(r))
        End Function

        ''' <summary>
        ''' Posts discovery results for one job. The rows (anonymous objects) become a JSON array,
        ''' encrypted into EncryptedData. DiscoveryJobID is sent as text. The default elapsed time
        ''' "00:00:07" is the value AssertJobFinished expects in DiscoveryTook and
        ''' DiscoveryDuration. The response is returned unchecked so callers can assert refusals as
        ''' well.
        ''' </summary>
        Public Function PostResults(action As String, jobID As Integer, rows As Object, Optional elapsed As String = "00:00:07") As HttpResponseMessage
            Dim results = New JObject From {{"DiscoveryJobID", CStr(jobID)}, {"ElapsedTime", elapsed}, {"EncryptedData", Encrypt(JArray.FromObject(rows).ToString())}}
            Return Api.Send("POST", "api/RemoteAgentDiscovery/" & action & "?id=" & SiteID, results.ToString(), Checksum())
        End Function
    End Class

    ''' <summary>
    ''' Projects one property of every row of a decrypted reply to text, keeping the reply's order.
    ''' For example, two host rows give {"db…", "web…"}.
    ''' </summary>
    Private Shared Function Column(table As JArray, name As String) As String()
        Return table.Select(Function(r) CStr(r(name))).ToArray()
    End Function

    Private Shared Function Insert(table As String, values As Dictionary(Of String, Object)) As Integer
        ' Flattens the entries into the alternating name, value argument list that Api.Exec takes,
        ' in the same order as the keys used below. The column list and the VALUES list therefore
        ' line up.
        Dim args = values.SelectMany(Function(v) New Object() {"@" & v.Key, v.Value}).ToArray()
        Return CInt(Api.Exec("INSERT INTO [" & table & "] (" & String.Join(", ", values.Keys) & ") VALUES (" & String.Join(", ", values.Keys.Select(Function(k) "@" & k)) & "); SELECT SCOPE_IDENTITY()", args))
    End Function

    ''' <summary>A discovery job of the agent's site with a privileged account; the fields given replace the defaults.</summary>
    Private Shared Function NewJob(agent As Agent, name As String, jobType As String, Optional fields As Dictionary(Of String, Object) = Nothing) As Integer
        ' Each job gets its own privileged account on the agent's site. The password "Priv!"+name
        ' is stored under the server key, and the DiscoveryJobs test expects it back in plain text
        ' inside the agent's encrypted reply.
        Dim privileged = Insert("PrivilegedAccounts", New Dictionary(Of String, Object) From {{"Description", name}, {"UserName", "priv-" & name}, {"Password", Passwordstate.Crypto.AES_Encrypt("Priv!" & name)}, {"SiteID", agent.SiteID}})
        ' The defaults make a job due at once: enabled, RunNow True, on the agent's site. It runs
        ' daily ("D") at 02:30, which is the time AssertJobFinished expects for the next schedule.
        ' CheckInSchedule is an empty string rather than left out.
        Dim values As New Dictionary(Of String, Object) From {{"JobName", name}, {"JobDescription", "Job " & name}, {"JobType", jobType}, {"Enabled", True}, {"SiteID", agent.SiteID}, {"RunNow", True},
            {"Interval", "D"}, {"DiscoveryHour", 2}, {"DiscoveryMinute", 30}, {"PrivilegedAccountID", privileged}, {"RemoteConnectionType", "RDP"}, {"RemoteConnectionPortNumber", 3389}, {"CheckInSchedule", ""}}
        ' The given fields overwrite a default of the same name or add a new column. This is how
        ' tests set RunNow False, a past NextAgentSchedule, a PasswordListID, or options such as
        ' HostNotFound and SimulationMode.
        If fields IsNot Nothing Then
            For Each f In fields
                values(f.Key) = f.Value
            Next
        End If
        Return Insert("DiscoveryJobs", values)
    End Function

    ''' <summary>A password list of the agent's site with password resets enabled (or not).</summary>
    Private Shared Function NewList(agent As Agent, name As String, Optional resetEnabled As Boolean = True) As Integer
        ' AddDaysToExpiryDate 90 is the source of the roughly 90-day ExpiryDate the
        ' account-discovery test checks. PasswordResetEnabled is the flag that decides whether an
        ' Accounts job of this list is handed out. The same flag is stored on the new accounts of
        ' the reset-enabled lists.
        Return Insert("PasswordLists", New Dictionary(Of String, Object) From {{"PasswordList", name}, {"TreePath", "\Discovered"}, {"SiteID", agent.SiteID}, {"PasswordResetEnabled", resetEnabled},
            {"EnablePasswordResetSchedule", True}, {"PasswordResetSchedule", "0:0:0:0:0:0:0"}, {"AddDaysToExpiryDate", 90}, {"PasswordGeneratorID", 0}})
    End Function

    Private Shared Function History(job As Integer) As DataTable
        ' The order by HostName, UserName and Results is what lets tests compare history rows to a
        ' fixed sequence. For example, "gone…" comes before "new 1…" and "new2…".
        Return Api.Query("SELECT * FROM [DiscoveryJobHistory] WHERE DiscoveryJobID = @j ORDER BY HostName, UserName, Results", "@j", job)
    End Function

    ''' <summary>The state a job is left in after its results were taken.</summary>
    Private Shared Sub AssertJobFinished(agent As Agent, job As Integer)
        ' Reads the job's state after one PostResults call. Rows(0) assumes the job exists, which
        ' every caller guarantees by creating it.
        Dim row = Api.Query("SELECT InProgress, RunNow, DiscoveryTook, NextAgentSchedule FROM [DiscoveryJobs] WHERE DiscoveryJobID = @j", "@j", job).Rows(0)
        ' Both flags must be cleared once results are in. A job left InProgress would never be
        ' handed out again by the DiscoveryJobs poll.
        Assert.Equal(False, row("InProgress"))
        Assert.Equal(False, row("RunNow"))
        ' Matches the elapsed value PostResults sends by default. This shows the ElapsedTime of
        ' the posted results is what gets stored.
        Assert.Equal("00:00:07", row("DiscoveryTook"))
        ' Daily at 02:30: the next 02:30 to come.
        Dim nextRun = CDate(row("NextAgentSchedule"))
        Assert.Equal(New TimeSpan(2, 30, 0), nextRun.TimeOfDay)
        ' Any next 02:30 lies within the coming 24 hours. At 03:00 it is tomorrow's 02:30 (23.5
        ' hours away), and at 01:00 it is today's (1.5 hours away). The range therefore holds
        ' whenever the check runs.
        Assert.InRange(nextRun, DateTime.Now, DateTime.Now.AddDays(1))
        ' The site row carries its own in-progress flag, set when jobs are handed out. It must be
        ' cleared and given the same duration.
        Dim site = Api.Query("SELECT DiscoveryInProgress, DiscoveryDuration FROM [SiteLocations] WHERE SiteID = @s", "@s", agent.SiteID).Rows(0)
        Assert.Equal(False, site("DiscoveryInProgress"))
        Assert.Equal("00:00:07", site("DiscoveryDuration"))
    End Sub

    ''' <summary>
    ''' Checks that the poll reply reflects the site row from the constructor, that the agent's
    ''' build number and install host are written back with a heartbeat time, and that
    ''' TableRefreshComplete clears RefreshTables for the next poll.
    ''' </summary>
    <Fact>
    Public Sub AgentPoll_ReturnsTheSitesPollSettingsWithoutSubscriptionAndRecordsTheHeartbeat()
        Dim agent As New Agent()
        ' The headers are the checksum plus two extras. The dictionary copy constructor keeps
        ' APIChecksum, and the collection initializer adds AgentBuildNo and InstalledOn.
        Dim r = Api.Send("GET", "api/RemoteAgent/AgentPoll?id=" & agent.SiteID, Nothing,
                         New Dictionary(Of String, String)(agent.Checksum()) From {{"AgentBuildNo", "9100"}, {"InstalledOn", "SRV-Agent01"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        ' Single() requires the poll reply to hold exactly one row, for the calling site.
        Dim poll = JArray.Parse(agent.Decrypt(r)).Single()
        ' No Licenses row for Remote Site Locations: the subscription is not active.
        Assert.Equal("False", CStr(poll("SubscriptionActive")))
        Assert.Equal(5, CInt(poll("PollFrequency")))
        Assert.True(CBool(poll("RefreshTables")))
        Assert.False(CBool(poll("InMaintenanceMode")))
        Assert.Equal("01:00", CStr(poll("MaintenanceStart")))
        Assert.Equal("https://gateway.example:7273", CStr(poll("GatewayURL")))
        Dim site = Api.Query("SELECT AgentBuildNo, InstalledOn, AgentHeartbeatTime FROM [SiteLocations] WHERE SiteID = @s", "@s", agent.SiteID).Rows(0)
        Assert.Equal("9100", site("AgentBuildNo"))
        ' The host name sent as "SRV-Agent01" is expected to be stored in lower case.
        Assert.Equal("srv-agent01", site("InstalledOn"))
        Assert.NotEqual(DBNull.Value, site("AgentHeartbeatTime"))

        ' APIAlive answers with no body; TableRefreshComplete clears RefreshTables for the next poll.
        Dim alive = Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & agent.SiteID, Nothing, agent.Checksum())
        Assert.Equal(HttpStatusCode.OK, alive.StatusCode)
        Assert.Equal("", Api.Body(alive))
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/RemoteAgent/TableRefreshComplete?id=" & agent.SiteID, Nothing, agent.Checksum()).StatusCode)
        ' Api.Exec returns the bit column as a Boolean, so it is compared to False directly rather
        ' than to 0.
        Assert.Equal(False, Api.Exec("SELECT RefreshTables FROM [SiteLocations] WHERE SiteID = @s", "@s", agent.SiteID))
        ' Polled again through GetData, the reply now carries RefreshTables false, so the agent
        ' would not refresh its tables a second time.
        Assert.False(CBool(agent.GetData("AgentPoll").Single()("RefreshTables")))
    End Sub

    ''' <summary>
    ''' Checks what reference data reaches the agent: only its own managed hosts, and the shared
    ''' script tables decrypted. Commands, conditions, account types, host types and operating
    ''' systems are filtered by the rules asserted below.
    ''' </summary>
    <Fact>
    Public Sub ReferenceData_HostsOfTheSiteAndTheSharedTablesDecryptedForTheAgent()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim u = Unique()
        For Each name In {"web" & u, "db" & u}
            Api.Exec("INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, RemoteConnectionType, RemoteConnectionPortNumber, Tag, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', 'Windows Server 2016', 'RDP', 3389, 'tag', @s, 0, 0)", "@n", name, "@s", agent.SiteID)
        Next
        ' An Unmanaged host of the same site, which must be left out of the Hosts reply.
        Api.Exec("INSERT INTO [Hosts] (HostName, HostType, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', @s, 0, 1)", "@n", "unmanaged" & u, "@s", agent.SiteID)
        ' A host of the second site, which must also be left out. This shows the Hosts reply is
        ' limited to the caller's SiteID.
        Api.Exec("INSERT INTO [Hosts] (HostName, HostType, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', @s, 0, 0)", "@n", "other" & u, "@s", other.SiteID)
        Dim hosts = agent.GetData("Hosts")
        ' Exactly two names are expected, with "db…" first, even though "web…" was inserted first.
        ' The unique suffix keeps rows of other tests out only because they belong to other sites.
        Assert.Equal({"db" & u, "web" & u}, Column(hosts, "HostName"))
        ' hosts(0) is the "db…" host. Its port is read through CStr, so a number or text in the
        ' JSON both compare as "3389".
        Assert.Equal("3389", CStr(hosts(0)("RemoteConnectionPortNumber")))

        ' Scripts are stored under the server key and reach the agent in plain text inside the reply.
        Dim scriptIDs As New List(Of Integer)
        ' Collects the identities in insertion order: Scripts1, Scripts2, ValidationScripts1,
        ' ValidationScripts2. scriptIDs(0) is Scripts1 and scriptIDs(1) is Scripts2, the two
        ' scripts the commands and conditions below are attached to.
        For Each table In {"Scripts", "ValidationScripts"}
            For i = 1 To 2
                scriptIDs.Add(CInt(Api.Exec("INSERT INTO [" & table & "] (ScriptName, Script, Inbuilt) VALUES (@n, @s, 0); SELECT SCOPE_IDENTITY()",
                                            "@n", table & i & u, "@s", Passwordstate.Crypto.AES_Encrypt("Write-Output " & table & i & u))))
            Next
        Next
        ' DiscoveryScripts rows are inserted without an Inbuilt column and without keeping their
        ' IDs, since nothing else refers to them.
        For i = 1 To 2
            Api.Exec("INSERT INTO [DiscoveryScripts] (ScriptName, Script) VALUES (@n, @s)", "@n", "DiscoveryScripts" & i & u, "@s", Passwordstate.Crypto.AES_Encrypt("Write-Output DiscoveryScripts" & i & u))
        Next
        For Each table In {"Scripts", "ValidationScripts", "DiscoveryScripts"}
            ' These tables are shared by every site, so the reply also holds other tests' scripts.
            ' Only the names ending in this run's suffix are kept.
            Dim mine = agent.GetData(table).Where(Function(s) CStr(s("ScriptName")).EndsWith(u)).ToList()
            Assert.Equal({table & "1" & u, table & "2" & u}, mine.Select(Function(s) CStr(s("ScriptName"))))
            ' The script text was stored encrypted under the server key. The agent must see it as
            ' plain "Write-Output …" once its reply is decrypted.
            Assert.Equal({"Write-Output " & table & "1" & u, "Write-Output " & table & "2" & u}, mine.Select(Function(s) CStr(s("Script"))))
        Next

        ' Commands and conditions belong to a script; the agent gets them all.
        Api.Exec("INSERT INTO [ScriptCommands] (ScriptID, Command, WaitForOutput, Comment, OrderIndex) VALUES (@s, 'show users', 1, @c, 1)", "@s", scriptIDs(0), "@c", "first" & u)
        Api.Exec("INSERT INTO [ScriptCommands] (ScriptID, Command, WaitForOutput, Comment, OrderIndex) VALUES (@s, 'set password', 0, @c, 2)", "@s", scriptIDs(0), "@c", "second" & u)
        ' The reply holds every script's commands, so it is narrowed to Scripts1. The expected
        ' order, "show users" then "set password", follows both insertion order and OrderIndex 1
        ' and 2.
        Dim commands = agent.GetData("ScriptCommands").Where(Function(c) CInt(c("ScriptID")) = scriptIDs(0)).ToList()
        Assert.Equal({"show users", "set password"}, commands.Select(Function(c) CStr(c("Command"))))
        ' WaitForOutput comes back as the texts "True" and "False" for the bits 1 and 0.
        Assert.Equal({"True", "False"}, commands.Select(Function(c) CStr(c("WaitForOutput"))))
        Api.Exec("INSERT INTO [ScriptConditions] (ScriptID, ResultsMatch, ResultsType) VALUES (@s, 'Success', 'Success')", "@s", scriptIDs(1))
        Api.Exec("INSERT INTO [ScriptConditions] (ScriptID, ResultsMatch, ResultsType) VALUES (@s, 'denied', 'Failure')", "@s", scriptIDs(1))
        ' Both conditions of Scripts2 are expected in insertion order, Success before Failure.
        Assert.Equal({"Success", "Failure"}, agent.GetData("ScriptConditions").Where(Function(c) CInt(c("ScriptID")) = scriptIDs(1)).Select(Function(c) CStr(c("ResultsType"))))

        ' Only managed account types, inbuilt host types and inbuilt operating systems are sent.
        Dim accountTypes = {CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Managed" & u)),
                            CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Managed2" & u))}
        ' An account type with Managed 0, which must not be sent.
        Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 0)", "@n", "Unmanaged" & u)
        Dim sentTypes = agent.GetData("AccountTypes").Where(Function(t) CStr(t("AccountType")).EndsWith(u)).ToList()
        Assert.Equal({"Managed" & u, "Managed2" & u}, sentTypes.Select(Function(t) CStr(t("AccountType"))))
        ' The identities returned by the two INSERTs must match the AccountTypeID values sent, in
        ' the same order. The agent gets the real keys, not just the names.
        Assert.Equal(accountTypes.Select(Function(i) CStr(i)), sentTypes.Select(Function(t) CStr(t("AccountTypeID"))))
        Dim hostType = CInt(Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Type" & u))
        Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 1)", "@n", "Type2" & u)
        ' A host type with Inbuilt 0, which must be filtered out of the reply.
        Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 0)", "@n", "Custom" & u)
        Assert.Equal({"Type" & u, "Type2" & u}, agent.GetData("HostTypes").Select(Function(t) CStr(t("HostType"))).Where(Function(n) n.EndsWith(u)))
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, ADAttribute, Inbuilt) VALUES (@n, @t, 'operatingSystem', 1)", "@n", "OS" & u, "@t", hostType)
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, ADAttribute, Inbuilt) VALUES (@n, @t, '', 1)", "@n", "OS2" & u, "@t", hostType)
        ' An operating system with Inbuilt 0 and no ADAttribute. It belongs to the same host type
        ' but must not be sent.
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, Inbuilt) VALUES (@n, @t, 0)", "@n", "CustomOS" & u, "@t", hostType)
        ' Narrowing by the new HostTypeID keeps only this run's operating systems out of the
        ' shared table.
        Dim systems = agent.GetData("OperatingSystems").Where(Function(o) CInt(o("HostTypeID")) = hostType).ToList()
        Assert.Equal({"OS" & u, "OS2" & u}, systems.Select(Function(o) CStr(o("OperatingSystem"))))
        ' The first row is "OS…", whose ADAttribute was 'operatingSystem'. The column is passed
        ' through unchanged.
        Assert.Equal("operatingSystem", CStr(systems(0)("ADAttribute")))
    End Sub

    ''' <summary>
    ''' Checks that recordings marked for deletion are sent to their own site only once, and that
    ''' DiscoveryOUs are limited to the caller's site's jobs.
    ''' </summary>
    <Fact>
    Public Sub RecordedSessionsAndDiscoveryOUs_OfTheSiteOnly()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim u = Unique()
        For Each name In {"a" & u & ".mp4", "b" & u & ".mp4"}
            Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 1)", "@f", name, "@s", agent.SiteID)
        Next
        ' A recording of this site not marked for deletion. It must be neither sent nor removed.
        Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 0)", "@f", "kept" & u & ".mp4", "@s", agent.SiteID)
        ' Marked for deletion, but on the other site. It must stay, since only the caller's site's
        ' recordings are handed out and removed.
        Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 1)", "@f", "other" & u & ".mp4", "@s", other.SiteID)
        ' The sessions marked for deletion are sent once, then removed.
        Assert.Equal({"a" & u & ".mp4", "b" & u & ".mp4"}, Column(agent.GetData("RecordedSessions"), "FileName").OrderBy(Function(f) f))
        ' After one call only the unmarked recording and the other site's recording remain. The
        ' two sent rows are gone from the table.
        Assert.Equal({"kept" & u & ".mp4", "other" & u & ".mp4"}, Api.Query("SELECT FileName FROM [SessionRecordings] WHERE FileName LIKE @f ORDER BY FileName", "@f", "%" & u & "%").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' A second call finds nothing, because the sent rows were removed.
        Assert.Empty(agent.GetData("RecordedSessions"))

        ' Bare jobs with only name, type and site are enough here. Their OUs are listed whatever
        ' the job's other settings.
        Dim job = CInt(Api.Exec("INSERT INTO [DiscoveryJobs] (JobName, JobType, SiteID) VALUES (@n, 'Hosts', @s); SELECT SCOPE_IDENTITY()", "@n", "OUs " & u, "@s", agent.SiteID))
        Dim otherJob = CInt(Api.Exec("INSERT INTO [DiscoveryJobs] (JobName, JobType, SiteID) VALUES (@n, 'Hosts', @s); SELECT SCOPE_IDENTITY()", "@n", "OUs " & u, "@s", other.SiteID))
        ' DiscoveryJobID is passed as text here.
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Servers,DC=corp', 1)", "@j", CStr(job))
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Desktops,DC=corp', 0)", "@j", CStr(job))
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Other,DC=corp', 0)", "@j", CStr(otherJob))
        Dim ous = agent.GetData("DiscoveryOUs")
        ' Only this site's job's two OUs come back, in insertion order. The other site's
        ' "OU=Other" is left out.
        Assert.Equal({"OU=Servers,DC=corp", "OU=Desktops,DC=corp"}, Column(ous, "ADOU"))
        Assert.Equal({True, False}, ous.Select(Function(o) CBool(o("RecurseChildOUs"))))
        ' Compared as text, so the JSON value matches whether it is a number or a string.
        Assert.All(ous, Sub(o) Assert.Equal(CStr(job), CStr(o("DiscoveryJobID"))))
    End Sub

    ''' <summary>
    ''' Each of the three agent calls is refused for a checksum encrypted with another key, a
    ''' checksum naming another SiteID, a missing header, and an unknown SiteID. A site whose
    ''' allowed ranges exclude the caller is refused before the checksum is checked.
    ''' </summary>
    <Fact>
    Public Sub AgentCalls_RefuseAWrongChecksumAnUnknownSiteAndAnAddressOutsideTheSitesRanges()
        Dim agent As New Agent()
        Dim other As New Agent()
        ' Two reference or job reads and one result post. The method and path are split from each
        ' entry below.
        Dim calls = {"GET api/RemoteAgent/Hosts", "GET api/RemoteAgentDiscovery/DiscoveryJobs", "POST api/RemoteAgentDiscovery/hostdiscovery"}
        For Each c In calls
            Dim method = c.Split(" "c)(0), url = c.Split(" "c)(1)
            ' A minimal results body, so the POST route accepts the request shape and the refusal
            ' comes from the checksum checks alone.
            Dim body = If(method = "POST", "{""DiscoveryJobID"":""1"",""ElapsedTime"":"""",""EncryptedData"":""""}", Nothing)
            ' A checksum made with another site's key, or for another SiteID, does not decrypt to this SiteID.
            Dim wrongKey = Api.Send(method, url & "?id=" & agent.SiteID, body, other.Checksum(CStr(agent.SiteID)))
            Assert.Equal(HttpStatusCode.Unauthorized, wrongKey.StatusCode)
            Assert.Contains("Checksum did not match", Api.Body(wrongKey))
            ' This site's key with the other SiteID inside. The checksum decrypts but names
            ' another site, and is refused the same way.
            Assert.Equal(HttpStatusCode.Unauthorized, Api.Send(method, url & "?id=" & agent.SiteID, body, agent.Checksum(CStr(other.SiteID))).StatusCode)
            Dim noHeader = Api.Send(method, url & "?id=" & agent.SiteID, body)
            Assert.Equal(HttpStatusCode.Unauthorized, noHeader.StatusCode)
            Assert.Contains("No APIChecksum Header", Api.Body(noHeader))
            ' An unknown SiteID has no key: decrypting the checksum fails, and the refusal that reports it
            ' (a reason phrase with the exception's two-line message) ends as a server error.
            Dim unknown = Api.Send(method, url & "?id=99999999", body, agent.Checksum("99999999"))
            Assert.Equal(HttpStatusCode.InternalServerError, unknown.StatusCode)
            ' The error body must not echo the requested SiteID.
            Assert.DoesNotContain("99999999", Api.Body(unknown))
        Next
        ' Three calls times two checksum mismatches each gives six audited failures. At least six
        ' are required because the Auditing table also holds rows from earlier runs.
        Assert.True(CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE '%Checksum did not match%'")) >= 6)

        ' A site whose allowed ranges leave out the caller is forbidden before the checksum is looked at.
        Dim fenced As New Agent("10.1.1.1-10.1.1.9")
        Dim r = Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & fenced.SiteID, Nothing, fenced.Checksum())
        Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
        Dim allowed As New Agent("127.0.0.1")
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & allowed.SiteID, Nothing, allowed.Checksum()).StatusCode)
    End Sub

    <Fact>
    Public Sub DiscoveryJobs_HandsOutTheSitesDueJobsWithTheirSecretsAndMarksThemInProgress()
        Dim agent As New Agent()
        Dim u = Unique()
        Dim list = NewList(agent, "Accounts " & u)
        Dim domain = Insert("ADDomains", New Dictionary(Of String, Object) From {{"ADDomainNetBIOS", "CORP" & u}, {"FQDN", "corp" & u & ".local"}, {"LDAP", False}})
        Dim hostsJob = NewJob(agent, "hosts" & u, "Hosts")
        ' RunNow False but NextAgentSchedule an hour ago: due by schedule rather than by RunNow.
        ' The initial password is stored under the server key and must reach the agent in plain
        ' text.
        Dim accountsJob = NewJob(agent, "accounts" & u, "Accounts", New Dictionary(Of String, Object) From {{"RunNow", False}, {"NextAgentSchedule", DateTime.Now.AddHours(-1)}, {"PasswordListID", list}, {"ADDomainID", domain},
                                                                                                          {"InitialPassword", Passwordstate.Crypto.AES_Encrypt("Initial!" & u)}})
        ' Not due, disabled, or with a list that has password resets off: not handed out.
        NewJob(agent, "later" & u, "Hosts", New Dictionary(Of String, Object) From {{"RunNow", False}, {"NextAgentSchedule", DateTime.Now.AddHours(1)}})
        NewJob(agent, "disabled" & u, "Hosts", New Dictionary(Of String, Object) From {{"Enabled", False}})
        ' An Accounts job whose list has PasswordResetEnabled False is held back even though
        ' RunNow is True.
        NewJob(agent, "noreset" & u, "Accounts", New Dictionary(Of String, Object) From {{"PasswordListID", NewList(agent, "No resets " & u, False)}})

        Dim r = Api.Send("GET", "api/RemoteAgentDiscovery/DiscoveryJobs?id=" & agent.SiteID, Nothing, agent.Checksum())
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        ' Sorted by identity, so the Hosts job (inserted first) comes before the Accounts job.
        Dim jobs = JArray.Parse(agent.Decrypt(r)).OrderBy(Function(j) CInt(j("DiscoveryJobID"))).ToList()
        Assert.Equal({"hosts" & u, "accounts" & u}, jobs.Select(Function(j) CStr(j("JobName"))))
        Assert.Equal("priv-hosts" & u, CStr(jobs(0)("PrivilegedAccountUserName")))
        Assert.Equal("Priv!hosts" & u, CStr(jobs(0)("PrivilegedAccountPassword")))
        ' A job without a password list gets an empty string for PasswordList.
        Assert.Equal("", CStr(jobs(0)("PasswordList")))
        Assert.Equal("Initial!" & u, CStr(jobs(1)("InitialPassword")))
        Assert.Equal("Accounts " & u, CStr(jobs(1)("PasswordList")))
        Assert.Equal("corp" & u & ".local", CStr(jobs(1)("FQDN")))
        Assert.Equal("CORP" & u, CStr(jobs(1)("ADDomainNetBIOS")))

        ' The LIKE '%'+suffix pattern matches all five jobs of this run, so the loop checks the
        ' three held back as well as the two handed out.
        Dim states = Api.Query("SELECT DiscoveryJobID, InProgress, RunNow FROM [DiscoveryJobs] WHERE JobName LIKE @n ORDER BY DiscoveryJobID", "@n", "%" & u)
        For Each row As DataRow In states.Rows
            ' Only the two handed-out jobs must be InProgress. RunNow is checked only for them,
            ' since handing out clears it.
            Dim handedOut = CInt(row("DiscoveryJobID")) = hostsJob OrElse CInt(row("DiscoveryJobID")) = accountsJob
            Assert.Equal(handedOut, CBool(row("InProgress")))
            If handedOut Then Assert.Equal(False, row("RunNow"))
        Next
        ' Handing out any job also sets the site's DiscoveryInProgress flag. AssertJobFinished
        ' later expects it cleared.
        Assert.Equal(True, Api.Exec("SELECT DiscoveryInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", agent.SiteID))
        ' A job in progress is not handed out again by the next poll.
        Assert.Empty(JArray.Parse(agent.Decrypt(Api.Send("GET", "api/RemoteAgentDiscovery/DiscoveryJobs?id=" & agent.SiteID, Nothing, agent.Checksum()))))
    End Sub

    <Fact>
    Public Sub HostDiscovery_AddsNewHostsSetsMissingOnesUnmanagedAndQueuesTheResultsMail()
        Dim agent As New Agent()
        Dim u = Unique()
        ' HostNotFound 1 is the option under which a missing host is set unmanaged, as the next
        ' test's value 2 deletes it. PopulateTagWithOU makes the reported Tag values be stored.
        Dim job = NewJob(agent, "hostjob" & u, "Hosts", New Dictionary(Of String, Object) From {{"HostNotFound", 1}, {"PopulateTagWithOU", True}})
        ' Belongs to the job but is left out of the posted results, so it is the host to be set
        ' unmanaged.
        Dim gone = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "gone" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"DiscoveryJobID", job}, {"Folder", False}, {"Unmanaged", False}})
        ' Reported again with Tag "OU=New". Its stored "OU=Old" must be replaced, and it is
        ' neither added nor given a history row.
        Dim kept = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "kept" & u}, {"HostType", "Windows"}, {"Tag", "OU=Old"}, {"SiteID", agent.SiteID}, {"DiscoveryJobID", job}, {"Folder", False}, {"Unmanaged", False}})
        Dim userID = "mail" & u
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, Enabled) VALUES (@u, 'Ada', 'Agent', @e, 1)", "@u", userID, "@e", userID & "@example.com")
        ' The ACL row ties this user to the job, which makes the user the recipient of the queued
        ' results mail.
        Api.Exec("INSERT INTO [DiscoveryJobsACL] (DiscoveryJobID, UserID, SecurityGroupID) VALUES (@j, @u, 0)", "@j", job, "@u", userID)

        ' The mail is queued when a mail server is set (re-read on each call) and the template is enabled.
        Dim mailServer = Api.Exec("SELECT MailServer FROM [SystemSettings]")
        Api.Exec("UPDATE [SystemSettings] SET MailServer = 'mail.example'")
        ' An enabled template of the "Discovery Job Results" category. Its body
        ' "[AdditionalBodyText]" makes the outcome list the whole body.
        Dim template = Insert("EmailTemplates", New Dictionary(Of String, Object) From {{"Category", "Discovery Job Results"}, {"EmailSubject", "Discovery"}, {"EmailBody", "[AdditionalBodyText]"}, {"Enabled", True}})
        Try
            ' The first name contains a space. The stored host is named "new1…" while its history
            ' row keeps "new 1…", as the assertions below show.
            Dim r = agent.PostResults("hostdiscovery", job, {
                New With {.HostName = "new 1" & u, .OperatingSystem = "Windows Server 2016", .Tag = "OU=Servers", .HostType = "Windows"},
                New With {.HostName = "new2" & u, .OperatingSystem = "Ubuntu", .Tag = "OU=Linux", .HostType = "Linux"},
                New With {.HostName = "kept" & u, .OperatingSystem = "Windows Server 2016", .Tag = "OU=New", .HostType = "Windows"}})
            Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Finally
            ' Cleanup runs even if the call fails. The template and the mail server must not
            ' remain for later tests.
            Api.Exec("DELETE FROM [EmailTemplates] WHERE EmailTemplateID = @t", "@t", template)
            Api.Exec("UPDATE [SystemSettings] SET MailServer = @m", "@m", mailServer)
        End Try

        ' LIKE 'new%' plus this job's ID and site keeps only the two hosts the results added.
        Dim added = Api.Query("SELECT HostName, HostType, OperatingSystem, Tag, RemoteConnectionType, RemoteConnectionPortNumber, VirtualMachine FROM [Hosts] WHERE SiteID = @s AND DiscoveryJobID = @j AND HostName LIKE 'new%' ORDER BY HostName", "@s", agent.SiteID, "@j", job)
        Assert.Equal({"new1" & u, "new2" & u}, added.Rows.Cast(Of DataRow).Select(Function(h) CStr(h("HostName"))))
        Assert.Equal({"OU=Servers", "OU=Linux"}, added.Rows.Cast(Of DataRow).Select(Function(h) CStr(h("Tag"))))
        ' Rows(0) is "new1…". Port 3389 is the job's default RemoteConnectionPortNumber, given to
        ' hosts the results add.
        Assert.Equal(3389, CInt(added.Rows(0)("RemoteConnectionPortNumber")))
        ' Expected VirtualMachine per added host in name order: True for "new1…" and False for
        ' "new2…".
        Assert.Equal({True, False}, added.Rows.Cast(Of DataRow).Select(Function(h) CBool(h("VirtualMachine"))))
        Assert.Equal(True, Api.Exec("SELECT Unmanaged FROM [Hosts] WHERE HostID = @h", "@h", gone))
        Assert.Equal("OU=New", Api.Exec("SELECT Tag FROM [Hosts] WHERE HostID = @h", "@h", kept))

        ' Ordered by HostName: "gone…" set unmanaged, then the two additions. Only three rows are
        ' expected, so the updated "kept…" host records nothing.
        Assert.Equal({"gone" & u & ":Host Set to Unmanaged", "new 1" & u & ":Host Added", "new2" & u & ":Host Added"}, History(job).Rows.Cast(Of DataRow).Select(Function(h) h("HostName") & ":" & h("Results")))
        AssertJobFinished(agent, job)
        ' Exactly one completion audit quotes this job's name, so one post completes the job once.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Discovery Job Completed' AND Description LIKE @d", "@d", "%'hostjob" & u & "'%")))

        ' The results go to the job's recipients as a queued mail listing each outcome.
        Dim mail = Api.Query("SELECT * FROM [QueuedEmail] WHERE ToUserID = @u", "@u", userID)
        ' One mail for the ACL user, not one per host outcome.
        Assert.Equal(1, mail.Rows.Count)
        Assert.Equal("Discovery Job Results", mail.Rows(0)("Category"))
        Assert.Equal(userID & "@example.com", mail.Rows(0)("ToEmailAddress"))
        Dim body = CStr(mail.Rows(0)("AdditionalBodyText"))
        ' The body names the job and lists the outcomes, including the unmanaged host and an added
        ' host.
        Assert.Contains("hostjob" & u, body)
        Assert.Contains("Host Set to Unmanaged", body)
        Assert.Contains("new2" & u, body)
    End Sub

    <Fact>
    Public Sub AccountDiscovery_AddsNewLocalAccountsToTheJobsListAndReportsExistingAndFailedOnes()
        Dim agent As New Agent()
        Dim u = Unique()
        Dim list = NewList(agent, "Local " & u)
        ' ScriptID 4 and ValidationScriptID 3 are only values to be copied onto every new account.
        ' The initial password "Init!"+suffix is stored under the server key.
        Dim job = NewJob(agent, "acctjob" & u, "Accounts", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"PasswordResetEnabled", True}, {"ReportAllActivities", True},
                                                                                                  {"InitialPassword", Passwordstate.Crypto.AES_Encrypt("Init!" & u)}, {"ScriptID", 4}, {"ValidationScriptID", 3}})
        Dim web = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "web" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"Folder", False}})
        Dim db = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "db" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"Folder", False}})
        ' "admin" already exists on the web host in this list, so the first posted row must be
        ' reported as existing and not added again.
        Dim existing = Insert("Passwords", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"Title", "admin"}, {"UserName", "admin"}, {"HostID", web}, {"AccountTypeID", 7}})

        ' Four rows: existing admin on web, new svc on web, admin on db (same user name on another
        ' host, so new), and a failure with only a host name and result text.
        Dim r = agent.PostResults("accountdiscovery", job, {
            New With {.HostID = CStr(web), .HostName = "web" & u, .OperatingSystem = "Windows Server 2016", .UserName = "admin", .NewTitle = "web admin", .AccountTypeID = "7", .NewDescription = "", .Results = "Account found"},
            New With {.HostID = CStr(web), .HostName = "web" & u, .OperatingSystem = "Windows Server 2016", .UserName = "svc" & u, .NewTitle = "web svc", .AccountTypeID = "7", .NewDescription = "service", .Results = "New account"},
            New With {.HostID = CStr(db), .HostName = "db" & u, .OperatingSystem = "Windows Server 2016", .UserName = "admin", .NewTitle = "db admin", .AccountTypeID = "7", .NewDescription = "", .Results = "New account"},
            New With {.HostID = "", .HostName = "down" & u, .OperatingSystem = "", .UserName = "", .NewTitle = "", .AccountTypeID = "", .NewDescription = "", .Results = "Failure: host unreachable"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)

        ' Excludes the pre-existing account, so only the accounts the results added remain. They
        ' are sorted by Title: "db admin", "web svc".
        Dim added = Api.Query("SELECT * FROM [Passwords] WHERE PasswordListID = @l AND PasswordID <> @p ORDER BY Title", "@l", list, "@p", existing)
        Assert.Equal({"db admin", "web svc"}, added.Rows.Cast(Of DataRow).Select(Function(p) CStr(p("Title"))))
        Assert.Equal({db, web}, added.Rows.Cast(Of DataRow).Select(Function(p) CInt(p("HostID"))))
        For Each p As DataRow In added.Rows
            Assert.Equal(True, p("AddedFromDiscovery"))
            Assert.Equal(True, p("PasswordResetEnabled"))
            Assert.Equal(4, CInt(p("ScriptID")))
            Assert.Equal(3, CInt(p("ValidationScriptID")))
            ' The stored password decrypts to the new PasswordID, "¿", and the job's initial
            ' password. For PasswordID 42 it would be "42¿Init!"+suffix.
            Assert.Equal(p("PasswordID") & "¿Init!" & u, Passwordstate.Crypto.AES_Decrypt(CType(p("Password"), Byte())))
            ' Each new account starts with exactly one history entry.
            Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordHistory] WHERE PasswordID = @p", "@p", p("PasswordID"))))
        Next
        ' The list adds 90 days. A window of 89 to 91 days absorbs the time between the insert and
        ' this check.
        Assert.InRange(CDate(added.Rows(0)("ExpiryDate")), DateTime.Now.AddDays(89), DateTime.Now.AddDays(91))

        Dim results = History(job).Rows.Cast(Of DataRow).Select(Function(h) h("HostName") & ":" & h("UserName") & ":" & h("Results")).ToList()
        ' One history row per posted row: two additions, the existing account and the failure.
        Assert.Equal(4, results.Count)
        Assert.Contains("db" & u & ":admin:New account", results)
        Assert.Contains("web" & u & ":svc" & u & ":New account", results)
        ' The failure row has no user name, so its composed text has an empty middle part
        ' ("down…::Failure…").
        Assert.Contains("down" & u & "::Failure: host unreachable", results)
        ' Only the start of the existing-account message is fixed. The rest must name the list
        ' "Local "+suffix.
        Assert.Contains(results, Function(h) h.StartsWith("web" & u & ":admin:The account 'admin' for Host 'web" & u & "' already exists") AndAlso h.Contains("Local " & u))
        AssertJobFinished(agent, job)
    End Sub

    <Fact>
    Public Sub ADAccountDiscovery_AddsNewDomainAccountsOnceForTheDomain()
        Dim agent As New Agent()
        Dim u = Unique()
        Dim list = NewList(agent, "Domain " & u)
        Dim domain = Insert("ADDomains", New Dictionary(Of String, Object) From {{"ADDomainNetBIOS", "CORP" & u}, {"FQDN", "corp" & u & ".local"}, {"LDAP", False}})
        Dim job = NewJob(agent, "adjob" & u, "Active Directory Accounts", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"ADDomainID", domain}, {"PasswordResetEnabled", True},
                                                                                                                  {"InitialPassword", Passwordstate.Crypto.AES_Encrypt("Dom!" & u)}})
        ' Domain accounts carry no host data, so HostID, HostName and OperatingSystem are empty.
        Dim rows = {New With {.HostID = "", .HostName = "", .OperatingSystem = "", .UserName = "alice" & u, .NewTitle = "Alice", .AccountTypeID = "9", .NewDescription = "", .Results = "New account"},
                    New With {.HostID = "", .HostName = "", .OperatingSystem = "", .UserName = "bob" & u, .NewTitle = "Bob", .AccountTypeID = "9", .NewDescription = "", .Results = "New account"}}
        Assert.Equal(HttpStatusCode.OK, agent.PostResults("adaccountdiscovery", job, rows).StatusCode)
        ' Reported again, the accounts already exist in the domain and are not added twice.
        Assert.Equal(HttpStatusCode.OK, agent.PostResults("adaccountdiscovery", job, rows).StatusCode)

        ' Every account of the list is read. Exactly two rows are expected after the two posts.
        Dim added = Api.Query("SELECT * FROM [Passwords] WHERE PasswordListID = @l ORDER BY UserName", "@l", list)
        Assert.Equal({"alice" & u, "bob" & u}, added.Rows.Cast(Of DataRow).Select(Function(p) CStr(p("UserName"))))
        For Each p As DataRow In added.Rows
            Assert.Equal(domain, CInt(p("ADDomainID")))
            ' Accounts added for the domain are tied to the job's ADDomainID and get HostID 0.
            Assert.Equal(0, CInt(p("HostID")))
            ' Same stored form as local accounts: PasswordID, "¿", then the job's initial
            ' password.
            Assert.Equal(p("PasswordID") & "¿Dom!" & u, Passwordstate.Crypto.AES_Decrypt(CType(p("Password"), Byte())))
        Next
        ' Only the first post's two "New account" rows exist, so the repeated post recorded no
        ' history for these accounts.
        Assert.Equal({"alice" & u & ":New account", "bob" & u & ":New account"}, History(job).Rows.Cast(Of DataRow).Select(Function(h) h("UserName") & ":" & h("Results")))
        AssertJobFinished(agent, job)
    End Sub

    <Fact>
    Public Sub DependencyDiscovery_LinksDependenciesToKnownAndNewAccountsWithTheJobsResetScripts()
        Dim agent As New Agent()
        Dim u = Unique()
        Dim list = NewList(agent, "Services " & u)
        ' Two scripts whose identities the job assigns to Windows services and IIS application
        ' pools. The reset tasks must carry the one matching their dependency type.
        Dim serviceScript = Insert("Scripts", New Dictionary(Of String, Object) From {{"ScriptName", "Service " & u}, {"Script", Passwordstate.Crypto.AES_Encrypt("Set-Service")}, {"Inbuilt", False}})
        Dim poolScript = Insert("Scripts", New Dictionary(Of String, Object) From {{"ScriptName", "Pool " & u}, {"Script", Passwordstate.Crypto.AES_Encrypt("Set-Pool")}, {"Inbuilt", False}})
        Dim job = NewJob(agent, "depjob" & u, "Dependencies", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"PasswordResetEnabled", True}, {"InitialPassword", Passwordstate.Crypto.AES_Encrypt("Dep!" & u)},
                                                                                                    {"WindowsServicesScriptID", serviceScript}, {"IISAppPoolsScriptID", poolScript}})
        Dim host = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "app" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"Folder", False}})
        ' "svc"+suffix is already stored on the host in the job's list, so the Windows Service row
        ' should reuse this password.
        Dim known = Insert("Passwords", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"Title", "svc"}, {"UserName", "svc" & u}, {"HostID", host}})

        ' Three rows: a service run by the known account, an application pool run by a new
        ' account, and a host that reports no dependencies.
        Dim r = agent.PostResults("dependencydiscovery", job, {
            New With {.HostID = CStr(host), .HostName = "app" & u, .OperatingSystem = "Windows Server 2016", .UserName = "svc" & u, .NewTitle = "", .NewDescription = "", .AccountType = "Windows", .AccountTypeID = "7", .ValidationScriptID = "0",
                      .DependencyType = "Windows Service", .DependencyName = "Spooler" & u, .Results = "Found"},
            New With {.HostID = CStr(host), .HostName = "app" & u, .OperatingSystem = "Windows Server 2016", .UserName = "pool" & u, .NewTitle = "app pool", .NewDescription = "", .AccountType = "Windows", .AccountTypeID = "7", .ValidationScriptID = "0",
                      .DependencyType = "IIS Application Pool", .DependencyName = "Pool" & u, .Results = "Found"},
            New With {.HostID = "", .HostName = "empty" & u, .OperatingSystem = "", .UserName = "", .NewTitle = "", .NewDescription = "", .AccountType = "", .AccountTypeID = "", .ValidationScriptID = "",
                      .DependencyType = "", .DependencyName = "", .Results = "Failure: No Dependencies found on Host"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)

        ' The pool's account did not exist, so discovery added it on the same host and marked it
        ' as added from discovery.
        Dim newPassword = Api.Query("SELECT * FROM [Passwords] WHERE PasswordListID = @l AND UserName = @n", "@l", list, "@n", "pool" & u).Rows(0)
        Assert.Equal(host, CInt(newPassword("HostID")))
        Assert.Equal(True, newPassword("AddedFromDiscovery"))
        Dim tasks = Api.Query("SELECT DependencyType, DependencyName, PasswordID, ScriptID FROM [ResetTasks] WHERE HostID = @h ORDER BY DependencyName", "@h", host)
        ' Sorted by DependencyName, "Pool…" comes before "Spooler…". The pool task points at the
        ' new password and the pool script, and the service task at the known password and the
        ' service script.
        Assert.Equal({"IIS Application Pool:Pool" & u & ":" & CInt(newPassword("PasswordID")) & ":" & poolScript, "Windows Service:Spooler" & u & ":" & known & ":" & serviceScript},
                     tasks.Rows.Cast(Of DataRow).Select(Function(t) t("DependencyType") & ":" & t("DependencyName") & ":" & CInt(t("PasswordID")) & ":" & CInt(t("ScriptID"))))
        ' One audit per reset task added, two in all. HostID is matched as text here.
        Assert.Equal(2, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Password Reset Task Added' AND HostID = @h", "@h", CStr(host))))

        Dim results = History(job).Rows.Cast(Of DataRow).Select(Function(h) h("HostName") & ":" & h("DependencyName") & ":" & h("Results")).ToList()
        Assert.Equal(3, results.Count)
        Assert.Contains("empty" & u & "::Failure: No Dependencies found on Host", results)
        ' The known-account dependency reports that the password is already stored. Only the
        ' message's start is fixed.
        Assert.Contains(results, Function(h) h.StartsWith("app" & u & ":Spooler" & u & ":New Dependency has been found which is using a Password already stored"))
        Assert.Contains(results, Function(h) h.StartsWith("app" & u & ":Pool" & u & ":New Dependency And domain account found"))
        AssertJobFinished(agent, job)

        ' Reported again, the dependency is known and nothing is added.
        Assert.Equal(HttpStatusCode.OK, agent.PostResults("dependencydiscovery", job, {
            New With {.HostID = CStr(host), .HostName = "app" & u, .OperatingSystem = "", .UserName = "svc" & u, .NewTitle = "", .NewDescription = "", .AccountType = "Windows", .AccountTypeID = "7", .ValidationScriptID = "0",
                      .DependencyType = "Windows Service", .DependencyName = "Spooler" & u, .Results = "Found"}}).StatusCode)
        ' After the repeat post the host still has two reset tasks.
        Assert.Equal(2, CInt(Api.Exec("SELECT COUNT(*) FROM [ResetTasks] WHERE HostID = @h", "@h", host)))
    End Sub

    <Fact>
    Public Sub DiscoveryResults_ForAnotherSitesJobAreNotFound()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim u = Unique()
        ' The job belongs to the second site and has a password list so every job type has what it
        ' needs. The first agent then posts for it with its own valid checksum.
        Dim job = NewJob(other, "foreign" & u, "Accounts", New Dictionary(Of String, Object) From {{"PasswordListID", NewList(other, "Foreign " & u)}})
        For Each action In {"hostdiscovery", "accountdiscovery", "dependencydiscovery"}
            ' An empty results array, so the 404 comes from the job's ownership and not from any
            ' row.
            Assert.Equal(HttpStatusCode.NotFound, agent.PostResults(action, job, New Object() {}).StatusCode)
        Next
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [DiscoveryJobHistory] WHERE DiscoveryJobID = @j", "@j", job)))
        ' RunNow is still the default True, showing the refused posts did not mark the job as run.
        Assert.Equal(True, Api.Exec("SELECT RunNow FROM [DiscoveryJobs] WHERE DiscoveryJobID = @j", "@j", job))
    End Sub

    <Fact>
    Public Sub HostDiscovery_DeletesMissingHostsNothingUsesPlacesNewOnesInFoldersAndOnlyRecordsInSimulation()
        Dim agent As New Agent()
        Dim u = Unique()
        ' HostNotFound 2, the option that deletes missing hosts.
        Dim job = NewJob(agent, "delete" & u, "Hosts", New Dictionary(Of String, Object) From {{"HostNotFound", 2}})
        Dim unused = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "unused" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"DiscoveryJobID", job}, {"Folder", False}, {"Unmanaged", False}})
        Dim used = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "used" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"DiscoveryJobID", job}, {"Folder", False}, {"Unmanaged", False}})
        ' A password on the "used" host keeps that host. It is neither deleted nor set unmanaged,
        ' and it gets no history row.
        Insert("Passwords", New Dictionary(Of String, Object) From {{"PasswordListID", 0}, {"Title", "on used"}, {"HostID", used}})
        ' A folder entry with HostsFilter on and HostNameMatch "lin". The reported "lin1…" and
        ' "lin2…" must be placed under it.
        Dim folder = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "folder" & u}, {"HostType", "Linux"}, {"OperatingSystem", ""}, {"SiteID", agent.SiteID}, {"Folder", True}, {"HostsFilter", True}, {"HostNameMatch", "lin"}})

        Dim r = agent.PostResults("hostdiscovery", job, {New With {.HostName = "lin1" & u, .OperatingSystem = "Debian", .Tag = "", .HostType = "Linux"},
                                                        New With {.HostName = "lin2" & u, .OperatingSystem = "Debian", .Tag = "", .HostType = "Linux"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        ' The unreferenced missing host is gone from Hosts.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostID = @h", "@h", unused)))
        Assert.Equal(False, Api.Exec("SELECT Unmanaged FROM [Hosts] WHERE HostID = @h", "@h", used))
        ' In LIKE, "_" matches any one character, so "lin_"+suffix finds exactly lin1 and lin2 of
        ' this run.
        Dim added = Api.Query("SELECT HostID, Tag FROM [Hosts] WHERE HostName LIKE @n ORDER BY HostName", "@n", "lin_" & u)
        Assert.Equal(2, added.Rows.Count)
        ' Tags are only stored when the job fills them from OUs.
        Assert.All(added.Rows.Cast(Of DataRow), Sub(h) Assert.Equal(DBNull.Value, h("Tag")))
        ' Each new host's tree-view row names the folder as its parent.
        Assert.All(added.Rows.Cast(Of DataRow), Sub(h) Assert.Equal(folder, CInt(Api.Exec("SELECT ParentHostID FROM [HostsTreeViewState] WHERE HostID = @h", "@h", h("HostID")))))
        ' Three history rows sorted by name. The kept "used…" host records nothing.
        Assert.Equal({"lin1" & u & ":Host Added", "lin2" & u & ":Host Added", "unused" & u & ":Host Deleted"}, History(job).Rows.Cast(Of DataRow).Select(Function(h) h("HostName") & ":" & h("Results")))
        ' The deletion is audited against the deleted host's ID, matched as text.
        Assert.Equal("Host Deleted", Api.Exec("SELECT Activity FROM [Auditing] WHERE HostID = @h", "@h", CStr(unused)))

        ' In simulation mode the outcomes are recorded, and no host is added or changed.
        Dim simulated = NewJob(agent, "simulated" & u, "Hosts", New Dictionary(Of String, Object) From {{"HostNotFound", 1}, {"SimulationMode", True}})
        Dim missing = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "missing" & u}, {"HostType", "Windows"}, {"SiteID", agent.SiteID}, {"DiscoveryJobID", simulated}, {"Folder", False}, {"Unmanaged", False}})
        Assert.Equal(HttpStatusCode.OK, agent.PostResults("hostdiscovery", simulated, {New With {.HostName = "sim" & u, .OperatingSystem = "Debian", .Tag = "", .HostType = "Linux"}}).StatusCode)
        ' The reported host "sim…" was not added.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName = @n", "@n", "sim" & u)))
        ' The missing host keeps Unmanaged False, though its history says it was set unmanaged.
        Assert.Equal(False, Api.Exec("SELECT Unmanaged FROM [Hosts] WHERE HostID = @h", "@h", missing))
        Dim outcomes = History(simulated)
        Assert.Equal({"missing" & u & ":Host Set to Unmanaged", "sim" & u & ":Host Added"}, outcomes.Rows.Cast(Of DataRow).Select(Function(h) h("HostName") & ":" & h("Results")))
        ' Every recorded outcome of the simulated job carries the SimulationMode flag.
        Assert.All(outcomes.Rows.Cast(Of DataRow), Sub(h) Assert.Equal(True, h("SimulationMode")))
    End Sub

    <Fact>
    Public Sub AccountDiscovery_GeneratesAndResetsNewPasswordsThroughTheResetQueueExceptOnMacs()
        Dim agent As New Agent()
        Dim u = Unique()
        Dim list = NewList(agent, "Reset " & u)
        ' The same settings string is written to all ten generic field columns of the list.
        Dim settings = "Generic Field;False;False;1;;0;False;False"
        Api.Exec("INSERT INTO [PasswordListColumnSettings] (PasswordListID, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings) " &
                 "VALUES (@l, @s, @s, @s, @s, @s, @s, @s, @s, @s, @s)", "@l", list, "@s", settings)
        ' No InitialPassword here. With GenRandomPassword each account gets a generated value, and
        ' ResetPassword makes reset-enabled accounts be queued.
        Dim job = NewJob(agent, "reset" & u, "Accounts", New Dictionary(Of String, Object) From {{"PasswordListID", list}, {"PasswordResetEnabled", True}, {"GenRandomPassword", True}, {"ResetPassword", True}, {"ScriptID", 4}})
        Dim win = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "win" & u}, {"HostType", "Windows"}, {"OperatingSystem", "Windows Server 2016"}, {"SiteID", agent.SiteID}, {"Folder", False}})
        Dim mac = Insert("Hosts", New Dictionary(Of String, Object) From {{"HostName", "mac" & u}, {"HostType", "Mac"}, {"OperatingSystem", "Mac OS X"}, {"SiteID", agent.SiteID}, {"Folder", False}})

        ' The Mac row comes first. The Mac handling is therefore not about being the last or only
        ' row.
        Dim r = agent.PostResults("accountdiscovery", job, {
            New With {.HostID = CStr(mac), .HostName = "mac" & u, .OperatingSystem = "Mac OS X", .UserName = "admin", .NewTitle = "mac admin", .AccountTypeID = "7", .NewDescription = "", .Results = "New account"},
            New With {.HostID = CStr(win), .HostName = "win" & u, .OperatingSystem = "Windows Server 2016", .UserName = "admin", .NewTitle = "win admin", .AccountTypeID = "7", .NewDescription = "", .Results = "New account"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)

        Dim added = Api.Query("SELECT * FROM [Passwords] WHERE PasswordListID = @l ORDER BY Title", "@l", list)
        Assert.Equal({"mac admin", "win admin"}, added.Rows.Cast(Of DataRow).Select(Function(p) CStr(p("Title"))))
        ' Sorted by Title, row 0 is "mac admin" and row 1 "win admin".
        Dim macPassword = added.Rows(0), winPassword = added.Rows(1)
        ' Each new account gets its own generated password, stored with the account.
        Dim winValue = Passwordstate.Crypto.AES_Decrypt(CType(winPassword("Password"), Byte())).Split("¿"c)(1)
        Dim macValue = Passwordstate.Crypto.AES_Decrypt(CType(macPassword("Password"), Byte())).Split("¿"c)(1)
        ' The generated value for this list is expected to be 12 characters long.
        Assert.Equal(12, winValue.Length)
        ' Two accounts added in one call must not share a generated password.
        Assert.NotEqual(winValue, macValue)
        ' The next heartbeat is due at the account's heartbeat time of day.
        Assert.Equal(TimeSpan.Parse(CStr(winPassword("HeartbeatSchedule"))), CDate(winPassword("NextAgentSchedule")).TimeOfDay)

        ' The reset-enabled account is queued for the agent to reset with that password.
        Dim queued = Api.Query("SELECT * FROM [ResetTasksQueue] WHERE PasswordID = @p", "@p", winPassword("PasswordID"))
        ' The reset-enabled Windows account is queued exactly once.
        Assert.Equal(1, queued.Rows.Count)
        Assert.Equal("win" & u, queued.Rows(0)("HostName"))
        Assert.Equal(agent.SiteID, CInt(queued.Rows(0)("SiteID")))
        ' The queued password ends with the same generated value that was stored on the account.
        ' Last() takes the part after the final "¿".
        Assert.Equal(winValue, Passwordstate.Crypto.AES_Decrypt(CType(queued.Rows(0)("Password"), Byte())).Split("¿"c).Last())

        ' A Mac account is added without resets and without the privileged account, and is not queued.
        Assert.Equal(False, macPassword("PasswordResetEnabled"))
        ' The Mac account's PrivilegedAccountID is 0, although the job's privileged account is
        ' set.
        Assert.Equal(0, CInt(macPassword("PrivilegedAccountID")))
        ' The Mac account has no queued reset.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [ResetTasksQueue] WHERE PasswordID = @p", "@p", macPassword("PasswordID"))))
    End Sub
End Class
