Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Security.Principal

''' <summary>
''' Security groups (POST api/securitygroup): a group is added only when the domain's directory holds
''' a group of that name, searched over LDAP (stubs/DirectoryServices) in slapd (stubs/Ldap), which
''' start.sh runs on 127.0.0.1 at LDAP_PORT as the Active Directory domain dc=corp,dc=test.
''' </summary>
Public Class SecurityGroupTests
    ''' <summary>
    ''' The key in plain text, as requests send it; WithGroupsKey stores it in SystemSettings
    ''' through AES_Encrypt, and the refusal tests send a missing or different key against it.
    ''' </summary>
    Private Const GroupsKey As String = "groupskey-test-1"
    ''' <summary>
    ''' Falls back to "3890" when LDAP_PORT is unset. The same port is used by ldapadd and written
    ''' into the ADDomains FQDN, so the tests and the service reach the same slapd.
    ''' </summary>
    Private Shared ReadOnly LdapPort As String = If(Environment.GetEnvironmentVariable("LDAP_PORT"), "3890")

    ''' <summary>
    ''' Takes the first 10 hex digits of a GUID in "N" form (32 digits, no hyphens). The result is
    ''' added to domain and group names so that each run's rows and directory entries differ from
    ''' earlier runs, and so that LIKE '%u%' counts match only this run.
    ''' </summary>
    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>Adds an entry to the directory as its administrator (ldapadd), objectSid given in SID text.</summary>
    Private Shared Sub AddDirectoryEntry(cn As String, objectClass As String, Optional sid As String = Nothing)
        ' Builds the LDIF with LF line ends and puts the entry directly under dc=corp,dc=test,
        ' where AddDomain's ADDomainLDAP base points. The cn is used both in the DN and as an
        ' attribute, so a cn with DN-special characters such as a comma would break the entry.
        Dim ldif = "dn: cn=" & cn & ",dc=corp,dc=test" & vbLf & "objectClass: " & objectClass & vbLf & "cn: " & cn & vbLf
        If sid IsNot Nothing Then
            ' objectSid is binary, so the SID text is parsed and written in the base64 "::" form
            ' of LDIF. For "S-1-5-21-a-b-c-d", BinaryLength is 8 + 4 × 5 = 28 bytes.
            Dim identifier As New SecurityIdentifier(sid)
            ' A VB array is declared by its upper bound, so BinaryLength - 1 gives exactly
            ' BinaryLength bytes.
            Dim binary(identifier.BinaryLength - 1) As Byte
            identifier.GetBinaryForm(binary, 0)
            ldif &= "objectSid:: " & Convert.ToBase64String(binary) & vbLf
        End If
        ' Binds simply (-x) as cn=admin. No -f is given, so ldapadd reads the LDIF from standard
        ' input.
        Dim info As New ProcessStartInfo("ldapadd", "-x -H ldap://127.0.0.1:" & LdapPort & "/ -D cn=admin,dc=corp,dc=test -w admin") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using ldapadd = Process.Start(info)
            ' Closing stdin ends the input; without it ldapadd would keep waiting for more LDIF
            ' and WaitForExit would not return.
            ldapadd.StandardInput.Write(ldif)
            ldapadd.StandardInput.Close()
            ' Standard error is read to its end before waiting, so the assertion message carries
            ' ldapadd's complaint, for example an entry that already exists.
            Dim errors = ldapadd.StandardError.ReadToEnd()
            ldapadd.WaitForExit()
            Assert.True(ldapadd.ExitCode = 0, errors)
        End Using
    End Sub

    ''' <summary>An ADDomains row whose FQDN is the directory on 127.0.0.1, read with the account cn=reader.</summary>
    Private Shared Sub AddDomain(netBIOS As String, Optional withReadAccount As Boolean = True)
        ' Stays 0 when there is no read account, so the domain row gets PAReadID 0.
        ' RefusesGroupsTheDirectoryLacks uses such a domain to check that it is not searched.
        Dim accountID = 0
        If withReadAccount Then
            ' SCOPE_IDENTITY returns the new PrivilegedAccounts id, which becomes the domain's
            ' PAReadID. The bind password is stored through AES_Encrypt, like the API keys.
            accountID = CInt(Api.Exec("INSERT INTO [PrivilegedAccounts] (Description, UserName, Password, AccountType) VALUES (@d, 'cn=reader,dc=corp,dc=test', @p, 'Active Directory'); SELECT SCOPE_IDENTITY()",
                                      "@d", "Read " & netBIOS, "@p", Passwordstate.Crypto.AES_Encrypt("reader")))
        End If
        ' FQDN holds host:port instead of a domain name, which sends the service to the local
        ' slapd. The NetBIOS name, made unique by Unique(), is the key that requests send as
        ' ADDomainNetBIOS.
        Api.Exec("INSERT INTO [ADDomains] (ADDomainNetBIOS, ADDomainLDAP, FQDN, LDAP, DefaultDomain, PAReadID) VALUES (@n, 'DC=corp,DC=test', @f, 1, 0, @a)",
                 "@n", netBIOS, "@f", "127.0.0.1:" & LdapPort, "@a", accountID)
    End Sub

    ''' <summary>
    ''' Runs a test with the Security Groups API key set (re-read on every call), then puts it back, and
    ''' the AD sync flag that each added group sets.
    ''' </summary>
    Private Shared Sub WithGroupsKey(test As Action)
        ' Both settings are read first because each added group sets OutOfBandADSync. Rows(0)
        ' takes it that SystemSettings has a row.
        Dim old = Api.Query("SELECT SecurityGroupsAPIKey, OutOfBandADSync FROM [SystemSettings]").Rows(0)
        Api.Exec("UPDATE [SystemSettings] SET SecurityGroupsAPIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt(GroupsKey))
        Try
            test()
        Finally
            ' Runs in Finally, so a failed assertion still puts back the previous key and sync
            ' flag.
            Api.Exec("UPDATE [SystemSettings] SET SecurityGroupsAPIKey = @k, OutOfBandADSync = @s", "@k", old("SecurityGroupsAPIKey"), "@s", old("OutOfBandADSync"))
        End Try
    End Sub

    Private Shared Function PostGroup(fields As Object) As HttpResponseMessage
        ' JObject.FromObject turns the anonymous object's property names into JSON field names. A
        ' property left out becomes an absent field, which is how the refusal tests send a request
        ' without a key, name or domain.
        Return Api.Send("POST", "api/securitygroup", JObject.FromObject(fields).ToString())
    End Function

    <Fact>
    Public Sub AddsDirectoryGroups()
        WithGroupsKey(
            Sub()
                Dim u = Unique()
                AddDomain("CORP" & u)
                Dim readers = "Readers " & u, writers = "Writers " & u
                ' The RIDs come from two separate ranges (1000–100999 and 200000–299999), so the
                ' two SIDs always differ and the SID checks can tell the groups apart.
                Dim readersSid = "S-1-5-21-1004336348-1177238915-682003330-" & (1000 + New Random().Next(100000))
                Dim writersSid = "S-1-5-21-1004336348-1177238915-682003330-" & (200000 + New Random().Next(100000))
                AddDirectoryEntry(readers, "group", readersSid)
                AddDirectoryEntry(writers, "group", writersSid)
                Dim r = PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = readers, .Description = "Can read", .ADDomainNetBIOS = "CORP" & u})
                ' On Created the body is the stored group. ObjectSID must equal the SID text given
                ' to the directory entry, which shows the SID was read from LDAP.
                Assert.True(r.StatusCode = HttpStatusCode.Created, Api.Body(r))
                Dim group = JObject.Parse(Api.Body(r))
                Assert.Equal(readers, CStr(group("SecurityGroupName")))
                Assert.Equal(readersSid, CStr(group("ObjectSID")))
                Assert.Equal("True", CStr(group("ADSecurityGroup")))
                ' The directory matches the name whatever its case; the row keeps the name as sent.
                r = PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = writers.ToUpper(), .ADDomainNetBIOS = "CORP" & u})
                ' The upper-cased name still finds the mixed-case directory entry.
                Assert.True(r.StatusCode = HttpStatusCode.Created, Api.Body(r))

                ' The NetBIOS name is unique to this run, so exactly this test's rows come back,
                ' and ordering by id puts readers first.
                Dim rows = Api.Query("SELECT SecurityGroupID, SecurityGroupName, Description, ADSecurityGroup, ADDomainNetBIOS, ADSyncTime, ObjectSID, SiteID FROM [SecurityGroups] WHERE ADDomainNetBIOS = @n ORDER BY SecurityGroupID", "@n", "CORP" & u)
                Assert.Equal(2, rows.Rows.Count)
                Assert.Equal(CInt(group("SecurityGroupID")), CInt(rows.Rows(0)("SecurityGroupID")))
                Assert.Equal({readers, "Can read", readersSid}, {CStr(rows.Rows(0)("SecurityGroupName")), CStr(rows.Rows(0)("Description")), CStr(rows.Rows(0)("ObjectSID"))})
                ' The second post sent no Description, and its row holds an empty string.
                Assert.Equal({writers.ToUpper(), "", writersSid}, {CStr(rows.Rows(1)("SecurityGroupName")), CStr(rows.Rows(1)("Description")), CStr(rows.Rows(1)("ObjectSID"))})
                For Each row As DataRow In rows.Rows
                    Assert.True(CBool(row("ADSecurityGroup")))
                    Assert.Equal(0, CInt(row("SiteID")))
                    ' Every added group gets SiteID 0 and an ADSyncTime that is not NULL.
                    Assert.IsType(Of DateTime)(row("ADSyncTime"))
                Next
                ' Exactly one audit row must carry the readers group's wording; the user is
                ' recorded as WebAPI.
                Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Security Group Added' AND UserID = 'WebAPI' AND Description = @d",
                                              "@d", "The Web API Account (WebAPI) added the Active Directory Security Group '" & readers & "' to Passwordstate.")))
                ' Holds only until WithGroupsKey puts back the old flag.
                Assert.True(CBool(Api.Exec("SELECT OutOfBandADSync FROM [SystemSettings]")))
            End Sub)
    End Sub

    <Fact>
    Public Sub RefusesGroupsTheDirectoryLacks()
        WithGroupsKey(
            Sub()
                Dim u = Unique()
                AddDomain("CORP" & u)
                ' This domain has PAReadID 0, so the directory is never read for it.
                AddDomain("NOREAD" & u, withReadAccount:=False)
                ' A fixed SID ending in 77, checked at the end once the query-string key lets the
                ' group in.
                AddDirectoryEntry("Auditors " & u, "group", "S-1-5-21-1004336348-1177238915-682003330-77")
                ' An organizationalRole has the right cn but no objectSid, so it checks that only
                ' objects of class group are matched.
                AddDirectoryEntry("Role " & u, "organizationalRole")

                ' No entry has this name, so the answer is 404 with a message that names both the
                ' group and the domain.
                Dim missing = PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Nobody " & u, .ADDomainNetBIOS = "CORP" & u})
                Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode)
                Assert.Contains("SecurityGroupName 'Nobody " & u & "' for Domain 'CORP" & u & "' was not found in Active Directory.", Api.Body(missing))
                ' Only group objects count, the name is matched literally (a * is no wildcard), and a
                ' domain that is unknown or has no read account is not searched.
                Assert.Equal(HttpStatusCode.NotFound, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Role " & u, .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                ' "Auditors*" would match "Auditors <u>" if it were used as an LDAP wildcard.
                Assert.Equal(HttpStatusCode.NotFound, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Auditors*", .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                Assert.Equal(HttpStatusCode.NotFound, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Auditors " & u, .ADDomainNetBIOS = "NOREAD" & u}).StatusCode)
                ' OTHER<u> has no ADDomains row.
                Assert.Equal(HttpStatusCode.NotFound, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Auditors " & u, .ADDomainNetBIOS = "OTHER" & u}).StatusCode)

                ' The key and the mandatory fields are checked before the directory is searched.
                Assert.Equal(HttpStatusCode.Unauthorized, PostGroup(New With {.SecurityGroupName = "Auditors " & u, .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                ' A key that differs from the stored one is refused like a missing one.
                Assert.Equal(HttpStatusCode.Unauthorized, PostGroup(New With {.APIKey = "wrongkey", .SecurityGroupName = "Auditors " & u, .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                Assert.Equal(HttpStatusCode.BadRequest, PostGroup(New With {.APIKey = GroupsKey, .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                ' 256 characters is refused as a bad request; shorter lengths are not probed here.
                Assert.Equal(HttpStatusCode.BadRequest, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = New String("a"c, 256), .ADDomainNetBIOS = "CORP" & u}).StatusCode)
                Assert.Equal(HttpStatusCode.BadRequest, PostGroup(New With {.APIKey = GroupsKey, .SecurityGroupName = "Auditors " & u}).StatusCode)
                ' None of the refused requests stored a group or wrote an audit row, which the
                ' LIKE on this run's tag checks.
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [SecurityGroups] WHERE SecurityGroupName LIKE @n", "@n", "%" & u & "%")))
                Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Security Group Added' AND Description LIKE @n", "@n", "%" & u & "%")))

                ' The key may also come in the query string, where it takes the place of the body's.
                Dim r = Api.Send("POST", "api/securitygroup?APIKey=" & GroupsKey, JObject.FromObject(New With {.APIKey = "wrongkey", .SecurityGroupName = "Auditors " & u, .ADDomainNetBIOS = "CORP" & u}).ToString())
                Assert.True(r.StatusCode = HttpStatusCode.Created, Api.Body(r))
                ' The stored SID is the directory entry's, so the query-string key was accepted
                ' and the directory was searched although the body's key was wrong.
                Assert.Equal("S-1-5-21-1004336348-1177238915-682003330-77", CStr(Api.Exec("SELECT ObjectSID FROM [SecurityGroups] WHERE SecurityGroupName = @n", "@n", "Auditors " & u)))
            End Sub)
    End Sub
End Class
