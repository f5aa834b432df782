Imports Newtonsoft.Json.Linq
Imports System.Net

''' <summary>
''' Hosts (read, add, delete), Remote Desktop Manager data, the remote session launcher and key, and
''' the remote session web proxy, through HTTP against the started program.
''' </summary>
Public Class HostsTests
    ''' <summary>
    ''' The plain-text key the tests send. WithHostsKey stores it encrypted as the system-wide Hosts
    ''' key, and KeyHeader puts it in the APIKey header.
    ''' </summary>
    Private Const HostsKey As String = "hostskey-test-1"

    ''' <summary>
    ''' Ten hex digits from a GUID, appended to names so each run's hosts, sites and lists can be
    ''' found by suffix and do not collide with existing rows.
    ''' </summary>
    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Defaults to the valid key; tests pass another string to get a refused request.
    ''' </summary>
    Private Shared Function KeyHeader(Optional key As String = HostsKey) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", key}}
    End Function

    ''' <summary>Runs a test with the system-wide Hosts API key set, then puts the old value back.</summary>
    Private Shared Sub WithHostsKey(test As Action)
        ' Read raw, so the Finally block writes back exactly what was stored, NULL included.
        Dim old = Api.Exec("SELECT HostsAPIKey FROM [SystemSettings]")
        ' The setting holds the AES encryption of the key, while requests carry the plain text.
        Api.Exec("UPDATE [SystemSettings] SET HostsAPIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt(HostsKey))
        Try
            test()
        Finally
            ' Restored in Finally, so a failed assertion does not leave the test key in place for
            ' other tests.
            Api.Exec("UPDATE [SystemSettings] SET HostsAPIKey = @k", "@k", old)
        End Try
    End Sub

    ''' <summary>
    ''' The anonymous object becomes the JSON body, so a property left out is absent from the
    ''' request rather than empty. When headers is Nothing, the valid key header is used.
    ''' </summary>
    Private Shared Function PostHost(fields As Object, Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Return Api.Send("POST", "api/hosts", JObject.FromObject(fields).ToString(), If(headers, KeyHeader()))
    End Function

    ''' <summary>
    ''' Folder rows live in the Hosts table with Folder and HostsFilter set and SiteID 0. They carry
    ''' the criteria that new hosts are matched against: host type, operating system, database
    ''' server type, host name match and tag match. SCOPE_IDENTITY returns the new row's id.
    ''' </summary>
    Private Shared Function AddFolder(name As String, hostType As String, operatingSystem As String, databaseServerType As String, hostNameMatch As String, tagMatch As String) As Integer
        Return CInt(Api.Exec("INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, DatabaseServerType, SiteID, Folder, HostsFilter, HostNameMatch, TagMatch) VALUES (@n, @t, @o, @d, 0, 1, 1, @h, @g); SELECT SCOPE_IDENTITY()",
                             "@n", name, "@t", hostType, "@o", operatingSystem, "@d", databaseServerType, "@h", hostNameMatch, "@g", tagMatch))
    End Function

    ''' <summary>
    ''' The folders a host was placed in, read from its HostsTreeViewState rows as parent ids in
    ''' ascending order.
    ''' </summary>
    Private Shared Function Folders(hostID As Integer) As List(Of Integer)
        Return Api.Query("SELECT ParentHostID FROM [HostsTreeViewState] WHERE HostID = @h ORDER BY ParentHostID", "@h", hostID).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList()
    End Function

    <Fact>
    Public Sub ReadHosts_FiltersByNameTypeOperatingSystemAndSite()
        WithHostsKey(
            Sub()
                Dim u = Unique()
                ' A new site, so one host can be filtered by SiteID and SiteLocation while the
                ' other keeps the default.
                Dim siteID = CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation) VALUES (@s); SELECT SCOPE_IDENTITY()", "@s", "Site " & u))
                ' No SiteID is sent for this host; the reads below expect it under the site named
                ' Internal.
                Assert.Equal(HttpStatusCode.Created, PostHost(New With {.HostName = "web" & u, .HostType = "Windows", .OperatingSystem = "Windows " & u, .RemoteConnectionPortNumber = "",
                                                                      .Tag = "", .Title = "", .DatabaseServerType = "MySQL"}).StatusCode)
                ' Its tag equals the other host's name, so a HostName search for that name finds
                ' both.
                Assert.Equal(HttpStatusCode.Created, PostHost(New With {.HostName = "app" & u, .HostType = "Linux", .OperatingSystem = "Ubuntu " & u, .RemoteConnectionPortNumber = "",
                                                                      .Tag = "web" & u, .Title = "", .SiteID = CStr(siteID)}).StatusCode)

                ' Maps each returned host to "name@site". A 404 means no match and becomes an
                ' empty array; any other status than 200 fails. The arrays are compared in order,
                ' so the checks rely on the app host coming back before the web host.
                Dim names = Function(query As String) As String()
                                Dim r = Api.Send("GET", "api/hosts?" & query, Nothing, KeyHeader())
                                If r.StatusCode = HttpStatusCode.NotFound Then Return {}
                                Assert.Equal(HttpStatusCode.OK, r.StatusCode)
                                Return JArray.Parse(Api.Body(r)).Select(Function(h) CStr(h("HostName")) & "@" & CStr(h("SiteLocation"))).ToArray()
                            End Function

                ' HostName matches the name or the tag.
                Assert.Equal({"app" & u & "@Site " & u, "web" & u & "@Internal"}, names("HostName=web" & u))
                ' HostName matches part of a name: u alone matches both hosts, and HostType
                ' narrows the result to the Linux one.
                Assert.Equal({"app" & u & "@Site " & u}, names("HostName=" & u & "&HostType=Linux"))
                ' The space in the operating system is URL-encoded as %20.
                Assert.Equal({"web" & u & "@Internal"}, names("OperatingSystem=Windows%20" & u))
                Assert.Equal({"app" & u & "@Site " & u}, names("HostName=" & u & "&SiteID=" & siteID))
                Assert.Equal({"app" & u & "@Site " & u}, names("HostName=" & u & "&SiteLocation=Site%20" & u))
                ' The host without a site matches SiteLocation=Internal.
                Assert.Equal({"web" & u & "@Internal"}, names("HostName=" & u & "&SiteLocation=Internal"))
                ' DatabaseServerType takes a comma-separated list and matches any entry in it;
                ' only the MySQL host qualifies.
                Assert.Equal({"web" & u & "@Internal"}, names("HostName=" & u & "&DatabaseServerType=Oracle,MySQL"))
                ' No host has type Router, so the 404 turns into an empty result.
                Assert.Empty(names("HostName=" & u & "&HostType=Router"))

                ' Ordered by name, so row 0 is the app host with the site and row 1 the web host
                ' without one.
                Dim stored = Api.Query("SELECT HostName, SiteID, NextAgentSchedule, HeartbeatHour, HeartbeatMinute FROM [Hosts] WHERE HostName LIKE @n ORDER BY HostName", "@n", "%" & u)
                Assert.Equal(2, stored.Rows.Count)
                Assert.Equal(siteID, CInt(stored.Rows(0)("SiteID")))
                ' The host on a non-zero site gets a first agent schedule; the one on site 0,
                ' checked below, has none.
                Assert.NotEqual(DBNull.Value, stored.Rows(0)("NextAgentSchedule"))
                ' The first heartbeat falls at the host's heartbeat time of day.
                Assert.Equal(New TimeSpan(CInt(stored.Rows(0)("HeartbeatHour")), CInt(stored.Rows(0)("HeartbeatMinute")), 0), CDate(stored.Rows(0)("NextAgentSchedule")).TimeOfDay)
                Assert.Equal(DBNull.Value, stored.Rows(1)("NextAgentSchedule"))
            End Sub)
    End Sub

    <Fact>
    Public Sub AddHost_StoresHostsPlacesThemInFoldersAndRefusesDuplicate()
        WithHostsKey(
            Sub()
                Dim u = Unique()
                ' Catches hosts by tag and by the database server type SQL Server.
                Dim byTag = AddFolder("tagfolder" & u, "", "", "SQL Server", "", "tag" & u)
                ' Catches Linux hosts whose names match "lin" & u.
                Dim byType = AddFolder("typefolder" & u, "Linux", "", "", "lin" & u, "")
                ' Catches any host type running "Debian " & u.
                Dim byOS = AddFolder("osfolder" & u, "All Host Types", "Debian " & u, "", "", "")
                ' Intersecting with these ids ignores folders that other tests or existing data
                ' created.
                Dim mine = {byTag, byType, byOS}

                ' A lower-case "sql server" and no RemoteConnectionType: the response shows the
                ' type normalised and the Windows defaults RDP and 3389 filled in.
                Dim r1 = PostHost(New With {.HostName = "win" & u & ".corp.local", .HostType = "Windows", .OperatingSystem = "Windows Server", .DatabaseServerType = "sql server",
                                            .SQLInstanceName = "INST" & u, .RemoteConnectionPortNumber = "", .Tag = "prod tag" & u, .Title = "Win " & u, .VirtualMachine = False})
                Assert.Equal(HttpStatusCode.Created, r1.StatusCode)
                Dim h1 = JObject.Parse(Api.Body(r1))
                ' A Linux host with site "0" and VirtualMachineType "vmware". The response shows
                ' SSH on port 22, and the stored row has the type as VMware.
                Dim r2 = PostHost(New With {.HostName = "lin" & u, .HostType = "Linux", .OperatingSystem = "Debian " & u, .RemoteConnectionPortNumber = "",
                                            .Tag = "", .Title = "", .SiteID = "0", .VirtualMachineType = "vmware"})
                Assert.Equal(HttpStatusCode.Created, r2.StatusCode)
                Dim h2 = JObject.Parse(Api.Body(r2))

                Assert.Equal("SQL Server", CStr(h1("DatabaseServerType")))
                Assert.Equal("RDP", CStr(h1("RemoteConnectionType")))
                Assert.Equal("3389", CStr(h1("RemoteConnectionPortNumber")))
                ' Without a site, the host is reported under Internal.
                Assert.Equal("Internal", CStr(h1("SiteLocation")))
                Assert.Equal("SSH", CStr(h2("RemoteConnectionType")))
                Assert.Equal("22", CStr(h2("RemoteConnectionPortNumber")))

                Dim row1 = Api.Query("SELECT * FROM [Hosts] WHERE HostID = @h", "@h", CInt(h1("HostID"))).Rows(0)
                Assert.Equal("win" & u & ".corp.local", row1("HostName"))
                Assert.Equal("INST" & u, row1("SQLInstanceName"))
                ' VirtualMachine False leaves VirtualMachineType NULL, and with no site there is
                ' no agent schedule.
                Assert.Equal(False, row1("VirtualMachine"))
                Assert.Equal(DBNull.Value, row1("VirtualMachineType"))
                Assert.Equal(DBNull.Value, row1("NextAgentSchedule"))
                Dim row2 = Api.Query("SELECT * FROM [Hosts] WHERE HostID = @h", "@h", CInt(h2("HostID"))).Rows(0)
                Assert.Equal("lin" & u, row2("HostName"))
                Assert.Equal("VMware", row2("VirtualMachineType"))
                ' The port is stored as a number, although it was posted as an empty string and
                ' then filled in.
                Assert.Equal(22, CInt(row2("RemoteConnectionPortNumber")))

                ' The database host joins the folder by tag; the Linux host the folders by host type and by operating system.
                Assert.Equal({byTag}, Folders(CInt(h1("HostID"))).Intersect(mine))
                ' The Linux host meets both the type folder (Linux and name match) and the
                ' operating-system folder (Debian), but not the tag folder.
                Assert.Equal({byType, byOS}, Folders(CInt(h2("HostID"))).Intersect(mine))
                ' Adding a host writes a "Host Added" audit row that carries its HostID.
                Assert.Equal("Host Added", Api.Exec("SELECT Activity FROM [Auditing] WHERE HostID = @h", "@h", CInt(h2("HostID"))))

                ' The short name before the first dot, on the same port, site and SQL instance, is a duplicate.
                Dim dup = PostHost(New With {.HostName = "win" & u, .HostType = "Windows", .OperatingSystem = "Windows Server", .SQLInstanceName = "INST" & u,
                                             .RemoteConnectionPortNumber = "3389", .Tag = "", .Title = ""})
                ' The short name "win" & u equals the first host's name up to its first dot, with
                ' the same port 3389, site and SQL instance, so it counts as a duplicate.
                Assert.Equal(HttpStatusCode.BadRequest, dup.StatusCode)
                Assert.Contains("The Host Name 'win" & u & "' already exists", Api.Body(dup))
                ' Only the first host is stored under that name prefix.
                Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName LIKE @n", "@n", "win" & u & "%")))
                ' Posted again with an empty port and no SQL instance, the Linux host is a duplicate too.
                Assert.Equal(HttpStatusCode.BadRequest, PostHost(New With {.HostName = "lin" & u, .HostType = "Linux", .OperatingSystem = "Debian " & u, .RemoteConnectionPortNumber = "", .Tag = "", .Title = ""}).StatusCode)

                ' A host without a Title still joins the folder its name matches.
                Dim r3 = PostHost(New With {.HostName = "lin" & u & "b", .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = "", .Tag = ""})
                Assert.Equal(HttpStatusCode.Created, r3.StatusCode)
                ' Its name "lin" & u & "b" holds the type folder's name match and its operating
                ' system is plain Linux, so it joins the type folder only.
                Assert.Equal({byType}, Folders(CInt(JObject.Parse(Api.Body(r3))("HostID"))).Intersect(mine))
            End Sub)
    End Sub

    <Fact>
    Public Sub DeleteHost_RemovesHostAndItsLinks()
        WithHostsKey(
            Sub()
                Dim u = Unique()
                Dim ids As New List(Of Integer)
                ' Two hosts: the first gets links that the delete must clear, the second is
                ' deleted without a Reason.
                For Each name In {"del" & u & "a", "del" & u & "b"}
                    Dim r = PostHost(New With {.HostName = name, .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = "", .Tag = "", .Title = ""})
                    ids.Add(CInt(JObject.Parse(Api.Body(r))("HostID")))
                Next
                ' A password pointing at the host, which the delete must unlink rather than
                ' remove.
                Dim passwordID = CInt(Api.Exec("INSERT INTO [Passwords] (PasswordListID, Title, HostID) VALUES (0, @t, @h); SELECT SCOPE_IDENTITY()", "@t", "pw" & u, "@h", ids(0)))
                ' A user whose last navigation node is the host.
                Api.Exec("INSERT INTO [UserAccounts] (UserID, LastHostsNavTreeNode) VALUES (@u, @h)", "@u", "user" & u, "@h", ids(0))
                ' A tree state row for the host, which the delete must remove.
                Api.Exec("INSERT INTO [HostsTreeViewState] (HostID, ParentHostID) VALUES (@h, 0)", "@h", ids(0))

                Dim headers = KeyHeader()
                ' The Reason header ends up in the audit description.
                headers.Add("Reason", "retired")
                ' Hosts are deleted by name in the path, not by id.
                Dim response = Api.Send("DELETE", "api/hosts/del" & u & "a", Nothing, headers)
                Assert.Equal(HttpStatusCode.NoContent, response.StatusCode)

                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostID = @h", "@h", ids(0))))
                ' The password row remains, with its HostID reset to 0.
                Assert.Equal(0, CInt(Api.Exec("SELECT HostID FROM [Passwords] WHERE PasswordID = @p", "@p", passwordID)))
                ' The user's last node is reset to 0.
                Assert.Equal(0, CInt(Api.Exec("SELECT LastHostsNavTreeNode FROM [UserAccounts] WHERE UserID = @u", "@u", "user" & u)))
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [HostsTreeViewState] WHERE HostID = @h", "@h", ids(0))))
                Dim audit = Api.Query("SELECT Activity, Description FROM [Auditing] WHERE HostID = @h", "@h", ids(0))
                ' Exactly one audit row, "Host Deleted", with "Reason = retired." in its
                ' description.
                Assert.Equal(1, audit.Rows.Count)
                Assert.Equal("Host Deleted", audit.Rows(0)("Activity"))
                Assert.Contains("Reason = retired.", CStr(audit.Rows(0)("Description")))

                ' Reason is optional: the delete succeeds without it.
                Assert.Equal(HttpStatusCode.NoContent, Api.Send("DELETE", "api/hosts/del" & u & "b", Nothing, KeyHeader()).StatusCode)
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostID = @h", "@h", ids(1))))

                Dim again = Api.Send("DELETE", "api/hosts/del" & u & "b", Nothing, KeyHeader())
                ' A second delete finds nothing: 404, with the name in the message.
                Assert.Equal(HttpStatusCode.NotFound, again.StatusCode)
                Assert.Contains("HostName 'del" & u & "b' Not Found", Api.Body(again))
            End Sub)
    End Sub

    <Fact>
    Public Sub HostsKeyRules_KeySourcesAndRefusals()
        WithHostsKey(
            Sub()
                Dim u = Unique()
                ' No key, or a wrong one, is refused on every verb.
                Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/hosts?HostName=" & u).StatusCode)
                ' A wrong key in the header is refused on read, delete and add alike.
                Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/hosts?HostName=" & u, Nothing, KeyHeader("wrong")).StatusCode)
                Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("DELETE", "api/hosts/none" & u, Nothing, KeyHeader("wrong")).StatusCode)
                ' No Tag or Title and a wrong key: the key check answers 401, with a message
                ' naming the Hosts API Key.
                Dim refused = PostHost(New With {.HostName = "key" & u, .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = ""}, KeyHeader("wrong"))
                Assert.Equal(HttpStatusCode.Unauthorized, refused.StatusCode)
                Assert.Contains("Hosts API Key", Api.Body(refused))

                ' The key may come in the query string or in the posted body.
                Assert.Equal(HttpStatusCode.Created, Api.Send("POST", "api/hosts?APIKey=" & HostsKey, JObject.FromObject(New With {.HostName = "qs" & u, .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = "", .Tag = "", .Title = ""}).ToString()).StatusCode)
                ' The key inside the JSON body is accepted too.
                Assert.Equal(HttpStatusCode.Created, Api.Send("POST", "api/hosts", JObject.FromObject(New With {.HostName = "body" & u, .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = "", .Tag = "", .Title = "", .APIKey = HostsKey}).ToString()).StatusCode)
                ' A 404 rather than 401 shows that the query-string key passed and only the search
                ' found nothing.
                Assert.Equal(HttpStatusCode.NotFound, Api.Send("GET", "api/hosts?HostName=none" & u & "&APIKey=" & HostsKey).StatusCode)

                ' With PreventAPIKeyQS a query-string key is refused on writes, even a correct one; reads still take it.
                Api.Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = 1")
                Try
                    ' Refused with 403 although the key is correct, so host "qs" & u stays.
                    Assert.Equal(HttpStatusCode.Forbidden, Api.Send("DELETE", "api/hosts/qs" & u & "?APIKey=" & HostsKey).StatusCode)
                    ' Reads still accept the query-string key while the flag is set.
                    Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/hosts?HostName=qs" & u & "&APIKey=" & HostsKey).StatusCode)
                Finally
                    ' Cleared in Finally, so a failure here does not leave query-string keys
                    ' refused for later tests.
                    Api.Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = 0")
                End Try
                ' Both hosts posted with the query-string key and the body key exist; the refused
                ' delete removed nothing.
                Assert.Equal(2, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName IN (@a, @b)", "@a", "qs" & u, "@b", "body" & u)))
                ' The post refused for its wrong key stored nothing.
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName = @a", "@a", "key" & u)))
            End Sub)
    End Sub

    <Fact>
    Public Sub AddHostRules_MandatoryFieldsDefaultsAndDuplicateScope()
        WithHostsKey(
            Sub()
                Dim u = Unique()
                ' No HostName at all.
                Dim missing = PostHost(New With {.HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = ""})
                Assert.Equal(HttpStatusCode.BadRequest, missing.StatusCode)
                Assert.Contains("HostName field is mandatory", Api.Body(missing))
                ' Without RemoteConnectionPortNumber in the body the post is refused, although an
                ' empty string is accepted elsewhere.
                Assert.Equal(HttpStatusCode.BadRequest, PostHost(New With {.HostName = "np" & u, .HostType = "Linux", .OperatingSystem = "Linux"}).StatusCode)

                Dim badType = PostHost(New With {.HostName = "db" & u, .HostType = "Linux", .OperatingSystem = "Linux", .RemoteConnectionPortNumber = "", .DatabaseServerType = "Access"})
                ' A database server type outside the accepted values is refused with 403, not 400.
                Assert.Equal(HttpStatusCode.Forbidden, badType.StatusCode)
                Assert.Contains("Incorrect value detected for DatabaseServerType", Api.Body(badType))

                ' Spaces leave the stored name; a given connection type keeps only its casing mended; a virtual machine
                ' without a type takes the system-wide one; a non-zero site gets a next agent schedule.
                Dim oldVMType = Api.Exec("SELECT VirtualMachineType FROM [SystemSettings]")
                ' Sets a known system-wide virtual machine type for the host below to inherit.
                Api.Exec("UPDATE [SystemSettings] SET VirtualMachineType = 'HyperV'")
                ' Declared outside Try, so the response is still in scope after the setting is
                ' restored.
                Dim r As HttpResponseMessage
                Try
                    ' Posted with a space in the name, a lower-case connection type, site 7 and
                    ' virtual machine on without a type.
                    r = PostHost(New With {.HostName = "my host" & u, .HostType = "Switch", .OperatingSystem = "IOS", .RemoteConnectionType = "vnc", .RemoteConnectionPortNumber = "5900",
                                           .Tag = "", .Title = "", .SiteID = "7", .SQLInstanceName = "I" & u, .VirtualMachine = True, .SessionRecording = True})
                Finally
                    ' Restored before the assertions run; the host already took the value when it
                    ' was added.
                    Api.Exec("UPDATE [SystemSettings] SET VirtualMachineType = @v", "@v", oldVMType)
                End Try
                Assert.Equal(HttpStatusCode.Created, r.StatusCode)
                Dim host = JObject.Parse(Api.Body(r))
                ' "my host" & u is stored as "myhost" & u.
                Assert.Equal("myhost" & u, CStr(host("HostName")))
                Assert.Equal("VNC", CStr(host("RemoteConnectionType")))
                Dim row = Api.Query("SELECT * FROM [Hosts] WHERE HostID = @h", "@h", CInt(host("HostID"))).Rows(0)
                ' The given port 5900 is kept instead of a default for VNC.
                Assert.Equal(5900, CInt(row("RemoteConnectionPortNumber")))
                Assert.Equal(True, row("SessionRecording"))
                ' Inherited from the system setting, because no VirtualMachineType was sent.
                Assert.Equal("HyperV", row("VirtualMachineType"))
                ' The schedule is set because the site is non-zero, and it lies within the last
                ' minute or later.
                Assert.True(CDate(row("NextAgentSchedule")) > DateTime.Now.AddMinutes(-1))

                ' The same name on another port or SQL instance is not a duplicate; on the same ones it is.
                Assert.Equal(HttpStatusCode.Created, PostHost(New With {.HostName = "myhost" & u, .HostType = "Switch", .OperatingSystem = "IOS", .RemoteConnectionPortNumber = "22", .Tag = "", .Title = "", .SiteID = "7", .SQLInstanceName = "I" & u}).StatusCode)
                ' Same port 5900 but instance J: not a duplicate.
                Assert.Equal(HttpStatusCode.Created, PostHost(New With {.HostName = "myhost" & u, .HostType = "Switch", .OperatingSystem = "IOS", .RemoteConnectionPortNumber = "5900", .Tag = "", .Title = "", .SiteID = "7", .SQLInstanceName = "J" & u}).StatusCode)
                Assert.Equal(HttpStatusCode.BadRequest, PostHost(New With {.HostName = "myhost" & u, .HostType = "Switch", .OperatingSystem = "IOS", .RemoteConnectionPortNumber = "5900", .Tag = "", .Title = "", .SiteID = "7", .SQLInstanceName = "I" & u}).StatusCode)
                ' The three created hosts all share the stored name.
                Assert.Equal(3, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName = @n", "@n", "myhost" & u)))
                ' Neither refused post stored anything.
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Hosts] WHERE HostName IN (@a, @b)", "@a", "np" & u, "@b", "db" & u)))
            End Sub)
    End Sub

    ''' <summary>A password list with its own API key, made through the stand-in as the program stores it.</summary>
    Private Shared Function AddList(name As String, treePath As String, key As String, Optional privateList As Boolean = False) As Integer
        ' The list is inserted first, so its identity can be embedded in the encrypted key values.
        Dim id = CInt(Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath, ImageFileName, PrivatePasswordList) VALUES (@n, @d, @t, 'list.png', @p); SELECT SCOPE_IDENTITY()",
                               "@n", name, "@d", "about " & name, "@t", treePath, "@p", privateList))
        ' Both values are AES-encrypted with the list id before the "¿" separator, the same shape
        ' AddKeyedPassword uses for users. The authorised-calls flags are written as given.
        Api.Exec("UPDATE [PasswordLists] SET APIKey = @k, AuthorisedAPICalls = @c WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(id & "¿" & key),
                 "@c", Passwordstate.Crypto.AES_Encrypt(id & "¿True:True:True:True:False:False"), "@id", id)
        Return id
    End Function

    ''' <summary>
    ''' Inserts a password with an optional domain id and deleted flag and returns its identity.
    ''' </summary>
    Private Shared Function AddPassword(listID As Integer, title As String, userName As String, Optional domainID As Integer = 0, Optional deleted As Boolean = False) As Integer
        Return CInt(Api.Exec("INSERT INTO [Passwords] (PasswordListID, Title, UserName, Description, ADDomainID, Deleted) VALUES (@l, @t, @u, @d, @a, @x); SELECT SCOPE_IDENTITY()",
                             "@l", listID, "@t", title, "@u", userName, "@d", "for " & title, "@a", domainID, "@x", deleted))
    End Function

    ''' <summary>
    ''' Sends the key in the APIKey header, with no body.
    ''' </summary>
    Private Shared Function RdmGet(url As String, key As String) As HttpResponseMessage
        Return Api.Send("GET", url, Nothing, KeyHeader(key))
    End Function

    <Fact>
    Public Sub RemoteDesktopManager_KeyTypeListsAndPasswords()
        Dim u = Unique()
        ' One key per list, so each list's key can be tried against the other.
        Dim keyA = "rdmA" & u, keyB = "rdmB" & u
        Dim listA = AddList("RDM A " & u, "\", keyA)
        Dim listB = AddList("RDM B " & u, "\Ops", keyB)
        ' A domain whose NetBIOS name should prefix the user name of the password assigned to it.
        Dim domainID = CInt(Api.Exec("INSERT INTO [ADDomains] (ADDomainNetBIOS) VALUES (@n); SELECT SCOPE_IDENTITY()", "@n", "DOM" & u))
        ' List A gets two live passwords, added out of title order, and one deleted one; list B
        ' gets one password.
        AddPassword(listA, "b-server", "admin", domainID)
        AddPassword(listA, "a-server", "root@host")
        AddPassword(listA, "c-gone", "old", 0, True)
        AddPassword(listB, "switch", "netadmin")

        ' ReturnKeyType=1 reports which kind of key was sent: a list's own key here, the
        ' system-wide key next.
        Assert.Equal("Password List", CStr(JObject.Parse(Api.Body(RdmGet("api/remotedesktopmanager?ReturnKeyType=1", keyA)))("APIKeyType")))
        Assert.Equal("System Settings", CStr(JObject.Parse(Api.Body(RdmGet("api/remotedesktopmanager?ReturnKeyType=1", Api.SystemKey)))("APIKeyType")))

        ' A list's key sees its own list only, with the list name on its tree path.
        Dim lists = JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager", keyB)))
        ' List B's key sees only list B; its TreePath "\Ops" comes back with the list name
        ' appended.
        Assert.Equal(1, lists.Count)
        Assert.Equal(listB, CInt(lists(0)("PasswordListID")))
        Assert.Equal("\Ops\RDM B " & u, CStr(lists(0)("TreePath")))
        Dim all = JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager", Api.SystemKey)))
        ' Filtered to this run's lists by the u suffix and sorted ordinally on both sides, so
        ' other lists and the response order do not matter. List A on the root path "\" gives
        ' "\RDM A " & u.
        Assert.Equal({"\RDM A " & u, "\Ops\RDM B " & u}.OrderBy(Function(x) x, StringComparer.Ordinal),
                     all.Where(Function(l) CStr(l("PasswordList")).EndsWith(u)).Select(Function(l) CStr(l("TreePath"))).OrderBy(Function(x) x, StringComparer.Ordinal))

        ' The passwords of a list, by title, without deleted ones; a domain account gets its NetBIOS prefix.
        Dim passwords = JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager/" & listA, keyA)))
        ' Sorted by title, a-server first, with the deleted c-gone left out.
        Assert.Equal({"a-server", "b-server"}, passwords.Select(Function(p) CStr(p("Title"))))
        ' The domain password's user name gets "DOM" & u & "\" in front; the other keeps its own.
        Assert.Equal({"root@host", "DOM" & u & "\admin"}, passwords.Select(Function(p) CStr(p("UserName"))))
        Assert.Equal({"switch"}, JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager/" & listB, keyB))).Select(Function(p) CStr(p("Title"))))
        ' The deleted password is still in the table; the read only hides it.
        Assert.Equal(3, CInt(Api.Exec("SELECT COUNT(*) FROM [Passwords] WHERE PasswordListID = @l", "@l", listA)))
    End Sub

    <Fact>
    Public Sub RemoteDesktopManagerRules_KeysAndEmptyResults()
        Dim u = Unique()
        Dim keyA = "rdmC" & u
        ' An ordinary list with one password, a private list and a list with no passwords.
        Dim listA = AddList("RDM C " & u, "\", keyA)
        Dim privateList = AddList("RDM P " & u, "\", "rdmP" & u, True)
        Dim emptyList = AddList("RDM E " & u, "\", "rdmE" & u)
        AddPassword(listA, "one", "user")
        ' A list with an empty key is passed over.
        Api.Exec("UPDATE [PasswordLists] SET APIKey = '' WHERE PasswordListID = @id", "@id", AddList("RDM Z " & u, "\", ""))

        ' An unknown key is still answered with a body that names its type "Invalid Key".
        Assert.Equal("Invalid Key", CStr(JObject.Parse(Api.Body(RdmGet("api/remotedesktopmanager?ReturnKeyType=1", "wrong" & u)))("APIKeyType")))
        ' The key may also come in the query string.
        Assert.Equal("Password List", CStr(JObject.Parse(Api.Body(Api.Send("GET", "api/remotedesktopmanager?ReturnKeyType=1&APIKey=" & keyA)))("APIKeyType")))

        ' Listing with an unknown key is refused.
        Assert.Equal(HttpStatusCode.Unauthorized, RdmGet("api/remotedesktopmanager", "wrong" & u).StatusCode)
        ' Another list's key, a wrong key or none is refused for a list's passwords; the system-wide key is taken.
        Assert.Equal(HttpStatusCode.Unauthorized, RdmGet("api/remotedesktopmanager/" & listA, "rdmE" & u).StatusCode)
        ' No key at all is refused as well.
        Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/remotedesktopmanager/" & listA).StatusCode)
        ' The system-wide key reaches any list's passwords.
        Assert.Equal(HttpStatusCode.OK, RdmGet("api/remotedesktopmanager/" & listA, Api.SystemKey).StatusCode)
        Dim empty = RdmGet("api/remotedesktopmanager/" & emptyList, "rdmE" & u)
        ' The empty list's own key is valid, so the answer is 404 with "No Passwords found" rather
        ' than 401.
        Assert.Equal(HttpStatusCode.NotFound, empty.StatusCode)
        Assert.Contains("No Passwords found", Api.Body(empty))

        ' The system-wide key lists shared lists only; a private list's own key still reaches it.
        Dim all = JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager", Api.SystemKey)))
        ' The private list is absent from the system key's listing.
        Assert.DoesNotContain(all, Function(l) CInt(l("PasswordListID")) = privateList)
        ' Its own key lists it, as the first entry.
        Assert.Equal(privateList, CInt(JArray.Parse(Api.Body(RdmGet("api/remotedesktopmanager", "rdmP" & u)))(0)("PasswordListID")))
        ' The two refusals for list A's passwords, wrong key and no key, each leave a failed-call
        ' audit row naming its PasswordListID. The check is "at least two", since other rows may
        ' match.
        Assert.True(CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE @d", "@d", "%PasswordListID '" & listA & "'%")) >= 2)
    End Sub

    ''' <summary>
    ''' Sends the session id in an ID header, or no header for Nothing. A missing session still
    ''' returns 200; the caller checks the text.
    ''' </summary>
    Private Shared Function Launch(id As String) As String
        Dim headers As New Dictionary(Of String, String)
        If id IsNot Nothing Then headers.Add("ID", id)
        Dim r = Api.Send("POST", "api/remotesessionlauncher", "", headers)
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return CStr(JObject.Parse(Api.Body(r))("LaunchParameters"))
    End Function

    <Fact>
    Public Sub RemoteSessionLauncher_HandsOutParametersOnce()
        Dim u = Unique()
        ' Each session is stored under the HMAC of its id, with AES-encrypted launch data. The
        ' endpoint must therefore hash the ID header to find the row and decrypt the data.
        Dim sessions = {"sess1" & u, "sess2" & u}
        For Each id In sessions
            Api.Exec("INSERT INTO [RSLTemp] (GUID, RSLData) VALUES (@g, @d)", "@g", Passwordstate.Crypto.GenerateHMACHash(id), "@d", Passwordstate.Crypto.AES_Encrypt("host=" & id & ";user=admin"))
        Next

        ' Each launch returns the decrypted parameters of its own session.
        Assert.Equal("host=" & sessions(0) & ";user=admin", Launch(sessions(0)))
        Assert.Equal("host=" & sessions(1) & ";user=admin", Launch(sessions(1)))
        For Each id In sessions
            ' Each row is gone after its launch, so the parameters are handed out once.
            Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [RSLTemp] WHERE GUID = @g", "@g", Passwordstate.Crypto.GenerateHMACHash(id))))
        Next

        ' A second launch with the same ID, an unknown ID or none finds nothing.
        Assert.Equal("No Remote Session Credentials found.", Launch(sessions(0)))
        ' An id that was never stored gets the same answer.
        Assert.Equal("No Remote Session Credentials found.", Launch("unknown" & u))
        ' With no ID header at all, the answer is the same too.
        Assert.Equal("No Remote Session Credentials found.", Launch(Nothing))
    End Sub

    ''' <summary>A user with a remote session API key, and a password whose list has a Private Key generic field.</summary>
    Private Shared Function AddKeyedPassword(u As String, userID As String, apiKey As String, field As Integer, encrypted As Boolean, privateKey As String) As Integer
        ' The user is created only once, so calls sharing a userID share one user and key. The key
        ' is stored as the AES encryption of the user id, "¿" and the key.
        If CInt(Api.Exec("SELECT COUNT(*) FROM [UserAccounts] WHERE UserID = @u", "@u", userID)) = 0 Then
            Api.Exec("INSERT INTO [UserAccounts] (UserID, RemoteSessionAPIKey) VALUES (@u, @k)", "@u", userID, "@k", Passwordstate.Crypto.AES_Encrypt(userID & "¿" & apiKey))
        End If
        ' A separate list per generic field number, so each password's field settings stand alone.
        Dim listID = AddList("RSK " & field & " " & u, "\", "rsk" & field & u)
        ' The settings string for GenericField{field} ends in the encrypted flag, written as True
        ' or False.
        Api.Exec("INSERT INTO [PasswordListColumnSettings] (PasswordListID, GenericField" & field & "_Settings) VALUES (@l, @s)", "@l", listID, "@s", "Key;1;Private Key;0;0;0;0;" & encrypted.ToString())
        Dim passwordID = AddPassword(listID, "ssh " & field, "root")
        ' Gives this user 'V' on the list, the right the key endpoint checks.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, Permissions) VALUES (@l, @u, 'V')", "@l", listID, "@u", userID)
        ' An encrypted value is the hex of AES over the password id, "¿" and the key, so it
        ' carries the id of its own password. A plain value is stored as given.
        Dim value = If(encrypted, Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt(passwordID & "¿" & privateKey)), privateKey)
        Api.Exec("UPDATE [Passwords] SET GenericField" & field & " = @v WHERE PasswordID = @p", "@v", value, "@p", passwordID)
        Return passwordID
    End Function

    Private Shared Function PostSessionKey(userID As String, passwordID As Integer, apiKey As String) As HttpResponseMessage
        ' Builds the JSON body: UserID passed through XOREncryption, PasswordID as a string, and
        ' APIKey. Passing Nothing for userID or apiKey omits that property, which tests use to get
        ' the "not specified" answers. No headers are sent.
        Dim body As New JObject()
        If userID IsNot Nothing Then body("UserID") = Passwordstate.Crypto.XOREncryption("9119", userID)
        body("PasswordID") = CStr(passwordID)
        If apiKey IsNot Nothing Then body("APIKey") = apiKey
        Return Api.Send("POST", "api/remotesessionkey", body.ToString())
    End Function

    <Fact>
    Public Sub RemoteSessionKey_ReturnsThePrivateKeyOfAPassword()
        Dim u = Unique()
        ' A domain-style user; both passwords below use the same user and key.
        Dim userID = "DOM\rsk" & u
        ' Field 1 holds an encrypted key, field 4 a plain one.
        Dim first = AddKeyedPassword(u, userID, "rskey" & u, 1, True, "-----KEY ONE " & u)
        Dim second = AddKeyedPassword(u, userID, "rskey" & u, 4, False, "-----KEY TWO " & u)

        Dim r1 = PostSessionKey(userID, first, "rskey" & u)
        Assert.Equal(HttpStatusCode.OK, r1.StatusCode)
        ' The encrypted field comes back decrypted.
        Assert.Equal("-----KEY ONE " & u, CStr(JObject.Parse(Api.Body(r1))("Key")))
        Dim r2 = PostSessionKey(userID, second, "rskey" & u)
        Assert.Equal(HttpStatusCode.OK, r2.StatusCode)
        Assert.Equal("-----KEY TWO " & u, CStr(JObject.Parse(Api.Body(r2))("Key")))
        ' Returning the plain key leaves the stored field unchanged.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Passwords] WHERE PasswordID = @p AND GenericField4 = @v", "@p", second, "@v", "-----KEY TWO " & u)))

        ' Rights through a security group on the password itself serve as well as the user's own on its list.
        Api.Exec("DELETE FROM [PasswordListsACL] WHERE UserID = @u", "@u", userID)
        ' A security group with the user in it, given 'V' on the first password only.
        Dim group = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName) VALUES (@n); SELECT SCOPE_IDENTITY()", "@n", "rsk group " & u))
        Api.Exec("INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (@g, @u)", "@g", group, "@u", userID)
        Api.Exec("INSERT INTO [PasswordsACL] (PasswordID, SecurityGroupID, Permissions) VALUES (@p, @g, 'V')", "@p", first, "@g", group)
        ' With the list right removed, the group's right on the first password is enough.
        Assert.Equal(HttpStatusCode.OK, PostSessionKey(userID, first, "rskey" & u).StatusCode)
        ' The second password now has neither a list right nor a group right, so the answer is
        ' 404.
        Assert.Equal(HttpStatusCode.NotFound, PostSessionKey(userID, second, "rskey" & u).StatusCode)
    End Sub

    <Fact>
    Public Sub RemoteSessionKeyRules_RefusesMissingOrWrongKeys()
        Dim u = Unique()
        Dim userID = "rsu" & u
        ' The key sits in field 2, encrypted.
        Dim passwordID = AddKeyedPassword(u, userID, "rskey" & u, 2, True, "KEY " & u)

        Dim wrong = PostSessionKey(userID, passwordID, "other" & u)
        Assert.Equal(HttpStatusCode.Unauthorized, wrong.StatusCode)
        ' A wrong key for an existing user: 401, naming the user.
        Assert.Contains("Remote Session Launcher API Key not valid for user '" & userID & "'", Api.Body(wrong))
        ' A user without a row is refused too.
        Assert.Equal(HttpStatusCode.Unauthorized, PostSessionKey("nobody" & u, passwordID, "rskey" & u).StatusCode)
        ' A missing APIKey or UserID is answered with which one is missing; the status is not
        ' checked.
        Assert.Contains("APIKey not specified", Api.Body(PostSessionKey(userID, passwordID, Nothing)))
        Assert.Contains("UserID not specified", Api.Body(PostSessionKey(Nothing, passwordID, "rskey" & u)))
        ' PasswordID 0 finds no password: 404.
        Assert.Equal(HttpStatusCode.NotFound, PostSessionKey(userID, 0, "rskey" & u).StatusCode)
        ' Another user's valid key does not reach a password that only this user may see.
        Api.Exec("INSERT INTO [UserAccounts] (UserID, RemoteSessionAPIKey) VALUES (@u, @k)", "@u", "other" & userID, "@k", Passwordstate.Crypto.AES_Encrypt("other" & userID & "¿" & "otherkey" & u))
        ' The other user's key is valid but grants no right on this password: 404, not 401.
        Assert.Equal(HttpStatusCode.NotFound, PostSessionKey("other" & userID, passwordID, "otherkey" & u).StatusCode)

        ' A stored field whose inner PasswordID is another password's is a data integrity error.
        Api.Exec("UPDATE [Passwords] SET GenericField2 = @v WHERE PasswordID = @p", "@v", Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt("0¿KEY")), "@p", passwordID)
        Dim integrity = PostSessionKey(userID, passwordID, "rskey" & u)
        ' The field now holds an encrypted value whose inner id is 0, not this password's id, so
        ' it is rejected with 400.
        Assert.Equal(HttpStatusCode.BadRequest, integrity.StatusCode)
        Assert.Contains("data integrity issue", Api.Body(integrity))
    End Sub

    Private Shared Function Stamp(value As String) As String
        ' The hex of the AES encryption, the form the proxy route takes for its path and p2
        ' values.
        Return Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt(value))
    End Function

    Private Shared Function Proxy(url As String) As String
        ' Any status other than 200 fails the test.
        Dim r = Api.Send("GET", url)
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        ' The body is read as a JSON token, so a JSON string comes back without quotes.
        Return CStr(JToken.Parse(Api.Body(r)))
    End Function

    <Fact>
    Public Sub RemoteSessionWebProxy_DecryptsWithinWindowAndEndsRecordings()
        Dim u = Unique()
        ' Captured once, so all timestamps and the end-time check share one reference.
        Dim now = DateTime.Now
        ' The current time, formatted to the second, is accepted, and p2 comes back decrypted.
        Assert.Equal("host=a" & u, Proxy("api/rslwebproxy/" & Stamp(now.ToString("yyyy-MM-dd HH:mm:ss")) & "?p2=" & Stamp("host=a" & u)))
        ' Five seconds old is still inside the window.
        Assert.Equal("host=b" & u, Proxy("api/rslwebproxy/" & Stamp(now.AddSeconds(-5).ToString("yyyy-MM-dd HH:mm:ss")) & "?p2=" & Stamp("host=b" & u)))
        ' Thirty seconds old is refused with "Bad Timestamp", still in a 200 body.
        Assert.Equal("Bad Timestamp", Proxy("api/rslwebproxy/" & Stamp(now.AddSeconds(-30).ToString("yyyy-MM-dd HH:mm:ss")) & "?p2=" & Stamp("host=c" & u)))

        ' 1 hour, 2 minutes and 3 seconds before now.
        Dim started = now.AddHours(-1).AddMinutes(-2).AddSeconds(-3)
        ' Dropping the fraction of a second makes the stored start a whole second. The elapsed
        ' time is then 01:02:03 plus that fraction and the request's delay, which is why three
        ' values are accepted below.
        started = New DateTime(started.Ticks - started.Ticks Mod TimeSpan.TicksPerSecond)
        ' Three recordings with the same start: a and b in progress, c finished.
        Dim ids = {"a", "b", "c"}.Select(Function(n) CInt(Api.Exec("INSERT INTO [SessionRecordings] (FileName, InProgress, StartTime) VALUES (@f, @i, @s); SELECT SCOPE_IDENTITY()",
                                                                   "@f", n & u & ".rec", "@i", n <> "c", "@s", started))).ToArray()
        For Each id In ids
            ' A plain recording id instead of a stamp returns an empty string.
            Assert.Equal("", Proxy("api/rslwebproxy/" & id))
        Next
        For Each id In ids.Take(2)
            Dim row = Api.Query("SELECT * FROM [SessionRecordings] WHERE SessionRecordingID = @i", "@i", id).Rows(0)
            Assert.Equal(False, row("InProgress"))
            ' The total time is 01:02:03 to 01:02:05, depending on the dropped fraction and the
            ' request's delay.
            Assert.Contains(CStr(row("TotalSessionTime")), {"01:02:03", "01:02:04", "01:02:05"})
            ' The end time is no earlier than one second before the captured now.
            Assert.True(CDate(row("EndTime")) >= now.AddSeconds(-1))
        Next
        ' A recording that is not in progress is left as it was.
        Dim done = Api.Query("SELECT * FROM [SessionRecordings] WHERE SessionRecordingID = @i", "@i", ids(2)).Rows(0)
        ' The finished recording gets no end time and no total.
        Assert.Equal(DBNull.Value, done("EndTime"))
        Assert.Equal(DBNull.Value, done("TotalSessionTime"))
    End Sub
End Class
