Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' What a remote site agent calls: account and host heartbeats, password resets with their
''' dependencies, gateway maintenance and the high availability polls, through HTTP against the
''' started program. The test is the agent: it sends the site ID encrypted with the site's
''' in-transit key as the APIChecksum header and decrypts the replies with the same key.
''' </summary>
Public Class RemoteAgentResetsTests

    ''' <summary>
    ''' The first 10 of the 32 hex digits of a new GUID, used to keep names from different runs
    ''' apart.
    ''' </summary>
    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A site location with a new in-transit key (stored as the program stores it) and no IP ranges.</summary>
    Private Shared Function NewSite(name As String, ByRef key As Byte()) As Integer
        ' A 32-byte random key, so each site gets its own in-transit key.
        key = New Byte(31) {}
        System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(key)
        ' The raw key is stored as hex text encrypted with AES_Encrypt. The caller keeps the raw
        ' bytes through the ByRef key.
        Return CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation, InTransitKey) VALUES (@n, @k); SELECT SCOPE_IDENTITY()",
                             "@n", name, "@k", Crypto.AES_Encrypt(Crypto.ToHexString(key))))
    End Function

    ''' <summary>The agent's APIChecksum header: the site ID encrypted with the in-transit key.</summary>
    Private Shared Function Checksum(siteID As String, key As Byte()) As Dictionary(Of String, String)
        ' The header value is the hex of the site ID encrypted with the agent cipher under the
        ' site's key.
        Return New Dictionary(Of String, String) From {{"APIChecksum", Crypto.ToHexString(Crypto.AES_Encrypt_Agent(siteID, key))}}
    End Function

    ''' <summary>
    ''' The site ID goes both in the path and, encrypted, in the header, and the program has to find
    ''' them equal.
    ''' </summary>
    Private Shared Function AgentGet(url As String, siteID As Integer, key As Byte()) As JArray
        Dim r = Api.Send("GET", url & "/" & siteID, Nothing, Checksum(CStr(siteID), key))
        Dim text = Api.Body(r)
        ' Checked before decrypting, so an error body that is not ciphertext shows up as the
        ' failure message.
        Assert.True(r.StatusCode = HttpStatusCode.OK, text)
        ' The reply is hex text. It is turned back into bytes, decrypted with the site key and
        ' parsed as a JSON array.
        Return JArray.Parse(Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(text), key))
    End Function

    Private Shared Sub AgentPost(url As String, siteID As Integer, key As Byte(), rows As Object, elapsed As String)
        ' The results are serialised to JSON, encrypted with the site key and sent as hex, next to
        ' the agent's elapsed time in plain text.
        Dim body = JObject.FromObject(New With {.EncryptedData = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(rows), key)), .ElapsedTime = elapsed}).ToString()
        Dim r = Api.Send("POST", url & "/" & siteID, body, Checksum(CStr(siteID), key))
        Assert.True(r.StatusCode = HttpStatusCode.OK, r.ReasonPhrase & " " & Api.Body(r))
    End Sub

    Private Shared Function SystemKeyHeader() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}}
    End Function

    ''' <summary>A password list at the site, made through the API.</summary>
    Private Shared Function NewList(name As String, siteID As Integer) As Integer
        ' The list is tied to the site through SiteID, which is how the agent calls below find its
        ' passwords.
        Dim r = Api.Send("POST", "api/passwordlists", JObject.FromObject(New With {.PasswordList = name, .Description = "agent", .SiteID = CStr(siteID)}).ToString(), SystemKeyHeader())
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = HttpStatusCode.Created, text)
        Return JObject.Parse(text)("PasswordListID").Value(Of Integer)()
    End Function

    Private Shared Function NewPassword(fields As Object) As Integer
        Dim r = Api.Send("POST", "api/passwords", JObject.FromObject(fields).ToString(), SystemKeyHeader())
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = HttpStatusCode.Created, text)
        Return JObject.Parse(text)("PasswordID").Value(Of Integer)()
    End Function

    ''' <summary>
    ''' A Linux host on port 22 that is not a folder, scheduled one hour back so that it is already
    ''' due.
    ''' </summary>
    Private Shared Function NewHost(name As String, siteID As Integer) As Integer
        Return CInt(Api.Exec("INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, SiteID, Folder, RemoteConnectionPortNumber, NextAgentSchedule) VALUES (@n, 'Linux', 'Ubuntu', @s, 0, 22, DATEADD(hour, -1, GETDATE())); SELECT SCOPE_IDENTITY()",
                             "@n", name, "@s", siteID))
    End Function

    <Fact>
    Public Sub AccountHeartbeats_AgentReadsDueAccountsAndPostsTheirResults()
        ' The key starts as Nothing and is filled in by NewSite through ByRef.
        Dim u = Unique(), key As Byte() = Nothing
        Dim siteID = NewSite("Site " & u, key)
        Dim listID = NewList("Heartbeat " & u, siteID)
        Dim hostName = "hb" & u
        NewHost(hostName, siteID)
        Dim typeID = CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType) VALUES (@t); SELECT SCOPE_IDENTITY()", "@t", "Linux " & u))
        ' The script is stored encrypted and marked inbuilt. The account reply carries its ID.
        Dim scriptID = CInt(Api.Exec("INSERT INTO [ValidationScripts] (ScriptName, Script, Inbuilt) VALUES (@n, @s, 1); SELECT SCOPE_IDENTITY()", "@n", "Validate " & u, "@s", Crypto.AES_Encrypt("Write-Output validate")))
        ' Two accounts on the same host with heartbeats on. Passing HostName is what ties them to
        ' the host.
        Dim ids = {"root", "admin"}.Select(Function(user) NewPassword(New With {.PasswordListID = CStr(listID), .Title = user & u, .UserName = user, .Password = "pw-" & user,
                                                                              .HeartbeatEnabled = "True", .ValidationScriptID = CStr(scriptID), .AccountTypeID = CStr(typeID), .HostName = hostName})).ToArray()
        ' Moves both accounts three days into the past so that both are due.
        Api.Exec("UPDATE [Passwords] SET NextAgentSchedule = DATEADD(day, -3, GETDATE()) WHERE PasswordListID = @l", "@l", listID)

        Dim due = AgentGet("api/RemoteAgentHeartbeat/Accounts", siteID, key)
        ' The order of the reply is not relied on, so the IDs are sorted before comparing.
        Assert.Equal({ids(0), ids(1)}, due.Select(Function(a) a("PasswordID").Value(Of Integer)()).OrderBy(Function(i) i).ToArray())
        Dim root = due.Single(Function(a) a("PasswordID").Value(Of Integer)() = ids(0))
        Assert.Equal("pw-root", CStr(root("Password")))
        ' A list at the top level gives a path of a backslash and the list name.
        Assert.Equal("\Heartbeat " & u, CStr(root("CombinedTreePath")))
        Assert.Equal(hostName, CStr(root("HostName")))
        Assert.Equal("Linux " & u, CStr(root("AccountType")))
        Assert.Equal(CStr(scriptID), CStr(root("ScriptID")))
        ' Reading the due accounts marks the site's account heartbeat as in progress until the
        ' results come back.
        Assert.True(CBool(Api.Exec("SELECT AccountHeartbeatInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID)))

        ' Echoes each account with root reporting success and admin reporting failure with "Access
        ' denied". That gives one audit row of each kind.
        AgentPost("api/RemoteAgentHeartbeat/Accounts", siteID, key, due.Select(Function(a) New With {
            .PasswordID = CInt(a("PasswordID")), .PasswordListID = CInt(a("PasswordListID")), .UserName = CStr(a("UserName")), .CombinedTreePath = CStr(a("CombinedTreePath")),
            .HeartbeatStatus = If(CStr(a("UserName")) = "root", "True", "False"), .ScriptResults = If(CStr(a("UserName")) = "root", "", "Access denied"),
            .HostID = CStr(a("HostID")), .HostName = CStr(a("HostName")), .AccountType = CStr(a("AccountType")), .UnknownError = "False"}).ToArray(), "00:00:07")

        ' Behind counts the hours from each account's new schedule to now.
        Dim stored = Api.Query("SELECT PasswordID, HeartbeatStatus, HeartbeatPoll, DATEDIFF(hour, NextAgentSchedule, GETDATE()) AS Behind FROM [Passwords] WHERE PasswordListID = @l ORDER BY PasswordID", "@l", listID)
        Assert.True(CBool(stored.Rows(0)("HeartbeatStatus")))
        Assert.False(CBool(stored.Rows(1)("HeartbeatStatus")))
        ' Three days back is 72 hours, and moving one day on gives 48. The lower bound of 47
        ' allows for the hour boundaries DATEDIFF counts.
        For Each row As DataRow In stored.Rows
            Assert.NotEqual(DBNull.Value, row("HeartbeatPoll"))
            ' The schedule moves one day on from where it was, so the account is still due.
            Assert.InRange(CInt(row("Behind")), 47, 48)
        Next
        ' One validation audit row for each account, in PasswordID order, so root's success comes
        ' first.
        Dim audits = Api.Query("SELECT PasswordID, Activity, Description, SiteID FROM [Auditing] WHERE PasswordListID = @l AND Activity LIKE 'Password Validation%' ORDER BY PasswordID", "@l", listID)
        Assert.Equal(2, audits.Rows.Count)
        Assert.Equal("Password Validation Successful", audits.Rows(0)("Activity"))
        Assert.Equal("Password Validation Failed", audits.Rows(1)("Activity"))
        ' The failure text ends with the host and the script's error as posted.
        Assert.EndsWith("on Host " & hostName & ". Error = Access denied", CStr(audits.Rows(1)("Description")))
        Assert.Equal(siteID, CInt(audits.Rows(0)("SiteID")))
        ' Posting the results clears the in-progress flag and stores the elapsed time exactly as
        ' sent.
        Dim site = Api.Query("SELECT AccountHeartbeatInProgress, AccountHeartbeatDuration FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID).Rows(0)
        Assert.False(CBool(site("AccountHeartbeatInProgress")))
        Assert.Equal("00:00:07", site("AccountHeartbeatDuration"))
    End Sub

    <Fact>
    Public Sub HostHeartbeats_AgentReadsDueHostsAndPostsTheirResults()
        Dim u = Unique(), key As Byte() = Nothing
        Dim siteID = NewSite("Site " & u, key)
        ' Two hosts that are due, which the agent reports as up and down.
        Dim up = NewHost("up" & u, siteID), down = NewHost("down" & u, siteID)
        ' A host folder and a host not yet due are not sent.
        Api.Exec("INSERT INTO [Hosts] (HostName, SiteID, Folder, NextAgentSchedule) VALUES (@n, @s, 1, DATEADD(hour, -1, GETDATE()))", "@n", "folder" & u, "@s", siteID)
        ' Scheduled an hour ahead, so this host is not yet due.
        Api.Exec("INSERT INTO [Hosts] (HostName, SiteID, Folder, NextAgentSchedule) VALUES (@n, @s, 0, DATEADD(hour, 1, GETDATE()))", "@n", "later" & u, "@s", siteID)
        ' An old success date, so the failed heartbeat below can be seen to leave it as it was.
        Api.Exec("UPDATE [Hosts] SET HeartbeatSuccess = '2001-01-01' WHERE HostID = @h", "@h", down)

        Dim due = AgentGet("api/RemoteAgentHeartbeat/Hosts", siteID, key)
        ' Only the two due hosts come back, each with its name and port 22.
        Assert.Equal({"down" & u & ":22", "up" & u & ":22"}, due.Select(Function(h) CStr(h("HostName")) & ":" & CStr(h("RemoteConnectionPortNumber"))).OrderBy(Function(h) h).ToArray())
        Assert.True(CBool(Api.Exec("SELECT HostHeartbeatInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID)))

        ' "Success" marks a host as up. Any other text counts as down.
        AgentPost("api/RemoteAgentHeartbeat/Hosts", siteID, key, due.Select(Function(h) New With {.HostID = CInt(h("HostID")), .Results = If(CInt(h("HostID")) = up, "Success", "Timed out")}).ToArray(), "00:00:03")

        ' Ahead counts the minutes from now to each host's next schedule.
        Dim stored = Api.Query("SELECT HostID, HeartbeatStatus, HeartbeatSuccess, HeartbeatPoll, DATEDIFF(minute, GETDATE(), NextAgentSchedule) AS Ahead FROM [Hosts] WHERE HostID IN (@a, @b) ORDER BY HostID", "@a", up, "@b", down)
        Assert.True(CBool(stored.Rows(0)("HeartbeatStatus")))
        ' A successful heartbeat sets the success date to today.
        Assert.Equal(Date.Today, CDate(stored.Rows(0)("HeartbeatSuccess")).Date)
        Assert.False(CBool(stored.Rows(1)("HeartbeatStatus")))
        ' A failed heartbeat keeps the old success date.
        Assert.Equal(New Date(2001, 1, 1), CDate(stored.Rows(1)("HeartbeatSuccess")))
        For Each row As DataRow In stored.Rows
            Assert.NotEqual(DBNull.Value, row("HeartbeatPoll"))
            ' The bounds, 1378 to 1380 minutes, match a schedule one hour in the past moved on 24
            ' hours (−60 + 1440 = 1380), with two minutes of slack.
            Assert.InRange(CInt(row("Ahead")), 23 * 60 - 2, 23 * 60)
        Next
        Dim site = Api.Query("SELECT HostHeartbeatInProgress, HostHeartbeatDuration FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID).Rows(0)
        Assert.False(CBool(site("HostHeartbeatInProgress")))
        Assert.Equal("00:00:03", site("HostHeartbeatDuration"))
    End Sub

    <Fact>
    Public Sub GatewayMaintenance_AnswersAliveAndHandsOverRecordingsMarkedForDeletion()
        Dim u = Unique(), key As Byte() = Nothing
        ' Two sites, so recordings of another site can be shown to stay out of the reply. The
        ' second call overwrites key, but these calls send no checksum.
        Dim siteID = NewSite("Site " & u, key), otherSite = NewSite("Other " & u, key)
        ' The alive check needs no header.
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/GatewayMaintenance/APIAlive/" & siteID).StatusCode)

        ' Two marked recordings of this site, one unmarked recording of this site and one marked
        ' recording of the other site.
        For Each f In {New With {.Name = "a" & u, .Site = siteID, .Marked = 1}, New With {.Name = "b" & u, .Site = siteID, .Marked = 1},
                       New With {.Name = "kept" & u, .Site = siteID, .Marked = 0}, New With {.Name = "other" & u, .Site = otherSite, .Marked = 1}}
            Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, @m)", "@f", f.Name & ".rdpr", "@s", f.Site, "@m", f.Marked)
        Next

        Dim r = Api.Send("GET", "api/GatewayMaintenance/RecordedSessions/" & siteID)
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = HttpStatusCode.OK, text)
        ' Only the marked recordings of the requested site are handed over.
        Assert.Equal({"a" & u & ".rdpr", "b" & u & ".rdpr"}, JArray.Parse(text).Select(Function(f) CStr(f("FileName"))).OrderBy(Function(f) f).ToArray())
        ' The handed-over recordings leave the database; the others stay.
        Dim left = Api.Query("SELECT FileName FROM [SessionRecordings] WHERE FileName LIKE @f ORDER BY FileName", "@f", "%" & u & ".rdpr")
        ' The unmarked recording and the other site's recording are still in the table.
        Assert.Equal({"kept" & u & ".rdpr", "other" & u & ".rdpr"}, left.Rows.Cast(Of DataRow).Select(Function(row) CStr(row(0))).ToArray())
        ' The handed-over rows are gone, so a second call returns an empty array.
        Assert.Equal("[]", Api.Body(Api.Send("GET", "api/GatewayMaintenance/RecordedSessions/" & siteID)))
    End Sub

    <Fact>
    Public Sub HighAvailability_PrimaryAnswersAndEachNodeIsRecordedThenUpdated()
        Dim u = Unique()
        ' The primary poll needs no header and answers with success "True".
        Dim r = Api.Send("GET", "api/HighAvailability/PrimaryPoll/1")
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Assert.Equal("True", CStr(JObject.Parse(Api.Body(r))("success")))

        ' The node's details travel in headers. Only the server name and the build change between
        ' calls.
        Dim poll = Function(server As String, build As String) As HttpResponseMessage
                       Return Api.Send("GET", "api/HighAvailability/HAPoll/1", Nothing, New Dictionary(Of String, String) From {
                                       {"ServerName", server}, {"InstallPath", "C:\Inetpub\Passwords " & u}, {"BuildNo", build}, {"HAMode", "Passive"}})
                   End Function
        ' Two new nodes, both reporting build 9000.
        For Each server In {"node1-" & u, "node2-" & u}
            r = poll(server, "9000")
            Assert.Equal(HttpStatusCode.OK, r.StatusCode)
            Assert.Equal("True", CStr(JObject.Parse(Api.Body(r))("success")))
        Next
        ' Ages node1's heartbeat, so the check below shows that a repeat poll refreshes it.
        Api.Exec("UPDATE [HANodes] SET PollHeartbeatTime = '2001-01-01' WHERE ServerName = @s", "@s", "node1-" & u)
        ' A second poll from node1 with a new build number.
        Assert.Equal(HttpStatusCode.OK, poll("node1-" & u, "9100").StatusCode)

        Dim nodes = Api.Query("SELECT ServerName, InstallPath, BuildNo, HAMode, PollHeartbeatTime FROM [HANodes] WHERE ServerName LIKE @s ORDER BY ServerName", "@s", "%-" & u)
        ' Still two rows, so the repeat poll updated node1 instead of adding a row.
        Assert.Equal(2, nodes.Rows.Count)
        ' Rows are ordered by server name, so node1 with its new build 9100 comes before node2
        ' with 9000.
        Assert.Equal({"9100", "9000"}, nodes.Rows.Cast(Of DataRow).Select(Function(n) CStr(n("BuildNo"))).ToArray())
        For Each node As DataRow In nodes.Rows
            ' The install path is kept in lower case.
            Assert.Equal("c:\inetpub\passwords " & u, node("InstallPath"))
            Assert.Equal("Passive", node("HAMode"))
            ' Each node's poll time is today, including node1's aged one.
            Assert.Equal(Date.Today, CDate(node("PollHeartbeatTime")).Date)
        Next
    End Sub

    <Fact>
    Public Sub AgentCalls_RefuseAWrongChecksumAnUnknownSiteAndAMissingHeader()
        ' Two keys: the site's own key, and another site's key used to forge a checksum that does
        ' not match.
        Dim u = Unique(), key As Byte() = Nothing, otherKey As Byte() = Nothing
        Dim siteID = NewSite("Site " & u, key)
        NewSite("Other " & u, otherKey)
        ' A site ID 1000 above the highest one is taken to belong to no site.
        Dim unknown = CInt(Api.Exec("SELECT MAX(SiteID) FROM [SiteLocations]")) + 1000
        ' A host at the site, whose row the refused post below must leave untouched.
        NewHost("refused" & u, siteID)

        ' The same four refusals are checked on each agent GET endpoint.
        For Each url In {"api/RemoteAgentHeartbeat/Hosts", "api/RemoteAgentHeartbeat/Accounts", "api/RemoteAgentResets/passwordresets", "api/RemoteAgentResets/dependencies"}
            ' The site ID encrypted with another site's key does not decrypt to the site ID.
            Dim r = Api.Send("GET", url & "/" & siteID, Nothing, Checksum(CStr(siteID), otherKey))
            ' Decrypting with the site's own key does not give back the site ID, so the call is
            ' refused with 401.
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Contains("Checksum did not match", Api.Body(r))
            ' An unknown site has no key to decrypt the checksum with: the failed call is audited, and
            ' the error text (two lines) cannot be a reason phrase, so the refusal ends as a server error.
            Dim lastAudit = CInt(Api.Exec("SELECT MAX(AuditID) FROM [Auditing]"))
            r = Api.Send("GET", url & "/" & unknown, Nothing, Checksum(CStr(unknown), key))
            Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
            ' Exactly one new Failed API Call row is written for the unknown site, describing the
            ' decrypt failure.
            Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE AuditID > @a AND Activity = 'Failed API Call' AND Description LIKE '%trying to decrypt data%'", "@a", lastAudit)))
            ' No headers at all are sent.
            r = Api.Send("GET", url & "/" & siteID)
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Contains("No APIChecksum Header was found", Api.Body(r))
            ' The site ID is sent as an empty query value instead of in the path.
            r = Api.Send("GET", url & "?id=", Nothing, Checksum(CStr(siteID), key))
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Contains("No SiteID was specified", Api.Body(r))
        Next
        ' A refused post changes nothing.
        Dim host = CInt(Api.Exec("SELECT HostID FROM [Hosts] WHERE HostName = @n", "@n", "refused" & u))
        ' The body is encrypted with the other site's key, sent with a checksum made with that
        ' same key.
        Dim body = JObject.FromObject(New With {.EncryptedData = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject({New With {.HostID = host, .Results = "Success"}}), otherKey)), .ElapsedTime = "1"}).ToString()
        Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("POST", "api/RemoteAgentHeartbeat/Hosts/" & siteID, body, Checksum(CStr(siteID), otherKey)).StatusCode)
        ' The refused post leaves the host's heartbeat status null.
        Assert.Equal(DBNull.Value, Api.Exec("SELECT HeartbeatStatus FROM [Hosts] WHERE HostID = @h", "@h", host))
        ' The site never reached in-progress, because every call above was refused before it could
        ' set the flag.
        Assert.False(CBool(Api.Exec("SELECT HostHeartbeatInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID)))
    End Sub

    <Fact>
    Public Sub PasswordResets_AgentReadsQueuedResetsAndDependenciesAndPostsTheirOutcomes()
        Dim u = Unique(), key As Byte() = Nothing
        Dim siteID = NewSite("Site " & u, key)
        Dim listName = "Resets " & u
        ' A list at the site, so that resets queued for its passwords go to this site's agent.
        Dim listID = NewList(listName, siteID)
        ' Resets are enabled on a list in the web site, not through the API.
        Api.Exec("UPDATE [PasswordLists] SET PasswordResetEnabled = 1 WHERE PasswordListID = @l", "@l", listID)
        Dim hostName = "rs" & u
        Dim hostID = NewHost(hostName, siteID)
        Dim typeID = CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType) VALUES (@t); SELECT SCOPE_IDENTITY()", "@t", "Linux " & u))
        ' The reset script is stored encrypted, is inbuilt and is not a template. The queued jobs
        ' carry its ID.
        Dim scriptID = CInt(Api.Exec("INSERT INTO [Scripts] (ScriptName, Script, Inbuilt, Template) VALUES (@n, @s, 1, 0); SELECT SCOPE_IDENTITY()", "@n", "Reset " & u, "@s", Crypto.AES_Encrypt("Write-Output reset")))
        ' Two accounts with resets enabled on the same host, each starting from the password
        ' "old-<user>".
        Dim ids = {"root", "admin"}.Select(Function(user) NewPassword(New With {.PasswordListID = CStr(listID), .Title = user & u, .UserName = user, .Password = "old-" & user,
                                                                              .PasswordResetEnabled = "True", .ScriptID = CStr(scriptID), .AccountTypeID = CStr(typeID), .HostName = hostName})).ToArray()
        ' Two dependencies of the first account: a service on the host and a task with no host.
        Dim service = CInt(Api.Exec("INSERT INTO [ResetTasks] (PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex) VALUES (@p, @h, @s, 'Windows Service', @n, 1); SELECT SCOPE_IDENTITY()", "@p", ids(0), "@h", hostID, "@s", scriptID, "@n", "svc" & u))
        ' HostID 0 means the task has no host, and it later comes back with an empty HostName.
        Dim task = CInt(Api.Exec("INSERT INTO [ResetTasks] (PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex) VALUES (@p, 0, @s, 'Scheduled Task', @n, 2); SELECT SCOPE_IDENTITY()", "@p", ids(0), "@s", scriptID, "@n", "task" & u))

        ' Subscribers: a user on the list, and a user in a security group on the first password.
        Dim listUser = "list" & u, groupUser = "group" & u
        ' Enabled accounts with e-mail addresses. The mails asserted below go to these addresses.
        For Each user In {listUser, groupUser}
            Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, Enabled) VALUES (@u, @u, 'S', @e, 1)", "@u", user, "@e", user & "@example.com")
        Next
        ' listUser gets M on the whole list.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, Permissions) VALUES (@l, @u, 'M')", "@l", listID, "@u", listUser)
        Dim groupID = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName) VALUES (@g); SELECT SCOPE_IDENTITY()", "@g", "Group " & u))
        Api.Exec("INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (@g, @u)", "@g", groupID, "@u", groupUser)
        ' groupUser gets V on the first password only, through the group. So only the first
        ' password's mails reach that user.
        Api.Exec("INSERT INTO [PasswordsACL] (PasswordID, SecurityGroupID, Permissions) VALUES (@p, @g, 'V')", "@p", ids(0), "@g", groupID)

        ' A new password for a list with resets enabled is queued for the site's agent.
        For Each id In ids
            ' Sets each password to "new-<id>". Because resets are enabled on the list, the change
            ' is queued for the site's agent.
            Dim r = Api.Send("PUT", "api/passwords", JObject.FromObject(New With {.PasswordID = CStr(id), .Password = "new-" & id}).ToString(), SystemKeyHeader())
            Assert.True(r.StatusCode = HttpStatusCode.OK, Api.Body(r))
        Next

        Dim queued = AgentGet("api/RemoteAgentResets/passwordresets", siteID, key)
        Assert.Equal(2, queued.Count)
        ' The jobs come back in the order of their password IDs.
        Assert.Equal({ids(0), ids(1)}, queued.Select(Function(q) q("PasswordID").Value(Of Integer)()).ToArray())
        Assert.Equal("new-" & ids(0), CStr(queued(0)("Password")))
        ' The job carries both the new and the old password so that the agent can change one into
        ' the other.
        Assert.Equal("old-root", CStr(queued(0)("OldPassword")))
        Assert.Equal(hostName, CStr(queued(0)("HostName")))
        Assert.Equal(CStr(scriptID), CStr(queued(0)("ScriptID")))
        Assert.Equal("True", CStr(queued(0)("Inbuilt")))
        ' Reading the queue marks the site's password reset as in progress.
        Assert.True(CBool(Api.Exec("SELECT PasswordResetInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID)))

        Dim dependencies = AgentGet("api/RemoteAgentResets/dependencies", siteID, key)
        ' The two dependencies come back in TaskID order, which is the order they were inserted.
        Assert.Equal({service, task}, dependencies.Select(Function(d) d("TaskID").Value(Of Integer)()).ToArray())
        Assert.Equal(hostName, CStr(dependencies(0)("HostName")))
        Assert.Equal("", CStr(dependencies(1)("HostName")))

        Dim first = queued(0)("ResetTaskQueueID").Value(Of Integer)(), second = queued(1)("ResetTaskQueueID").Value(Of Integer)()
        ' Builds one posted outcome. Dependency "True" marks a dependency row, and the script
        ' results carry "Access denied" unless the outcome is "Success".
        Dim outcome = Function(queue As Integer, outcomeText As String, dependency As String, taskID As Integer, dependencyName As String) New With {
            .ResetTaskQueueID = queue, .ExecutionTime = "00:00:02", .Outcome = outcomeText, .ScriptName = "Reset " & u, .ScriptResults = If(outcomeText = "Success", "", "Access denied"),
            .HostID = CStr(hostID), .HostName = hostName, .TaskID = CStr(taskID), .Dependency = dependency, .DependencyType = If(dependency = "True", "Windows Service", ""), .DependencyName = dependencyName, .DependencyCount = "2"}
        ' History counts per account before the outcomes are posted, so the asserts below measure
        ' what the post added.
        Dim historyBefore = {ids(0), ids(1)}.Select(Function(id) CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordHistory] WHERE PasswordID = @p", "@p", id))).ToArray()
        ' Saves the mail server so that the Finally block can restore it.
        Dim mailServer = Api.Exec("SELECT MailServer FROM [SystemSettings]")
        Api.Exec("INSERT INTO [EmailTemplates] (Category, EmailSubject, EmailBody, Enabled) VALUES ('Password Updated', 'Updated', 'Updated', 1)")
        ' A mail server and an enabled Password Updated template are set up for the e-mails the
        ' successful reset queues.
        Api.Exec("UPDATE [SystemSettings] SET MailServer = '127.0.0.1'")
        ' Restarts so that the program picks up the changed settings before the post.
        Api.Restart()
        Try
            ' For the first job: the main reset and the service dependency succeed, and the task
            ' fails. The second job fails outright.
            AgentPost("api/RemoteAgentResets/passwordresets", siteID, key, {outcome(first, "Success", "False", 0, ""), outcome(first, "Success", "True", service, "svc" & u),
                                                                            outcome(first, "Failed", "True", task, "task" & u), outcome(second, "Failed", "False", 0, "")}, "00:00:09")
        Finally
            ' Removes only the template added above and restores the saved server, then restarts,
            ' even when the post fails.
            Api.Exec("DELETE FROM [EmailTemplates] WHERE Category = 'Password Updated' AND EmailSubject = 'Updated'")
            Api.Exec("UPDATE [SystemSettings] SET MailServer = @m", "@m", mailServer)
            Api.Restart()
        End Try

        ' The first account has its new password, a history row and its subscribers' emails queued.
        Dim stored = Api.Query("SELECT PasswordID, Password, ResetStatus, LastResetDate FROM [Passwords] WHERE PasswordListID = @l ORDER BY PasswordID", "@l", listID)
        ' The first account now holds the new password, encrypted with its ID prefix.
        Assert.Equal(ids(0) & "¿new-" & ids(0), Crypto.AES_Decrypt(CType(stored.Rows(0)("Password"), Byte())))
        Assert.True(CBool(stored.Rows(0)("ResetStatus")))
        Dim history = Api.Query("SELECT Password, UserID, PasswordList FROM [PasswordHistory] WHERE PasswordID = @p ORDER BY PasswordHistoryID DESC", "@p", ids(0))
        Assert.Equal(historyBefore(0) + 1, history.Rows.Count)
        ' The history row names "WebAPI" as the user and records the list's name.
        Assert.Equal("WebAPI", history.Rows(0)("UserID"))
        Assert.Equal(ids(0) & "¿new-" & ids(0), Crypto.AES_Decrypt(CType(history.Rows(0)("Password"), Byte())))
        Assert.Equal(listName, history.Rows(0)("PasswordList"))
        Dim emails = Api.Query("SELECT ToUserID, ToEmailAddress, PasswordTitle FROM [QueuedEmail] WHERE Category = 'Password Updated' AND PasswordID = @p ORDER BY ToUserID", "@p", ids(0))
        ' Ordered by ToUserID, so the group user's mail comes before the list user's.
        Assert.Equal({groupUser & ":" & groupUser & "@example.com", listUser & ":" & listUser & "@example.com"}, emails.Rows.Cast(Of DataRow).Select(Function(e) e("ToUserID") & ":" & e("ToEmailAddress")).ToArray())
        Assert.Equal("root" & u, emails.Rows(0)("PasswordTitle"))
        ' Each dependency records its own outcome.
        Dim tasks = Api.Query("SELECT ResetStatus FROM [ResetTasks] WHERE TaskID IN (@a, @b) ORDER BY TaskID", "@a", service, "@b", task)
        ' The service succeeded and the task failed, and each records its own status.
        Assert.Equal({True, False}, tasks.Rows.Cast(Of DataRow).Select(Function(t) CBool(t(0))).ToArray())
        ' The second account keeps its password; its failed job is kept as a failure.
        Assert.Equal(ids(1) & "¿old-admin", Crypto.AES_Decrypt(CType(stored.Rows(1)("Password"), Byte())))
        Assert.False(CBool(stored.Rows(1)("ResetStatus")))
        ' The failed reset adds no history row.
        Assert.Equal(historyBefore(1), CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordHistory] WHERE PasswordID = @p", "@p", ids(1))))
        ' A failed main reset leaves a failure row. The first account's failed dependency does
        ' not.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [ResetTaskFailures] WHERE PasswordID = @p", "@p", ids(1))))
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [ResetTaskFailures] WHERE PasswordID = @p", "@p", ids(0))))
        ' Every job for the site has left the queue.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [ResetTasksQueue] WHERE SiteID = @s", "@s", siteID)))
        ' Ordered by password and then by audit ID, excluding the rows written when the jobs were
        ' queued.
        Dim audits = Api.Query("SELECT PasswordID, Activity FROM [Auditing] WHERE PasswordListID = @l AND Activity LIKE 'Password Reset%' AND Activity <> 'Password Reset Added to Queue' ORDER BY PasswordID, AuditID", "@l", listID)
        ' The first account's rows follow the posted order: main success, removal from the queue,
        ' service success, task failure. The second account's failure comes before its removal.
        Assert.Equal({ids(0) & " Password Reset Successful", ids(0) & " Password Reset Removed from Queue", ids(0) & " Password Reset Successful", ids(0) & " Password Reset Failed",
                      ids(1) & " Password Reset Failed", ids(1) & " Password Reset Removed from Queue"},
                     audits.Rows.Cast(Of DataRow).Select(Function(a) a("PasswordID") & " " & a("Activity")).ToArray())
        ' The post clears the in-progress flag and stores the elapsed time as sent.
        Dim site = Api.Query("SELECT PasswordResetInProgress, PasswordResetDuration FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID).Rows(0)
        Assert.False(CBool(site("PasswordResetInProgress")))
        Assert.Equal("00:00:09", site("PasswordResetDuration"))
        ' Nothing is left for the agent.
        Assert.Empty(AgentGet("api/RemoteAgentResets/passwordresets", siteID, key))
    End Sub

End Class
