Imports Newtonsoft.Json.Linq
Imports System.Net

''' <summary>
''' Data for the reports: a site of its own with two users, a security group, two password lists and
''' two folders holding four passwords, grants, audit rows, hosts, documents and privileged accounts,
''' all named with one tag so that each report's rows from this data can be told from other tests'.
''' </summary>
Public Class ReportData
    ''' <summary>
    ''' The tag is "rp" plus the first eight hex digits of a new GUID, ten characters per fixture
    ''' instance. Every name, title and TreePath below starts with it, and the tests pick out their
    ''' rows by searching for it and print it as "~".
    ''' </summary>
    Public ReadOnly T As String = "rp" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' These hold the identities of the rows made here, as returned by Id. They are set only in the
    ''' constructor and are read by ReportingTests to fill the report queries.
    ''' </summary>
    Public ReadOnly Site, Group, L1, L2, F1, F2, P1, P2, P3, P4, H1, H2, HF1, HF2, PA1, PA2 As Integer
    Public ReadOnly U1, U2 As String

    ''' <summary>
    ''' Rows are built in dependency order: site and policy first, since users, groups, lists and
    ''' hosts carry their ids, then lists before passwords, then passwords before the grants,
    ''' documents and accounts that point at them. Through IClassFixture xUnit makes one instance
    ''' for ReportingTests, so all its tests share these rows.
    ''' </summary>
    Public Sub New()
        Api.Init()
        U1 = T & "u1" : U2 = T & "u2"
        Site = Id("INSERT INTO [SiteLocations] (SiteLocation) VALUES (@n)", "@n", T & "site")
        ' All four lists use this one strength policy. Against it, report 22 is expected to rate
        ' "abc" Very Poor and not compliant, and the two longer mixed values Excellent.
        Dim policy = Id("INSERT INTO [PasswordStrengthPolicies] (PolicyName, MinimumLowerCaseCharacters, MinimumNumericCharacters, MinimumSymbolCharacters, MinimumUpperCaseCharacters, PreferredPasswordLength, RequiresUpperAndLowerCase, CalculationWeightings, PasswordStrengthCompliance, ComplianceMandatory) VALUES (@n, 1, 1, 1, 1, 12, 1, '25;25;25;25', 3, 0)", "@n", T & "policy")
        ' Two years back is outside every Duration window the tests pass, so p3 and p4, updated
        ' then, are absent from report 17's ten-day query.
        Dim old = DateTime.Now.AddYears(-2)
        ' Ann is enabled and expires in 20 days with ExpiryType 'Disabled'. Report 9 is expected
        ' to list her as "To Be Disabled", and report 41 to show her option as Google
        ' Authenticator.
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, Department, Office, Enabled, SiteID, LastLoginDate, ExpiryDate, ExpiryType, AuthenticationOption) VALUES (@u, 'Ann', @s, 'ann@example.com', 'IT', 'HQ', 1, @site, @d, @e, 'Disabled', '5')",
                 "@u", U1, "@s", T & "one", "@site", Site, "@d", old, "@e", DateTime.Now.AddDays(20))
        ' Bob is disabled, which makes him the only row report 8 expects, and with ExpiryType
        ' 'Deleted' he appears in report 9 as "To Be Deleted".
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, Department, Office, Enabled, SiteID, LastLoginDate, ExpiryDate, ExpiryType, AuthenticationOption) VALUES (@u, 'Bob', @s, 'bob@example.com', 'IT', 'HQ', 0, @site, @d, @e, 'Deleted', '8')",
                 "@u", U2, "@s", T & "two", "@site", Site, "@d", old, "@e", DateTime.Now.AddDays(30))
        ' Both users join the group, so a grant to the group reaches each of them; reports 6, 37,
        ' 40, 43 and 44 list or count them through it.
        Group = Id("INSERT INTO [SecurityGroups] (SecurityGroupName, Description, ADSecurityGroup, SiteID) VALUES (@n, 'report group', 0, @site)", "@n", T & "group", "@site", Site)
        For Each u In {U1, U2}
            Api.Exec("INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (@g, @u)", "@g", Group, "@u", u)
        Next
        ' A user account policy (Email Temporary Pin Code) covers U2 alone, whose own option stays in force.
        Api.Exec("INSERT INTO [UserAccountPoliciesACL] (UserAccountPolicyID, UserID, SecurityGroupID) VALUES (@p, @u, 0)", "@p", Id("INSERT INTO [UserAccountPolicies] (AuthenticationOption, Enabled, OrderIndex) VALUES ('10', 1, 1)"), "@u", U2)
        ' Roles holds 45 colon-separated flags, and Ann gets "Yes" then 44 "No". Report 6 expects
        ' her own row as Account Discovery Yes, Auditing No, so that single Yes is the Account
        ' Discovery flag.
        Api.Exec("INSERT INTO [SecurityAdmins] (UserID, SecurityGroupID, Roles) VALUES (@u, 0, @r)", "@u", U1, "@r", "Yes" & String.Concat(Enumerable.Repeat(":No", 44)))
        ' The group grant leaves UserID empty and carries the opposite flags, "No" then 44 "Yes".
        ' Report 6 expands it to one row per member: "~u1|No|Yes" and "~u2|No|Yes".
        Api.Exec("INSERT INTO [SecurityAdmins] (UserID, SecurityGroupID, Roles) VALUES ('', @g, @r)", "@g", Group, "@r", "No" & String.Concat(Enumerable.Repeat(":Yes", 44)))

        L1 = List(T & "list1", 0, policy) : L2 = List(T & "list2", 0, policy)
        ' Folder 1 makes a folder row in the same table as the lists. Report 38 expects one
        ' administrator on each, from Ann's grants below.
        F1 = List(T & "folder1", 1, policy) : F2 = List(T & "folder2", 1, policy)
        ' P1, P2: resets on, last reset and heartbeat failed, checked out; P3, P4: resets off.
        ' P1 and P3 share a password value; P1 and P2 expire soon and were updated lately.
        P1 = Pwd(L1, T & "p1", "Sh4red!Value#1", 1, DateTime.Now.AddDays(5), DateTime.Now.AddDays(-3))
        ' p2 has a value of its own, so report 19 expects only p1 and p3.
        P2 = Pwd(L1, T & "p2", "0ther!Value#22", 1, DateTime.Now.AddDays(6), DateTime.Now.AddDays(-4))
        ' p3 reuses p1's plain text. Pwd encrypts each with its own PasswordID in front, so the
        ' stored strings differ although the passwords match.
        P3 = Pwd(L2, T & "p3", "Sh4red!Value#1", 0, DateTime.Now.AddDays(90), old)
        ' "abc" is the weak value: Very Poor and non-compliant in report 22, and the only password
        ' of this data that report 35 expects.
        P4 = Pwd(L2, T & "p4", "abc", 0, DateTime.Now.AddDays(90), old)

        ' User grants leave SecurityGroupID 0. 'V' with MobileAccess 1 gives report 1 the row
        ' "~p1|~u1|Yes|||Yes|" and the same for p2, the two passwords in L1.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions, MobileAccess, AccessNotes) VALUES (@l, @u, 0, 'V', 1, 'n1')", "@l", L1, "@u", U1)
        ' Bob is admin ('A') of list2. Report 23 shows him as "Bob ~two", built from FirstName and
        ' Surname.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions, MobileAccess, AccessNotes) VALUES (@l, @u, 0, 'A', 0, 'n2')", "@l", L2, "@u", U2)
        ' Group grants use an empty UserID. With this row list1 has the group's two members as
        ' admins, so report 37 expects TotalAdministrators 2 for list1 and 1 (Bob) for list2.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions, MobileAccess, AccessNotes) VALUES (@l, '', @g, 'A', 0, 'n3')", "@l", L1, "@g", Group)
        ' Ann becomes admin of both folders, the single administrator report 38 counts on each.
        For Each f In {F1, F2}
            Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions, MobileAccess) VALUES (@l, @u, 0, 'A', 0)", "@l", f, "@u", U1)
        Next
        ' This is a password-level grant: Ann may modify p4 and loses access when it changes,
        ' which report 1 expects as "~p4|~u1||Yes|||Yes".
        Api.Exec("INSERT INTO [PasswordsACL] (PasswordID, UserID, SecurityGroupID, Permissions, AccessExpiresOnPasswordChange, AccessNotes) VALUES (@p, @u, 0, 'M', 1, 'n4')", "@p", P4, "@u", U1)

        ' The group gets view on p3, shown by report 23 as "~list2|~p3|~group (SG)|Yes||||" and by
        ' report 43 as a view row for each member.
        Api.Exec("INSERT INTO [PasswordsACL] (PasswordID, UserID, SecurityGroupID, Permissions, AccessExpiresOnPasswordChange, AccessNotes) VALUES (@p, '', @g, 'V', 0, 'n5')", "@p", P3, "@g", Group)

        ' Audit rows: two of each activity the reports look for, by U1 on this site.
        For Each activity In {"Password Viewed", "Login Attempt Failed", "Remote Session Connection", "Emergency Access Event",
                              "User Identity Impersonated", "Access Granted", "Access Removed", "Access to Password Approved",
                              "Access to Password List Approved", "Access to Password Denied", "Access to Password List Denied",
                              "Self Destruct Message Read", "Self Destruct Message Sent"}
            ' Each activity gets two rows, one on p2 in list1 and one on p3 in list2. This is why
            ' the audits helper expects each activity twice, and why report 2 finds "Password
            ' Viewed" on p2 and p3.
            Audit(activity, 0, 0, P2, L1)
            Audit(activity, 0, 0, P3, L2)
        Next
        ' Platform 4 marks the two rows that report 30 expects.
        Audit("Browser Extension Login", 4, 0, 0, 0) : Audit("Browser Extension Login", 4, 0, 0, 0)
        ' Platform 1 marks the two rows that report 31 expects.
        Audit("Mobile Login", 1, 0, 0, 0) : Audit("Mobile Login", 1, 0, 0, 0)
        ' Both retrievals use platform 2, which report 32 shows as API. The second is also on the
        ' HA instance (ha 1), like the HA Sync row, so report 34 expects exactly those two.
        Audit("Password Retrieved", 2, 0, P1, L1) : Audit("Password Retrieved", 2, 1, P4, L2)
        ' There is only one HA Sync row, so report 3 expects it once while every other activity
        ' appears twice.
        Audit("HA Sync", 0, 1, 0, 0)

        ' Folder 0 gives a host and Folder 1 a host folder, as with password lists.
        H1 = Host(T & "host1", 0) : H2 = Host(T & "host2", 0)
        HF1 = Host(T & "hfolder1", 1) : HF2 = Host(T & "hfolder2", 1)
        ' Ann is granted hfolder1 directly and the group hfolder2, so report 44 expects hfolder2
        ' once per member: "~hfolder2|~u1" and "~hfolder2|~u2".
        Api.Exec("INSERT INTO [HostsACL] (HostID, UserID, SecurityGroupID) VALUES (@h, @u, 0)", "@h", HF1, "@u", U1)
        Api.Exec("INSERT INTO [HostsACL] (HostID, UserID, SecurityGroupID) VALUES (@h, '', @g)", "@h", HF2, "@g", Group)
        ' Document 1 goes to the first item of each pair and document 2 to the second, so every
        ' document report expects "~doc1" on one item and "~doc2" on the other.
        For k = 1 To 2
            Dim doc = T & "doc" & k
            ' FileSize 2048 is expected as "2 KB" in report 45.
            Api.Exec("INSERT INTO [HostDocuments] (HostID, DocumentName, DocumentDescription, Modified, ModifiedBy, FileSize) VALUES (@h, @n, 'd', @m, 'Ann', 2048)", "@h", If(k = 1, H1, H2), "@n", doc, "@m", DateTime.Now)
            Api.Exec("INSERT INTO [HostFolderDocuments] (HostID, DocumentName, DocumentDescription, Modified, ModifiedBy, FileSize) VALUES (@h, @n, 'd', @m, 'Ann', 2048)", "@h", If(k = 1, HF1, HF2), "@n", doc, "@m", DateTime.Now)
            Api.Exec("INSERT INTO [PasswordDocuments] (PasswordID, DocumentName, DocumentDescription, Modified, ModifiedBy, FileSize) VALUES (@p, @n, 'd', @m, 'Ann', 2048)", "@p", If(k = 1, P1, P3), "@n", doc, "@m", DateTime.Now)
            Api.Exec("INSERT INTO [PasswordListDocuments] (PasswordListID, DocumentName, DocumentDescription, Modified, ModifiedBy, FileSize) VALUES (@l, @n, 'd', @m, 'Ann', 2048)", "@l", If(k = 1, L1, L2), "@n", doc, "@m", DateTime.Now)
            ' Folders keep their documents in PasswordListDocuments like lists do, since both are
            ' rows of PasswordLists.
            Api.Exec("INSERT INTO [PasswordListDocuments] (PasswordListID, DocumentName, DocumentDescription, Modified, ModifiedBy, FileSize) VALUES (@l, @n, 'd', @m, 'Ann', 2048)", "@l", If(k = 1, F1, F2), "@n", doc, "@m", DateTime.Now)
        Next
        ' This is P1's one reset dependency, a Windows service on host1 named with the tag. Report
        ' 36 expects "~svc" for p1 and an empty name for the other three.
        Api.Exec("INSERT INTO [ResetTasks] (PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex, ResetStatus) VALUES (@p, @h, 0, 'Windows Service', @n, 1, 1)", "@p", P1, "@h", H1, "@n", T & "svc")
        ' Both accounts start with PasswordID 0; the link is made from the password side below.
        PA1 = Id("INSERT INTO [PrivilegedAccounts] (Description, UserName, AccountType, SiteID, PasswordID) VALUES (@d, 'pa1', 'Active Directory', @site, 0)", "@d", T & "pa1", "@site", Site)
        PA2 = Id("INSERT INTO [PrivilegedAccounts] (Description, UserName, AccountType, SiteID, PasswordID) VALUES (@d, 'pa2', 'Active Directory', @site, 0)", "@d", T & "pa2", "@site", Site)
        ' Linking PA1 to P1 and PA2 to P2 makes report 39 find each account in the Passwords
        ' table.
        Api.Exec("UPDATE [Passwords] SET PrivilegedAccountID = @a WHERE PasswordID = @p", "@a", PA1, "@p", P1)
        Api.Exec("UPDATE [Passwords] SET PrivilegedAccountID = @a WHERE PasswordID = @p", "@a", PA2, "@p", P2)
    End Sub

    ''' <summary>
    ''' SELECT SCOPE_IDENTITY() is appended to the insert so the same batch yields the new row's
    ''' identity, which CInt turns into the id. It is used for every row whose id is needed later.
    ''' </summary>
    Shared Function Id(sql As String, ParamArray nameValues() As Object) As Integer
        Return CInt(Api.Exec(sql & "; SELECT SCOPE_IDENTITY()", nameValues))
    End Function

    ''' <summary>
    ''' Site, strength policy and the TreePath "\" plus tag are the same for every list;
    ''' ProvideAccessReason and PasswordResetEnabled are always 1.
    ''' </summary>
    Function List(name As String, folder As Integer, policy As Integer) As Integer
        Return Id("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath, Folder, ManualFolderPermissions, PropagatePermissions, SiteID, PrivatePasswordList, PasswordStrengthPolicyID, ProvideAccessReason, PasswordResetEnabled) VALUES (@n, 'list', @t, @f, 0, 0, @site, 0, @p, 1, 1)",
                  "@n", name, "@t", "\" & T, "@f", folder, "@site", Site, "@p", policy)
    End Function

    ''' <summary>
    ''' The resets argument (0 or 1) switches reset, heartbeat and check-out together, with
    ''' ResetStatus and HeartbeatStatus 0 and the last reset and poll a day back; with 1 the
    ''' check-out user is Ann. The password is first inserted empty because its stored form needs
    ''' the PasswordID that this insert creates.
    ''' </summary>
    Function Pwd(list As Integer, title As String, value As String, resets As Integer, expiry As DateTime, updated As DateTime) As Integer
        Dim p = Id("INSERT INTO [Passwords] (PasswordListID, Title, UserName, Description, Password, ExpiryDate, Deleted, PasswordResetEnabled, ResetStatus, LastResetDate, HeartbeatEnabled, HeartbeatStatus, HeartbeatPoll, RequiresCheckOut, CheckOutUserID, LastUpdated, AccountTypeID, ScriptID, HostID, ADDomainID) " &
                  "VALUES (@l, @t, @u, 'desc', @v, @e, 0, @r, 0, @d, @r, 0, @d, @r, @c, @up, 0, 0, 0, 0)",
                  "@l", list, "@t", title, "@u", title & "user", "@v", Nothing, "@e", expiry, "@r", resets,
                  "@d", DateTime.Now.AddDays(-1), "@c", If(resets = 1, U1, ""), "@up", updated)
        ' The stored value carries its PasswordID before the ¿, as the program writes it.
        Api.Exec("UPDATE [Passwords] SET Password = @v WHERE PasswordID = @p", "@v", Passwordstate.Crypto.AES_Encrypt(p & "¿" & value), "@p", p)
        Return p
    End Function

    ''' <summary>
    ''' Each row is by Ann on this site and dated five minutes back, so the Duration=2 filters
    ''' include it. Its Description starts with the tag. platform and ha fill Platform and
    ''' HAInstance, and password and list fill the matching id columns, with 0 meaning none.
    ''' </summary>
    Sub Audit(activity As String, platform As Integer, ha As Integer, password As Integer, list As Integer)
        Api.Exec("INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HAInstance, HostID, SiteID) VALUES (@d, @u, 'Ann', @s, @a, @t, '10.0.0.1', @l, @p, @pl, @ha, 0, @site)",
                 "@d", DateTime.Now.AddMinutes(-5), "@u", U1, "@s", T & "one", "@a", activity, "@t", T & " " & activity, "@l", list, "@p", password, "@pl", platform, "@ha", ha, "@site", Site)
    End Sub

    ''' <summary>
    ''' The name is both HostName and Title; hosts and host folders share the site and the tagged
    ''' TreePath.
    ''' </summary>
    Function Host(name As String, folder As Integer) As Integer
        Return Id("INSERT INTO [Hosts] (HostName, Title, HostType, OperatingSystem, Folder, TreePath, SiteID, Tag, RemoteConnectionType, Notes) VALUES (@n, @n, 'Windows', 'Windows Server 2019', @f, @t, @site, 'tag', 'RDP', 'notes')",
                  "@n", name, "@f", folder, "@t", "\" & T, "@site", Site)
    End Function
End Class

''' <summary>
''' The reports (GET api/reporting/{id}) on the data above, with the Reporting API key that the test
''' sets in SystemSettings.
''' </summary>
Public Class ReportingTests
    Implements IClassFixture(Of ReportData)
    ''' <summary>
    ''' This key is written, encrypted, into SystemSettings for each request and sent as the APIKey
    ''' header.
    ''' </summary>
    Const Key As String = "reportingkey-test"
    ReadOnly D As ReportData

    Public Sub New(data As ReportData)
        D = data
    End Sub

    ''' <summary>
    ''' The current key is saved, the test key written and the request sent; Finally writes the
    ''' saved value back even when the send throws. A NULL read back arrives as DBNull.Value and is
    ''' passed on as Nothing.
    ''' </summary>
    Function GetReport(id As Integer, query As String, headers As Dictionary(Of String, String)) As HttpResponseMessage
        Dim previous = Api.Exec("SELECT ReportingAPIKey FROM [SystemSettings]")
        Api.Exec("UPDATE [SystemSettings] SET ReportingAPIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt(Key))
        Try
            Return Api.Send("GET", "api/reporting/" & id & query, Nothing, headers)
        Finally
            Api.Exec("UPDATE [SystemSettings] SET ReportingAPIKey = @k", "@k", If(previous Is DBNull.Value, Nothing, previous))
        End Try
    End Function

    Function Rows(id As Integer, query As String) As JArray
        ' Uses the right key and a Platform header.
        Dim r = GetReport(id, query, New Dictionary(Of String, String) From {{"APIKey", Key}, {"Platform", "test"}})
        Dim text = Api.Body(r)
        ' Fails with the report id and body in the message unless the answer is 200.
        Assert.True(r.StatusCode = HttpStatusCode.OK, id & ": " & text)
        Return JArray.Parse(text)
    End Function

    ' The values of one column in the rows whose column "mine" holds this test's tag, in order.
    Function Mine(rows As JArray, col As String, Optional mineCol As String = Nothing) As String()
        ' Rows are matched on mineCol when given, else on col itself, and col's values are
        ' returned.
        Return rows.Where(Function(r) r(If(mineCol, col)).ToString().Contains(D.T)).Select(Function(r) r(col).ToString()).ToArray()
    End Function

    Function Sorted(values As IEnumerable(Of String)) As String()
        ' An ordinal sort lets the expected and received arrays compare equal whatever order the
        ' report returns its rows in.
        Return values.OrderBy(Function(v) v, StringComparer.Ordinal).ToArray()
    End Function

    ' Report id, query (after ?), the columns compared ("A|B" joins them) and the rows expected from
    ' this data ("~" stands for the tag), compared sorted; only rows that carry the tag count.
    Function Expected(id As Integer) As Tuple(Of String, String, String())
        ' Audit reports are queried for Ann on this site over two days and compared on UserID and
        ' Activity. Each activity becomes two expected rows, since the constructor writes two of
        ' each: "Mobile Login" gives {"~u1|Mobile Login", "~u1|Mobile Login"}.
        Dim audits = Function(activities As String) Tuple.Create("UserID={u1}&SiteID={site}&Duration=2", "UserID|Activity", activities.Split(","c).SelectMany(Function(a) {"~u1|" & a, "~u1|" & a}).ToArray())
        ' Password reports compare list and title. The list follows a string compare against "p3":
        ' "p1" and "p2" sort lower and map to "~list1", "p3" and "p4" to "~list2", so "p1,p3"
        ' gives "~list1|~p1" and "~list2|~p3".
        Dim titles = Function(q As String, list As String) Tuple.Create(q, "PasswordList|Title", list.Split(","c).Select(Function(p) "~list" & If(p < "p3", "1", "2") & "|~" & p).ToArray())
        Select Case id
            ' Ann's rights per password come through lists and direct grants: view with mobile
            ' access from list1, admin through the group on list1, view on p3 through the group,
            ' and modify on p4 directly.
            Case 1 : Return Tuple.Create("UserID={u1}", "Title|UserID|View|Modify|Admin|Mobile Access|Expires On Password Change", {"~p1|~u1|||Yes||", "~p1|~u1|Yes|||Yes|", "~p2|~u1|||Yes||", "~p2|~u1|Yes|||Yes|", "~p3|~u1|Yes||||", "~p4|~u1||Yes|||Yes"})
            Case 2 : Return Tuple.Create("UserID={u1}&SiteID={site}", "Title|Activity", {"~p1|Password Retrieved", "~p2|Password Viewed", "~p3|Password Viewed", "~p4|Password Retrieved"})
            Case 3
                Dim all = audits("Password Viewed,Login Attempt Failed,Remote Session Connection,Emergency Access Event,User Identity Impersonated,Access Granted,Access Removed,Access to Password Approved,Access to Password List Approved,Access to Password Denied,Access to Password List Denied,Self Destruct Message Read,Self Destruct Message Sent,Browser Extension Login,Mobile Login,Password Retrieved")
                ' The column list is kept but the query drops the SiteID filter, and the single HA
                ' Sync row is added.
                Return Tuple.Create("UserID={u1}&Duration=2", all.Item2, all.Item3.Concat({"~u1|HA Sync"}).ToArray())
            Case 4 : Return audits("Login Attempt Failed")
            Case 5 : Return Tuple.Create("Duration=2", "UserID|Enabled", {"~u1|True", "~u2|False"})
            Case 6 : Return Tuple.Create("", "UserID|Account Discovery|Auditing", {"~u1|No|Yes", "~u1|Yes|No", "~u2|No|Yes"})
            Case 7 : Return audits("Remote Session Connection")
            Case 8 : Return Tuple.Create("", "UserID|Enabled", {"~u2|False"})
            Case 9 : Return Tuple.Create("", "UserID|ExpiryType", {"~u1|To Be Disabled", "~u2|To Be Deleted"})
            Case 10 : Return audits("Emergency Access Event")
            Case 11 : Return audits("User Identity Impersonated")
            Case 12, 13, 14, 15 : Return titles("SiteID={site}", "p1,p2")
            Case 16 : Return titles("SiteID={site}", "p1,p2,p3,p4")
            Case 17 : Return titles("SiteID={site}&Duration=10&PasswordListIDs={l1},{l2}", "p1,p2")
            Case 18 : Return titles("SiteID={site}&Duration=2", "p1,p2")
            Case 19 : Return titles("SiteID={site}", "p1,p3")
            Case 20 : Return titles("SiteID={site}", "p1,p2,p3,p4")
            Case 21 : Return titles("SiteID={site}", "p3,p4")
            Case 22 : Return Tuple.Create("SiteID={site}", "Title|Password Strength|Password Strength Compliant", {"~p1|Excellent|Yes", "~p2|Excellent|Yes", "~p3|Excellent|Yes", "~p4|Very Poor|No"})
            ' List-level grants show an empty Title and password-level grants their title; users
            ' appear as first name and surname, and the group with " (SG)".
            Case 23 : Return Tuple.Create("SiteID={site}", "PasswordList|Title|User or Security Group|View|Modify|Admin|Mobile Access|Expires On Password Change", {"~list1||Ann ~one|Yes|||Yes|", "~list1||~group (SG)|||Yes||", "~list2||Bob ~two|||Yes||", "~list2|~p3|~group (SG)|Yes||||", "~list2|~p4|Ann ~one||Yes|||Yes"})
            Case 24 : Return Tuple.Create("SiteID={site}&UserID={u1}", "PasswordList|Title|User or Security Group|View|Modify|Admin", {"~list1||Ann ~one|Yes||", "~list2|~p4|Ann ~one||Yes|"})
            Case 25 : Return Tuple.Create("SiteID={site}&SecurityGroupName={group}", "PasswordList|Title|User or Security Group|View|Modify|Admin", {"~list1||~group (SG)|||Yes", "~list2|~p3|~group (SG)|Yes||"})
            Case 26 : Return audits("Access Granted,Access Removed")
            Case 27 : Return audits("Access to Password Approved,Access to Password List Approved")
            Case 28 : Return audits("Access to Password Denied,Access to Password List Denied")
            Case 29 : Return audits("Remote Session Connection")
            Case 30 : Return audits("Browser Extension Login")
            Case 31 : Return audits("Mobile Login")
            Case 32 : Return Tuple.Create("Duration=2", "UserID|Activity|Platform", {"~u1|Password Retrieved|API", "~u1|Password Retrieved|API"})
            Case 33 : Return audits("Self Destruct Message Read,Self Destruct Message Sent")
            Case 34 : Return Tuple.Create("Duration=2", "UserID|Activity|HAInstance", {"~u1|HA Sync|True", "~u1|Password Retrieved|True"})
            Case 36 : Return Tuple.Create("SiteID={site}", "Title|DependencyName", {"~p1|~svc", "~p2|", "~p3|", "~p4|"})
            Case 37 : Return Tuple.Create("SiteID={site}", "PasswordList|TotalAdministrators|TotalPasswords", {"~list1|2|2", "~list2|1|2"})
            Case 38 : Return Tuple.Create("SiteID={site}", "FolderName|TotalAdministrators", {"~folder1|1", "~folder2|1"})
            Case 39 : Return Tuple.Create("SiteID={site}", "Description|Table", {"~pa1|Passwords", "~pa2|Passwords"})
            Case 40 : Return Tuple.Create("SiteID={site}", "SecurityGroupName|FirstName", {"~group|Ann", "~group|Bob"})
            Case 41 : Return Tuple.Create("SiteID={site}", "UserID|AuthenticationOption", {"~u1|Google Authenticator", "~u2|Separate Password"})
            Case 42 : Return Tuple.Create("SiteID={site}", "HostName|OperatingSystem", {"~host1|Windows Server 2019", "~host2|Windows Server 2019"})
            ' Group grants expand per member. p1 and p2 gain a Bob admin row through the group on
            ' list1, and p3 a Bob view row through the group on p3. p3 and p4 also have Bob as
            ' admin from his list2 grant.
            Case 43 : Return Tuple.Create("SiteID={site}", "Title|UserID|View|Modify|Admin|Mobile Access|Expires On Password Change", {"~p1|~u1|||Yes||", "~p1|~u1|Yes|||Yes|", "~p1|~u2|||Yes||", "~p2|~u1|||Yes||", "~p2|~u1|Yes|||Yes|", "~p2|~u2|||Yes||", "~p3|~u1|Yes||||", "~p3|~u2|||Yes||", "~p3|~u2|Yes||||", "~p4|~u1||Yes|||Yes", "~p4|~u2|||Yes||"})
            Case 44 : Return Tuple.Create("SiteID={site}", "FolderName|UserID", {"~hfolder1|~u1", "~hfolder2|~u1", "~hfolder2|~u2"})
            Case 45 : Return Tuple.Create("SiteID={site}", "FolderName|DocumentName|FileSize", {"~folder1|~doc1|2 KB", "~folder2|~doc2|2 KB"})
            Case 46 : Return Tuple.Create("SiteID={site}", "PasswordList|DocumentName", {"~list1|~doc1", "~list2|~doc2"})
            Case 47 : Return Tuple.Create("SiteID={site}", "Title|DocumentName", {"~p1|~doc1", "~p3|~doc2"})
            Case 48 : Return Tuple.Create("SiteID={site}", "FolderName|DocumentName", {"~hfolder1|~doc1", "~hfolder2|~doc2"})
            Case 49 : Return Tuple.Create("SiteID={site}", "HostName|DocumentName", {"~host1|~doc1", "~host2|~doc2"})
        End Select
        ' This is reached only for an id without a case, here 35 or one above 49.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each report answers with the rows that follow from the data made for it, and the database then
    ''' holds the audit entry of the run (a call without the Platform header) with its Reason.
    ''' Report 35 asks the pwned-passwords service and has a test of its own.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(ReportIds))>
    Public Sub Report_AnswersRowsOfItsDataAndIsAudited(id As Integer)
        Dim e = Expected(id)
        ' The placeholders are filled with this fixture's ids; {group} takes the group's name, not
        ' its id.
        Dim query = "?" & e.Item1.Replace("{u1}", D.U1).Replace("{site}", CStr(D.Site)).Replace("{group}", D.T & "group").Replace("{l1}", CStr(D.L1)).Replace("{l2}", CStr(D.L2))
        Dim reason = D.T & "reason" & id
        ' There is no Platform header here. The Reason carries the tag and the id, so it is unique
        ' per report.
        Dim r = GetReport(id, query, New Dictionary(Of String, String) From {{"APIKey", Key}, {"Reason", reason}})
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = HttpStatusCode.OK, text)
        Dim cols = e.Item2.Split("|"c)
        ' A row counts as this data's if any compared column contains the tag. Its values are
        ' joined with "|" after the tag is replaced by "~", in the same form as Expected.
        Dim got = JArray.Parse(text).Where(Function(row) cols.Any(Function(c) row(c).ToString().Contains(D.T))).
            Select(Function(row) String.Join("|", cols.Select(Function(c) row(c).ToString().Replace(D.T, "~")))).ToArray()
        Assert.Equal(Sorted(e.Item3), Sorted(got))
        ' Exactly one Reporting entry by WebAPI must carry this reason; the % in the pattern
        ' stands for the report's name.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Reporting' AND UserID = 'WebAPI' AND Description LIKE @d", "@d", "The Web API (WebAPI) run the report '%'. Reason = " & reason & ".")))
    End Sub

    ''' <summary>
    ''' Report 35, with SystemSettings.ProxyServer (read at start) at the pwned-passwords stand-in, lists
    ''' the passwords that the stand-in's list holds: of this data p4's ("abc") alone.
    ''' </summary>
    <Fact>
    Public Sub PwnedReport_ListsBreachedPasswords()
        Dim previous = Api.Exec("SELECT ProxyServer FROM [SystemSettings]")
        ' The port comes from PWNED_PORT, or is 8082 when unset.
        Api.Exec("UPDATE [SystemSettings] SET ProxyServer = @p", "@p", "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PWNED_PORT"), "8082"))
        Try
            Api.Restart()
            ' Only titles that carry the tag are kept, with the tag shown as "~".
            Assert.Equal({"~p4"}, Mine(Rows(35, ""), "Title").Select(Function(t) t.Replace(D.T, "~")))
        Finally
            Api.Exec("UPDATE [SystemSettings] SET ProxyServer = @p", "@p", If(previous Is DBNull.Value, Nothing, previous))
            ' Restarting again after the restore puts the saved proxy setting back in force for
            ' later tests.
            Api.Restart()
        End Try
    End Sub

    ''' <summary>
    ''' A missing or wrong Reporting API key is refused with 401 and the refusal is audited; malformed
    ''' PasswordListIDs or Duration are refused with 403; an id no report has answers an empty list.
    ''' </summary>
    <Fact>
    Public Sub Report_RefusesBadKeysAndMalformedParameters()
        ' There are two refusals: no APIKey header, and a wrong key.
        For Each hs In {New Dictionary(Of String, String) From {{"Platform", "test"}},
                             New Dictionary(Of String, String) From {{"APIKey", "wrong" & D.T}, {"Platform", "test"}}}
            Dim before = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE '%Reporting API Key%'"))
            Dim r = GetReport(1, "?UserID=" & D.U1, hs)
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Contains("Reporting API Key", Api.Body(r))
            ' The count must rise by exactly one, so each refusal writes a single Failed API Call
            ' entry.
            Assert.Equal(before + 1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE '%Reporting API Key%'")))
        Next
        Dim ok = New Dictionary(Of String, String) From {{"APIKey", Key}, {"Platform", "test"}}
        ' The first query puts a semicolon in the id list; the second gives a duration that is not
        ' a number.
        For Each q In {"?PasswordListIDs=1;DROP", "?Duration=soon"}
            Dim r = GetReport(17, q, ok)
            Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
            Assert.Contains("Input parameters malformed", Api.Body(r))
        Next
        Dim unknown = GetReport(99, "", ok)
        Assert.Equal(HttpStatusCode.OK, unknown.StatusCode)
        Assert.Equal("[]", Api.Body(unknown))

        ' The Platform header skips neither the audit entry nor the Allowed IP Ranges check. The ranges
        ' are written without a refresh, so the check in the action is the first to read them.
        Dim reason = D.T & "platform"
        ' The request carries the Platform header, yet a Reporting entry with this reason must
        ' still be written.
        Assert.Equal(HttpStatusCode.OK, GetReport(6, "", New Dictionary(Of String, String) From {{"APIKey", Key}, {"Platform", "test"}, {"Reason", reason}}).StatusCode)
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Reporting' AND Description LIKE @d", "@d", "%Reason = " & reason & ".")))
        ' An allowed range and a forwarded-address setting are written, each encrypted the same
        ' way as the API key.
        Api.Exec("UPDATE [SystemSettings] SET APIAllowedIPRanges = @r, XForwardedAddresses = @x", "@r", Passwordstate.Crypto.AES_Encrypt("192.0.2.*"), "@x", Passwordstate.Crypto.AES_Encrypt("198.51.100.1"))
        Try
            ' X-Forwarded-For names an address outside 192.0.2.*, so the range check refuses the
            ' call with 403.
            Assert.Equal(HttpStatusCode.Forbidden, GetReport(6, "", New Dictionary(Of String, String) From {{"APIKey", Key}, {"Platform", "test"}, {"X-Forwarded-For", "203.0.113.9"}}).StatusCode)
        Finally
            ' Both settings are cleared in Finally so the other tests are not refused.
            Api.Exec("UPDATE [SystemSettings] SET APIAllowedIPRanges = NULL, XForwardedAddresses = NULL")
            ' A further call, whose answer is not checked, goes through the action again after the
            ' clear.
            GetReport(99, "", ok)
        End Try
    End Sub

    ''' <summary>The home page (HomeController.Index) answers with its view.</summary>
    <Fact>
    Public Sub HomePage_AnswersWithItsView()
        Dim r = Api.Send("GET", "")
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("<h1>Welcome to the Passwordstate API Documentation page.</h1>", Api.Body(r))
    End Sub

    Public Shared Function ReportIds() As IEnumerable(Of Object())
        ' Ids 1 to 49 without 35 give 48 cases, each wrapped in an Object array for MemberData.
        Return Enumerable.Range(1, 49).Where(Function(i) i <> 35).Select(Function(i) New Object() {i})
    End Function

End Class
