Imports Newtonsoft.Json.Linq
Imports System.Net

''' <summary>
''' The remote agent's calls (reference data, discovery jobs and their results) through HTTP against
''' the started program. Each test acts as the agent of a SiteLocations row it makes: the APIChecksum
''' header is the SiteID encrypted with the site's in-transit key, and replies are decrypted with it.
''' </summary>
Public Class RemoteAgentTests

    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>An agent of one site: its SiteID and in-transit key.</summary>
    Private Class Agent
        Public SiteID As Integer
        Public Key(31) As Byte

        Public Sub New(Optional allowedIPRanges As String = "")
            Api.Init()
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                rng.GetBytes(Key)
            End Using
            SiteID = CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation, InTransitKey, AllowedIPRanges, PollFrequency, RefreshTables, MaintenanceStart, MaintenanceFinish, GatewayURL) " &
                                   "VALUES (@s, @k, @a, 5, 1, '01:00', '02:00', 'https://gateway.example:7273'); SELECT SCOPE_IDENTITY()",
                                   "@s", "Site " & Unique(), "@k", Passwordstate.Crypto.AES_Encrypt(Passwordstate.Crypto.ToHexString(Key)), "@a", If(allowedIPRanges = "", Nothing, Passwordstate.Crypto.AES_Encrypt(allowedIPRanges))))
        End Sub

        Public Function Checksum(Optional id As String = Nothing) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"APIChecksum", Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(If(id, CStr(SiteID)), Key))}}
        End Function

        Public Function Encrypt(json As String) As String
            Return Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(json, Key))
        End Function

        Public Function Decrypt(response As HttpResponseMessage) As String
            Return Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(Api.Body(response)), Key)
        End Function

        ''' <summary>GET api/RemoteAgent/{action}, asserts 200 and returns the decrypted reply.</summary>
        Public Function GetData(action As String) As JArray
            Dim r = Api.Send("GET", "api/RemoteAgent/" & action & "?id=" & SiteID, Nothing, Checksum())
            Assert.Equal(HttpStatusCode.OK, r.StatusCode)
            Return JArray.Parse(Decrypt(r))
        End Function

        Public Function PostResults(action As String, jobID As Integer, rows As Object, Optional elapsed As String = "00:00:07") As HttpResponseMessage
            Dim results = New JObject From {{"DiscoveryJobID", CStr(jobID)}, {"ElapsedTime", elapsed}, {"EncryptedData", Encrypt(JArray.FromObject(rows).ToString())}}
            Return Api.Send("POST", "api/RemoteAgentDiscovery/" & action & "?id=" & SiteID, results.ToString(), Checksum())
        End Function
    End Class

    Private Shared Function Column(table As JArray, name As String) As String()
        Return table.Select(Function(r) CStr(r(name))).ToArray()
    End Function

    <Fact>
    Public Sub AgentPoll_ReturnsTheSitesPollSettingsWithoutSubscriptionAndRecordsTheHeartbeat()
        Dim agent As New Agent()
        Dim r = Api.Send("GET", "api/RemoteAgent/AgentPoll?id=" & agent.SiteID, Nothing,
                         New Dictionary(Of String, String)(agent.Checksum()) From {{"AgentBuildNo", "9100"}, {"InstalledOn", "SRV-Agent01"}})
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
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
        Assert.Equal("srv-agent01", site("InstalledOn"))
        Assert.NotEqual(DBNull.Value, site("AgentHeartbeatTime"))

        ' APIAlive answers with no body; TableRefreshComplete clears RefreshTables for the next poll.
        Dim alive = Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & agent.SiteID, Nothing, agent.Checksum())
        Assert.Equal(HttpStatusCode.OK, alive.StatusCode)
        Assert.Equal("", Api.Body(alive))
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/RemoteAgent/TableRefreshComplete?id=" & agent.SiteID, Nothing, agent.Checksum()).StatusCode)
        Assert.Equal(False, Api.Exec("SELECT RefreshTables FROM [SiteLocations] WHERE SiteID = @s", "@s", agent.SiteID))
        Assert.False(CBool(agent.GetData("AgentPoll").Single()("RefreshTables")))
    End Sub

    <Fact>
    Public Sub ReferenceData_HostsOfTheSiteAndTheSharedTablesDecryptedForTheAgent()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim u = Unique()
        For Each name In {"web" & u, "db" & u}
            Api.Exec("INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, RemoteConnectionType, RemoteConnectionPortNumber, Tag, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', 'Windows Server 2016', 'RDP', 3389, 'tag', @s, 0, 0)", "@n", name, "@s", agent.SiteID)
        Next
        Api.Exec("INSERT INTO [Hosts] (HostName, HostType, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', @s, 0, 1)", "@n", "unmanaged" & u, "@s", agent.SiteID)
        Api.Exec("INSERT INTO [Hosts] (HostName, HostType, SiteID, Folder, Unmanaged) VALUES (@n, 'Windows', @s, 0, 0)", "@n", "other" & u, "@s", other.SiteID)
        Dim hosts = agent.GetData("Hosts")
        Assert.Equal({"db" & u, "web" & u}, Column(hosts, "HostName"))
        Assert.Equal("3389", CStr(hosts(0)("RemoteConnectionPortNumber")))

        ' Scripts are stored under the server key and reach the agent in plain text inside the reply.
        Dim scriptIDs As New List(Of Integer)
        For Each table In {"Scripts", "ValidationScripts"}
            For i = 1 To 2
                scriptIDs.Add(CInt(Api.Exec("INSERT INTO [" & table & "] (ScriptName, Script, Inbuilt) VALUES (@n, @s, 0); SELECT SCOPE_IDENTITY()",
                                            "@n", table & i & u, "@s", Passwordstate.Crypto.AES_Encrypt("Write-Output " & table & i & u))))
            Next
        Next
        For i = 1 To 2
            Api.Exec("INSERT INTO [DiscoveryScripts] (ScriptName, Script) VALUES (@n, @s)", "@n", "DiscoveryScripts" & i & u, "@s", Passwordstate.Crypto.AES_Encrypt("Write-Output DiscoveryScripts" & i & u))
        Next
        For Each table In {"Scripts", "ValidationScripts", "DiscoveryScripts"}
            Dim mine = agent.GetData(table).Where(Function(s) CStr(s("ScriptName")).EndsWith(u)).ToList()
            Assert.Equal({table & "1" & u, table & "2" & u}, mine.Select(Function(s) CStr(s("ScriptName"))))
            Assert.Equal({"Write-Output " & table & "1" & u, "Write-Output " & table & "2" & u}, mine.Select(Function(s) CStr(s("Script"))))
        Next

        ' Commands and conditions belong to a script; the agent gets them all.
        Api.Exec("INSERT INTO [ScriptCommands] (ScriptID, Command, WaitForOutput, Comment, OrderIndex) VALUES (@s, 'show users', 1, @c, 1)", "@s", scriptIDs(0), "@c", "first" & u)
        Api.Exec("INSERT INTO [ScriptCommands] (ScriptID, Command, WaitForOutput, Comment, OrderIndex) VALUES (@s, 'set password', 0, @c, 2)", "@s", scriptIDs(0), "@c", "second" & u)
        Dim commands = agent.GetData("ScriptCommands").Where(Function(c) CInt(c("ScriptID")) = scriptIDs(0)).ToList()
        Assert.Equal({"show users", "set password"}, commands.Select(Function(c) CStr(c("Command"))))
        Assert.Equal({"True", "False"}, commands.Select(Function(c) CStr(c("WaitForOutput"))))
        Api.Exec("INSERT INTO [ScriptConditions] (ScriptID, ResultsMatch, ResultsType) VALUES (@s, 'Success', 'Success')", "@s", scriptIDs(1))
        Api.Exec("INSERT INTO [ScriptConditions] (ScriptID, ResultsMatch, ResultsType) VALUES (@s, 'denied', 'Failure')", "@s", scriptIDs(1))
        Assert.Equal({"Success", "Failure"}, agent.GetData("ScriptConditions").Where(Function(c) CInt(c("ScriptID")) = scriptIDs(1)).Select(Function(c) CStr(c("ResultsType"))))

        ' Only managed account types, inbuilt host types and inbuilt operating systems are sent.
        Dim accountTypes = {CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Managed" & u)),
                            CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Managed2" & u))}
        Api.Exec("INSERT INTO [AccountTypes] (AccountType, Managed) VALUES (@n, 0)", "@n", "Unmanaged" & u)
        Dim sentTypes = agent.GetData("AccountTypes").Where(Function(t) CStr(t("dd")).EndsWith(u)).ToList()
        Assert.Equal({"Managed" & u, "Managed2" & u}, sentTypes.Select(Function(t) CStr(t("dd"))))
        Assert.Equal(accountTypes.Select(Function(i) CStr(i)), sentTypes.Select(Function(t) CStr(t("AccountTypeID"))))
        Dim hostType = CInt(Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Type" & u))
        Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 1)", "@n", "Type2" & u)
        Api.Exec("INSERT INTO [HostTypes] (HostType, Inbuilt) VALUES (@n, 0)", "@n", "Custom" & u)
        Assert.Equal({"Type" & u, "Type2" & u}, agent.GetData("HostTypes").Select(Function(t) CStr(t("dc"))).Where(Function(n) n.EndsWith(u)))
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, ADAttribute, Inbuilt) VALUES (@n, @t, 'operatingSystem', 1)", "@n", "OS" & u, "@t", hostType)
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, ADAttribute, Inbuilt) VALUES (@n, @t, '', 1)", "@n", "OS2" & u, "@t", hostType)
        Api.Exec("INSERT INTO [OperatingSystems] (OperatingSystem, HostTypeID, Inbuilt) VALUES (@n, @t, 0)", "@n", "CustomOS" & u, "@t", hostType)
        Dim systems = agent.GetData("OperatingSystems").Where(Function(o) CInt(o("HostTypeID")) = hostType).ToList()
        Assert.Equal({"OS" & u, "OS2" & u}, systems.Select(Function(o) CStr(o("OperatingSystem"))))
        Assert.Equal("operatingSystem", CStr(systems(0)("ADAttribute")))
    End Sub

    <Fact>
    Public Sub RecordedSessionsAndDiscoveryOUs_OfTheSiteOnly()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim u = Unique()
        For Each name In {"a" & u & ".mp4", "b" & u & ".mp4"}
            Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 1)", "@f", name, "@s", agent.SiteID)
        Next
        Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 0)", "@f", "kept" & u & ".mp4", "@s", agent.SiteID)
        Api.Exec("INSERT INTO [SessionRecordings] (FileName, SiteID, MarkedForDeletion) VALUES (@f, @s, 1)", "@f", "other" & u & ".mp4", "@s", other.SiteID)
        ' The sessions marked for deletion are sent once, then removed.
        Assert.Equal({"a" & u & ".mp4", "b" & u & ".mp4"}, Column(agent.GetData("RecordedSessions"), "FileName").OrderBy(Function(f) f))
        Assert.Equal({"kept" & u & ".mp4", "other" & u & ".mp4"}, Api.Query("SELECT FileName FROM [SessionRecordings] WHERE FileName LIKE @f ORDER BY FileName", "@f", "%" & u & "%").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Empty(agent.GetData("RecordedSessions"))

        Dim job = CInt(Api.Exec("INSERT INTO [DiscoveryJobs] (JobName, JobType, SiteID) VALUES (@n, 'Hosts', @s); SELECT SCOPE_IDENTITY()", "@n", "OUs " & u, "@s", agent.SiteID))
        Dim otherJob = CInt(Api.Exec("INSERT INTO [DiscoveryJobs] (JobName, JobType, SiteID) VALUES (@n, 'Hosts', @s); SELECT SCOPE_IDENTITY()", "@n", "OUs " & u, "@s", other.SiteID))
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Servers,DC=corp', 1)", "@j", CStr(job))
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Desktops,DC=corp', 0)", "@j", CStr(job))
        Api.Exec("INSERT INTO [DiscoveryOUs] (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (@j, 'OU=Other,DC=corp', 0)", "@j", CStr(otherJob))
        Dim ous = agent.GetData("DiscoveryOUs")
        Assert.Equal({"OU=Servers,DC=corp", "OU=Desktops,DC=corp"}, Column(ous, "ADOU"))
        Assert.Equal({True, False}, ous.Select(Function(o) CBool(o("RecurseChildOUs"))))
        Assert.All(ous, Sub(o) Assert.Equal(CStr(job), CStr(o("DiscoveryJobID"))))
    End Sub

    <Fact>
    Public Sub AgentCalls_RefuseAWrongChecksumAnUnknownSiteAndAnAddressOutsideTheSitesRanges()
        Dim agent As New Agent()
        Dim other As New Agent()
        Dim calls = {"GET api/RemoteAgent/Hosts", "GET api/RemoteAgentDiscovery/DiscoveryJobs", "POST api/RemoteAgentDiscovery/hostdiscovery"}
        For Each c In calls
            Dim method = c.Split(" "c)(0), url = c.Split(" "c)(1)
            Dim body = If(method = "POST", "{""DiscoveryJobID"":""1"",""ElapsedTime"":"""",""EncryptedData"":""""}", Nothing)
            ' A checksum made with another site's key, or for another SiteID, does not decrypt to this SiteID.
            Dim wrongKey = Api.Send(method, url & "?id=" & agent.SiteID, body, other.Checksum(CStr(agent.SiteID)))
            Assert.Equal(HttpStatusCode.Unauthorized, wrongKey.StatusCode)
            Assert.Contains("Checksum did not match", Api.Body(wrongKey))
            Assert.Equal(HttpStatusCode.Unauthorized, Api.Send(method, url & "?id=" & agent.SiteID, body, agent.Checksum(CStr(other.SiteID))).StatusCode)
            Dim noHeader = Api.Send(method, url & "?id=" & agent.SiteID, body)
            Assert.Equal(HttpStatusCode.Unauthorized, noHeader.StatusCode)
            Assert.Contains("No APIChecksum Header", Api.Body(noHeader))
            ' An unknown SiteID has no key: decrypting the checksum fails, and the refusal that reports it
            ' (a reason phrase with the exception's two-line message) ends as a server error.
            Dim unknown = Api.Send(method, url & "?id=99999999", body, agent.Checksum("99999999"))
            Assert.Equal(HttpStatusCode.InternalServerError, unknown.StatusCode)
            Assert.DoesNotContain("99999999", Api.Body(unknown))
        Next
        Assert.True(CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE '%Checksum did not match%'")) >= 6)

        ' A site whose allowed ranges leave out the caller is forbidden before the checksum is looked at.
        Dim fenced As New Agent("10.1.1.1-10.1.1.9")
        Dim r = Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & fenced.SiteID, Nothing, fenced.Checksum())
        Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
        Dim allowed As New Agent("127.0.0.1")
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/RemoteAgent/APIAlive?id=" & allowed.SiteID, Nothing, allowed.Checksum()).StatusCode)
    End Sub
End Class
