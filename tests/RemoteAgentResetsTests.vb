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

    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A site location with a new in-transit key (stored as the program stores it) and no IP ranges.</summary>
    Private Shared Function NewSite(name As String, ByRef key As Byte()) As Integer
        Api.Init()
        key = New Byte(31) {}
        System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(key)
        Return CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation, InTransitKey) VALUES (@n, @k); SELECT SCOPE_IDENTITY()",
                             "@n", name, "@k", Crypto.AES_Encrypt(Crypto.ToHexString(key))))
    End Function

    ''' <summary>The agent's APIChecksum header: the site ID encrypted with the in-transit key.</summary>
    Private Shared Function Checksum(siteID As String, key As Byte()) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIChecksum", Crypto.ToHexString(Crypto.AES_Encrypt_Agent(siteID, key))}}
    End Function

    Private Shared Function AgentGet(url As String, siteID As Integer, key As Byte()) As JArray
        Dim r = Api.Send("GET", url & "/" & siteID, Nothing, Checksum(CStr(siteID), key))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = HttpStatusCode.OK, text)
        Return JArray.Parse(Crypto.AES_Decrypt_Agent(Crypto.ToHexBytes(text), key))
    End Function

    Private Shared Sub AgentPost(url As String, siteID As Integer, key As Byte(), rows As Object, elapsed As String)
        Dim body = JObject.FromObject(New With {.EncryptedData = Crypto.ToHexString(Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(rows), key)), .ElapsedTime = elapsed}).ToString()
        Dim r = Api.Send("POST", url & "/" & siteID, body, Checksum(CStr(siteID), key))
        Assert.True(r.StatusCode = HttpStatusCode.OK, r.ReasonPhrase & " " & Api.Body(r))
    End Sub

    Private Shared Function SystemKeyHeader() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}}
    End Function

    ''' <summary>A password list at the site, made through the API.</summary>
    Private Shared Function NewList(name As String, siteID As Integer) As Integer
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

    Private Shared Function NewHost(name As String, siteID As Integer) As Integer
        Return CInt(Api.Exec("INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, SiteID, Folder, RemoteConnectionPortNumber, NextAgentSchedule) VALUES (@n, 'Linux', 'Ubuntu', @s, 0, 22, DATEADD(hour, -1, GETDATE())); SELECT SCOPE_IDENTITY()",
                             "@n", name, "@s", siteID))
    End Function

    <Fact>
    Public Sub AccountHeartbeats_AgentReadsDueAccountsAndPostsTheirResults()
        Dim u = Unique(), key As Byte() = Nothing
        Dim siteID = NewSite("Site " & u, key)
        Dim listID = NewList("Heartbeat " & u, siteID)
        Dim hostName = "hb" & u
        NewHost(hostName, siteID)
        Dim typeID = CInt(Api.Exec("INSERT INTO [AccountTypes] (AccountType) VALUES (@t); SELECT SCOPE_IDENTITY()", "@t", "Linux " & u))
        Dim scriptID = CInt(Api.Exec("INSERT INTO [ValidationScripts] (ScriptName, Inbuilt) VALUES (@n, 1); SELECT SCOPE_IDENTITY()", "@n", "Validate " & u))
        Dim ids = {"root", "admin"}.Select(Function(user) NewPassword(New With {.PasswordListID = CStr(listID), .Title = user & u, .UserName = user, .Password = "pw-" & user,
                                                                              .HeartbeatEnabled = "True", .ValidationScriptID = CStr(scriptID), .AccountTypeID = CStr(typeID), .HostName = hostName})).ToArray()
        Api.Exec("UPDATE [Passwords] SET NextAgentSchedule = DATEADD(day, -3, GETDATE()) WHERE PasswordListID = @l", "@l", listID)

        Dim due = AgentGet("api/RemoteAgentHeartbeat/Accounts", siteID, key)
        Assert.Equal({ids(0), ids(1)}, due.Select(Function(a) a("PasswordID").Value(Of Integer)()).OrderBy(Function(i) i).ToArray())
        Dim root = due.Single(Function(a) a("PasswordID").Value(Of Integer)() = ids(0))
        Assert.Equal("pw-root", CStr(root("Password")))
        Assert.Equal("\Heartbeat " & u, CStr(root("CombinedTreePath")))
        Assert.Equal(hostName, CStr(root("HostName")))
        Assert.Equal("Linux " & u, CStr(root("AccountType")))
        Assert.Equal(CStr(scriptID), CStr(root("ScriptID")))
        Assert.True(CBool(Api.Exec("SELECT AccountHeartbeatInProgress FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID)))

        AgentPost("api/RemoteAgentHeartbeat/Accounts", siteID, key, due.Select(Function(a) New With {
            .PasswordID = CInt(a("PasswordID")), .PasswordListID = CInt(a("PasswordListID")), .UserName = CStr(a("UserName")), .CombinedTreePath = CStr(a("CombinedTreePath")),
            .HeartbeatStatus = If(CStr(a("UserName")) = "root", "True", "False"), .ScriptResults = If(CStr(a("UserName")) = "root", "", "Access denied"),
            .HostID = CStr(a("HostID")), .HostName = CStr(a("HostName")), .AccountType = CStr(a("AccountType")), .UnknownError = "False"}).ToArray(), "00:00:07")

        Dim stored = Api.Query("SELECT PasswordID, HeartbeatStatus, HeartbeatPoll, DATEDIFF(hour, NextAgentSchedule, GETDATE()) AS Behind FROM [Passwords] WHERE PasswordListID = @l ORDER BY PasswordID", "@l", listID)
        Assert.True(CBool(stored.Rows(0)("HeartbeatStatus")))
        Assert.False(CBool(stored.Rows(1)("HeartbeatStatus")))
        For Each row As DataRow In stored.Rows
            Assert.NotEqual(DBNull.Value, row("HeartbeatPoll"))
            ' The schedule moves one day on from where it was, so the account is still due.
            Assert.InRange(CInt(row("Behind")), 47, 48)
        Next
        Dim audits = Api.Query("SELECT PasswordID, Activity, Description, SiteID FROM [Auditing] WHERE PasswordListID = @l AND Activity LIKE 'Password Validation%' ORDER BY PasswordID", "@l", listID)
        Assert.Equal(2, audits.Rows.Count)
        Assert.Equal("Password Validation Successful", audits.Rows(0)("Activity"))
        Assert.Equal("Password Validation Failed", audits.Rows(1)("Activity"))
        Assert.EndsWith("on Host " & hostName & ". Error = Access denied", CStr(audits.Rows(1)("Description")))
        Assert.Equal(siteID, CInt(audits.Rows(0)("SiteID")))
        Dim site = Api.Query("SELECT AccountHeartbeatInProgress, AccountHeartbeatDuration FROM [SiteLocations] WHERE SiteID = @s", "@s", siteID).Rows(0)
        Assert.False(CBool(site("AccountHeartbeatInProgress")))
        Assert.Equal("00:00:07", site("AccountHeartbeatDuration"))
    End Sub

End Class
