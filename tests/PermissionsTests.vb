Imports Newtonsoft.Json.Linq

''' <summary>
''' Folder, password list and password permissions through HTTP against the started program: add,
''' change and remove them for users and local security groups, with the checks they rest on.
''' </summary>
Public Class PermissionsTests

    ''' <summary>Sends a permission body (JSON fields without braces) with the system key in the body.</summary>
    Private Shared Function Send(method As String, controller As String, fields As String) As HttpResponseMessage
        ' Wraps the caller's fields in braces and appends the system key, so fields must be bare
        ' JSON pairs with no trailing comma. For example, "FolderID":"5" becomes
        ' {"FolderID":"5","APIKey":"<system key>"}.
        Return Api.Send(method, "api/" & controller, "{" & fields & ",""APIKey"":""" & Api.SystemKey & """}")
    End Function

    ''' <summary>
    ''' Reads the body before asserting so that a failed check reports both the status and the
    ''' program's own text. The optional contains is a plain substring check on that body.
    ''' </summary>
    Private Shared Sub Expect(status As Net.HttpStatusCode, r As HttpResponseMessage, Optional contains As String = Nothing)
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = status, r.StatusCode.ToString() & ": " & text)
        If contains IsNot Nothing Then Assert.Contains(contains, text)
    End Sub

    ''' <summary>
    ''' Sorts with the same default comparer as PasswordAcl, so an expected list built here can be
    ''' compared element by element with the ACL helpers' results.
    ''' </summary>
    Private Shared Function Sorted(ParamArray items() As String) As List(Of String)
        Return items.OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>A password written through the stand-in as the program writes one (encrypted value, GUID over ID and list).</summary>
    Private Shared Function AddPassword(listID As Integer) As Integer
        ' Inserts the row first, because the encrypted value and the GUID both need the new
        ' identity. The value is read back from SCOPE_IDENTITY() and converted with CInt.
        Dim id = CInt(Api.Exec("INSERT INTO [Passwords] (PasswordListID, Title, UserName) VALUES (@l, @t, 'admin'); SELECT SCOPE_IDENTITY()", "@l", listID, "@t", Unique("Pw")))
        ' The plaintext is the row ID, the "¿" separator and the secret. The GUID hashes the
        ' password ID followed by the list ID, so password 42 in list 7 hashes "427".
        Api.Exec("UPDATE [Passwords] SET Password = @p, GUID = @g WHERE PasswordID = @id", "@p", Passwordstate.Crypto.AES_Encrypt(id & "¿secret"), "@g", Passwordstate.Crypto.GenerateHMACHash(id & listID), "@id", id)
        Return id
    End Function

    ''' <summary>The ACL rows of a password as "user:V" / "group:12:V", sorted.</summary>
    Private Shared Function PasswordAcl(passwordID As Integer) As List(Of String)
        ' A single password can have both user rows and group rows. Each row fills either UserID
        ' or SecurityGroupID.
        Dim rows = Api.Query("SELECT UserID, SecurityGroupID, Permissions FROM [PasswordsACL] WHERE PasswordID = @id", "@id", passwordID)
        ' A null UserID marks a group row. User "u1" with V gives "u1:V", and group 12 with M
        ' gives "group:12:M".
        Return rows.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("UserID")), "group:" & r("SecurityGroupID").ToString(), r("UserID").ToString()) & ":" & r("Permissions").ToString()).OrderBy(Function(s) s).ToList()
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub FolderPermissions_AddChangeRemove_ForUsersAndGroups_PropagatedToNestedList()
        ' Only userA is put in the group, so the user rows and the group row stay distinct in
        ' every ACL asserted below.
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userA)
        ' The folder propagates its permissions, and the list nested under it is expected to
        ' mirror every change made to the folder.
        Dim folder = FoldersTests.CreateFolder(Unique("Folder"), ",""PropagatePermissions"":true")
        Dim list = FoldersTests.CreateList(Unique("List"), ",""NestUnderFolderID"":""" & folder & """")

        ' The permission is sent in lower case to show that the program upper-cases it before
        ' storing and echoing it.
        Dim r = Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""v"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Dim echoed = JObject.Parse(Api.Body(r))
        Assert.Equal("V", echoed("Permission").ToString())
        ' The response echoes the request body, but with the key masked instead of returned.
        Assert.Equal("Redacted", echoed("APIKey").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        ' The group is addressed by name, yet the stored row carries the group's ID, which is why
        ' the expected entry uses the ID.
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""A"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":A"), FoldersTests.Acl(folder))
        ' The nested list holds exactly the folder's rows, showing that each POST reached the list
        ' through propagation.
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":A"), FoldersTests.Acl(list))

        ' PUT replaces the permission a member already holds, here turning userA's V into A. The
        ' folder and the list must both change.
        Expect(Net.HttpStatusCode.OK, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & userA & """"))
        ' The group is now addressed by ID, where the POST used its name. Both ways resolve to the
        ' same row.
        Expect(Net.HttpStatusCode.OK, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":A", userB & ":M", "group:" & group & ":V"), FoldersTests.Acl(folder))
        Assert.Equal(Sorted(userA & ":A", userB & ":M", "group:" & group & ":V"), FoldersTests.Acl(list))

        ' A DELETE without a Permission removes userB whatever letter userB holds.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "folderpermissions", """FolderID"":""" & folder & """,""ApplyPermissionsForUserID"":""" & userB & """"))
        ' This DELETE names V, which is the group's letter since the PUT above, so the group's row
        ' matches and is removed.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":A"), FoldersTests.Acl(folder))
        Assert.Equal(Sorted(userA & ":A"), FoldersTests.Acl(list))

        ' A group without members changes as well; there is no one to tell.
        Dim empty = FoldersTests.AddGroup(Unique("Empty"))
        ' The empty group is added and then changed, and the nested list must end with its M row
        ' beside userA's A.
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Assert.Equal(Sorted(userA & ":A", "group:" & empty & ":M"), FoldersTests.Acl(list))
    End Sub

    <Fact>
    Public Sub PasswordListPermissions_AddChangeRemove_ForUsersAndGroups()
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userB)
        ' The list stands alone, so its rows come only from its own creation and from the calls
        ' below.
        Dim list = FoldersTests.CreateList(Unique("List"))
        ' Takes a snapshot of the rows the new list already has, so the asserts below add only
        ' what the API calls created.
        Dim before = FoldersTests.Acl(list)

        ' The lower-case "m" is echoed back as "M".
        Dim r = Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""m"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Assert.Equal("M", JObject.Parse(Api.Body(r))("Permission").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & userB & """"))
        ' Same body as Send builds, but sent through Api.Send directly so that a Reason header can
        ' go with it. The audit query below finds that reason text.
        Expect(Net.HttpStatusCode.Created, Api.Send("POST", "api/passwordlistpermissions", "{""PasswordListID"":""" & list & """,""Permission"":""A"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """,""APIKey"":""" & Api.SystemKey & """}", New Dictionary(Of String, String) From {{"Reason", "audit " & groupName}}))
        Assert.Equal(Sorted(before.Concat({userA & ":M", userB & ":V", "group:" & group & ":A"}).ToArray()), FoldersTests.Acl(list))
        ' Exactly one Access Granted row must name the group and end with the reason, matched as
        ' "%Security Group '<name>'% Reason = audit <name>.".
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Access Granted' AND PasswordListID = @id AND Description LIKE @d", "@id", list, "@d", "%Security Group '" & groupName & "'% Reason = audit " & groupName & ".")))

        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & userA & """"))
        ' The group's A becomes M by ID, while userA's M became A just above.
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":A", userB & ":V", "group:" & group & ":M"}).ToArray()), FoldersTests.Acl(list))

        ' The DELETE names V, which is userB's letter, so the row matches.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & userB & """"))
        ' Removes the group by name without a Permission, which deletes its row whatever letter it
        ' holds.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & list & """,""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":A"}).ToArray()), FoldersTests.Acl(list))

        ' A group without members changes as well; there is no one to tell.
        Dim empty = FoldersTests.AddGroup(Unique("Empty"))
        ' An empty group can be added by ID and changed to M in the same way as a group with
        ' members.
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":A", "group:" & empty & ":M"}).ToArray()), FoldersTests.Acl(list))
    End Sub

    <Fact>
    Public Sub PasswordPermissions_AddChangeRemove_ForUsersAndGroups()
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userB)
        ' A stand-alone list, so the guest rows asserted below come only from the password
        ' permissions.
        Dim list = FoldersTests.CreateList(Unique("List"))
        ' The password is written straight to the database with an ID-based GUID, which the
        ' program presumably validates before it accepts changes.
        Dim password = AddPassword(list)
        ' Captures the list's rows before any password permission exists, so the asserts below
        ' show only the guest rows those permissions add.
        Dim listBefore = FoldersTests.Acl(list)

        Dim r = Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""v"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Dim echoed = JObject.Parse(Api.Body(r))
        ' Only the PasswordID was sent. The echoed list ID is the one the program looked up from
        ' the password row.
        Assert.Equal(CStr(list), echoed("PasswordListID").ToString())
        Assert.Equal("V", echoed("Permission").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        ' The group gets V by ID. Its list guest row appears as "group:<id>:G", like the users'
        ' rows.
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":V"), PasswordAcl(password))
        ' Each new member gets guest access to the list that holds the password.
        Assert.Equal(Sorted(listBefore.Concat({userA & ":G", userB & ":G", "group:" & group & ":G"}).ToArray()), FoldersTests.Acl(list))

        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userA & """"))
        ' Raises the group to M by name, matching userA and userB, who already hold M.
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(userA & ":M", userB & ":M", "group:" & group & ":M"), PasswordAcl(password))

        ' DELETE with M matches userB's M row.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        ' A DELETE by group ID without a Permission removes the group's row whatever letter it
        ' holds.
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordpermissions", """PasswordID"":""" & password & """,""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":M"), PasswordAcl(password))
        ' Removing a member's last access to a password also removes its guest access to the list.
        Assert.Equal(Sorted(listBefore.Concat({userA & ":G"}).ToArray()), FoldersTests.Acl(list))

        ' A group without members changes as well; there is no one to tell.
        Dim empty = FoldersTests.AddGroup(Unique("Empty"))
        ' The empty group is added with V and changed to M on the password, so the password ACL
        ' ends with userA and that group.
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupID"":""" & empty & """"))
        Assert.Equal(Sorted(userA & ":M", "group:" & empty & ":M"), PasswordAcl(password))
    End Sub

    ' ---------------------------------------------------------------- rules

    <Fact>
    Public Sub FolderPermissions_Refusals_LeaveTheRowsAsTheyWere()
        ' The argument 3 is used for the user that the PUT below refuses with a Site Location
        ' mismatch, so it differs from what the plain AddUser() gives.
        Dim user = FoldersTests.AddUser(), remoteUser = FoldersTests.AddUser(3)
        Dim twinName = Unique("Twin")
        ' Two groups with one name make any lookup by that name ambiguous, which the program
        ' answers with 400 rather than 403.
        FoldersTests.AddGroup(twinName) : FoldersTests.AddGroup(twinName)
        ' Only a propagating folder accepts manual permissions, so this one is the target of the
        ' calls that succeed.
        Dim folder = FoldersTests.CreateFolder(Unique("Folder"), ",""PropagatePermissions"":true")
        ' Without PropagatePermissions this folder is refused as not managed manually, and it must
        ' stay without rows.
        Dim derived = FoldersTests.CreateFolder(Unique("Derived"))
        ' A password list whose ID is sent as a FolderID, to check the folder/list type guard.
        Dim list = FoldersTests.CreateList(Unique("List"))
        ' A shared fragment naming the folder and the plain user. Each call appends its own
        ' Permission.
        Dim f = """FolderID"":""" & folder & """,""ApplyPermissionsForUserID"":""" & user & """"
        ' The one successful change in this test. Every refusal below is checked against this
        ' single V row.
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", f & ",""Permission"":""V"""))

        ' A permission the member already holds; a change or removal with none to change.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "folderpermissions", f & ",""Permission"":""v"""), "There are already Permissions of type 'V'")
        ' userB is not involved here: the user holds only V, so a DELETE naming M finds no row.
        Expect(Net.HttpStatusCode.Forbidden, Send("DELETE", "folderpermissions", f & ",""Permission"":""M"""), "There are no matching Permissions")
        ' The remote user holds no folder rows, yet the site check is what refuses the PUT.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & remoteUser & """"), "The Site Location for the User Account does not match")
        ' Members that do not exist, or a name two groups share.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""nobody-here"""), "UserID of nobody-here was not found")
        ' The group ID 999999 is assumed not to exist in the test database.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""999999"""), "SecurityGroupID of 999999 was not found")
        ' An ambiguous group name gives BadRequest, unlike the other refusals here, which give
        ' Forbidden.
        Expect(Net.HttpStatusCode.BadRequest, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "more than one Security Group")
        ' The ambiguity is refused on DELETE too, even without a Permission.
        Expect(Net.HttpStatusCode.BadRequest, Send("DELETE", "folderpermissions", """FolderID"":""" & folder & """,""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "more than one Security Group")
        ' The request's own shape.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", f & ",""Permission"":""G"""), "only V, M or A")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", f & ",""Permission"":"""""), "The Permission property is blank")
        ' Naming a user and a group in one request is refused.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", f & ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "not both")
        ' Naming neither a user nor a group is refused.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"""), "You have not specified")
        ' The folder: none with that ID, a password list, one whose access comes from its lists, a tampered row.
        Expect(Net.HttpStatusCode.NotFound, Send("POST", "folderpermissions", """FolderID"":""999999"",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"))
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", """FolderID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"), "is Password List and not a Folder")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", """FolderID"":""" & derived & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"), "not configured to have its permissions managed manually")
        Expect(Net.HttpStatusCode.Unauthorized, Api.Send("POST", "api/folderpermissions", "{" & f & ",""Permission"":""M"",""APIKey"":""wrong""}"))
        ' Without any key the program answers 401 and says the key is blank.
        Expect(Net.HttpStatusCode.Unauthorized, Api.Send("POST", "api/folderpermissions", "{" & f & ",""Permission"":""M""}"), "APIKey is blank")

        ' After every refusal the folder still holds only the one V row, and the derived folder
        ' has none.
        Assert.Equal({user & ":V"}.ToList(), FoldersTests.Acl(folder))
        Assert.Empty(FoldersTests.Acl(derived))

        ' Two rows for one member cannot be changed through the API.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@id, @u, 'M', 0)", "@id", folder, "@u", user)
        ' With two rows for one member, the PUT refuses instead of picking one of them.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "folderpermissions", f & ",""Permission"":""A"""), "duplicate permissions")
        ' The key in the query string serves as the body's does; a blank Permission removes every row of the member.
        Expect(Net.HttpStatusCode.NoContent, Api.Send("DELETE", "api/folderpermissions?APIKey=" & Api.SystemKey, "{" & f & "}"))
        Assert.Empty(FoldersTests.Acl(folder))

        ' Overwrites the folder's GUID with a hash of the folder ID, "True" and "0". The POST that
        ' follows must fail validation, so this is not the hash the program computes for the row.
        Api.Exec("UPDATE [PasswordLists] SET GUID = @g WHERE PasswordListID = @id", "@g", Passwordstate.Crypto.GenerateHMACHash(folder & True & 0), "@id", folder)
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "folderpermissions", f & ",""Permission"":""V"""), "HMAC Hash Validation Failure")
        ' The refused POST writes no row, so the folder stays empty.
        Assert.Empty(FoldersTests.Acl(folder))
    End Sub

    <Fact>
    Public Sub PasswordListPermissions_Refusals_LeaveTheRowsAsTheyWere()
        ' The argument 4 gives the user that is refused below because user and list must both be
        ' 'Internal'.
        Dim user = FoldersTests.AddUser(), owner = FoldersTests.AddUser(), remoteUser = FoldersTests.AddUser(4)
        Dim twinName = Unique("Twin")
        FoldersTests.AddGroup(twinName) : FoldersTests.AddGroup(twinName)
        Dim list = FoldersTests.CreateList(Unique("List"))
        ' The propagating folder exists only so that the inherited list below takes its
        ' permissions from it.
        Dim folder = FoldersTests.CreateFolder(Unique("Propagating"), ",""PropagatePermissions"":true")
        Dim plainFolder = FoldersTests.CreateFolder(Unique("Plain"))
        Dim inherited = FoldersTests.CreateList(Unique("Inherited"), ",""NestUnderFolderID"":""" & folder & """")
        ' Creates a private list owned by owner with A. Granting to anyone else is then refused.
        Dim privateList = FoldersTests.CreateList(Unique("Private"), ",""PrivatePasswordList"":true,""ApplyPermissionsForUserID"":""" & owner & """,""Permission"":""A""")
        Dim l = """PasswordListID"":""" & list & """,""ApplyPermissionsForUserID"":""" & user & """"
        ' The only row the refusals are measured against: the user holds M on the list.
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordlistpermissions", l & ",""Permission"":""M"""))
        Dim before = FoldersTests.Acl(list)

        ' M again for a user who already holds M is refused.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "passwordlistpermissions", l & ",""Permission"":""M"""), "There are already Permissions of type 'M'")
        ' PUT changes an existing permission only. The owner has no row on this list, so the PUT
        ' is refused instead of creating one.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & owner & """"), "There are no Permissions applied")
        ' The user holds M, so a DELETE that names A matches nothing.
        Expect(Net.HttpStatusCode.Forbidden, Send("DELETE", "passwordlistpermissions", l & ",""Permission"":""A"""), "There are no matching Permissions")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""nobody-here"""), "UserID of nobody-here was not found")
        ' An unknown group name is named back in the error text.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""no such group"""), "SecurityGroupName of no such group was not found")
        Expect(Net.HttpStatusCode.BadRequest, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "more than one Security Group")
        Expect(Net.HttpStatusCode.BadRequest, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & list & """,""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "more than one Security Group")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & remoteUser & """"), "they both must be set to 'Internal'")
        ' X is refused, as is any letter other than V, M or A.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", l & ",""Permission"":""X"""), "only V, M or A")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", l & ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""1"""), "not both")
        Expect(Net.HttpStatusCode.NotFound, Send("POST", "passwordlistpermissions", """PasswordListID"":""999999"",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"))
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & plainFolder & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"), "is Folder and not a Password List")
        ' Even a DELETE is refused on a list whose rows come from a propagating parent folder.
        Expect(Net.HttpStatusCode.Forbidden, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & inherited & """,""ApplyPermissionsForUserID"":""" & user & """"), "receiving permissions from a propagating parent folder")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & privateList & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"), "is a Private Password List")
        ' None of the refusals above changed the list's rows.
        Assert.Equal(before, FoldersTests.Acl(list))

        ' The list's own key serves for the list, and a wrong one is refused.
        Api.Exec("UPDATE [PasswordLists] SET APIKey = @k WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(list & "¿listkey-" & list), "@id", list)
        ' A list key that does not match is refused with 401, and the message names the list.
        Expect(Net.HttpStatusCode.Unauthorized, Api.Send("PUT", "api/passwordlistpermissions", "{" & l & ",""Permission"":""V"",""APIKey"":""listkey-0""}"), "PasswordListID '" & list & "'")
        ' The matching list key is accepted in place of the system key, and the PUT turns the
        ' user's M into V.
        Expect(Net.HttpStatusCode.OK, Api.Send("PUT", "api/passwordlistpermissions", "{" & l & ",""Permission"":""V"",""APIKey"":""listkey-" & list & """}"))
        Assert.Contains(user & ":V", FoldersTests.Acl(list))
    End Sub

    <Fact>
    Public Sub PasswordPermissions_Refusals_LeaveTheRowsAsTheyWere()
        ' The argument 6 gives the user that is refused below for a site mismatch. The group
        ' inserted next uses the same site.
        Dim user = FoldersTests.AddUser(), other = FoldersTests.AddUser(), remoteUser = FoldersTests.AddUser(6)
        ' Inserted straight into the table with SiteID 6 so that the password's list and the group
        ' belong to different sites.
        Dim remoteGroup = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup, SiteID) VALUES (@n, 0, 6); SELECT SCOPE_IDENTITY()", "@n", Unique("Remote")))
        Dim twinName = Unique("Twin")
        FoldersTests.AddGroup(twinName) : FoldersTests.AddGroup(twinName)
        Dim list = FoldersTests.CreateList(Unique("List"))
        Dim password = AddPassword(list)
        ' The shared fragment for the plain user on the password. Each call adds its own
        ' Permission.
        Dim p = """PasswordID"":""" & password & """,""ApplyPermissionsForUserID"":""" & user & """"
        ' The baseline: the user holds V on the password, and the refusals below must leave only
        ' this row.
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", p & ",""Permission"":""V"""))

        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "passwordpermissions", p & ",""Permission"":""V"""), "There are already Permissions of type 'V'")
        ' other has no row on the password, so PUT has nothing to change.
        Expect(Net.HttpStatusCode.Forbidden, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & other & """"), "There are no Permissions applied")
        Expect(Net.HttpStatusCode.Forbidden, Send("DELETE", "passwordpermissions", p & ",""Permission"":""M"""), "There are no matching Permissions")
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""nobody-here"""), "UserID of nobody-here was not found")
        ' The user's site differs from the site of the password's list.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & remoteUser & """"), "Site Location for the User Account does not match")
        ' The same site check applies to a group, with its own message.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & remoteGroup & """"), "Site Location for the Security Group does not match")
        ' Here the ambiguity is checked only on DELETE, which answers 400 like the folder and list
        ' cases.
        Expect(Net.HttpStatusCode.BadRequest, Send("DELETE", "passwordpermissions", """PasswordID"":""" & password & """,""ApplyPermissionsForSecurityGroupName"":""" & twinName & """"), "more than one Security Group")
        ' Passwords take V or M only.
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & other & """"), "only V or M")
        ' Unlike the folder and list cases, this 404 carries a message that names the ID.
        Expect(Net.HttpStatusCode.NotFound, Send("POST", "passwordpermissions", """PasswordID"":""999999"",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & other & """"), "PasswordID '999999' Not Found")
        Expect(Net.HttpStatusCode.Unauthorized, Api.Send("POST", "api/passwordpermissions", "{""PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & other & """,""APIKey"":""wrong""}"))
        ' After every refusal the password holds only the baseline V row.
        Assert.Equal({user & ":V"}.ToList(), PasswordAcl(password))

        ' A private list takes no permissions on its passwords.
        Dim owner = FoldersTests.AddUser()
        ' A private list with owner holding A. The password placed in it takes no further
        ' permissions.
        Dim privateList = FoldersTests.CreateList(Unique("Private"), ",""PrivatePasswordList"":true,""ApplyPermissionsForUserID"":""" & owner & """,""Permission"":""A""")
        Dim privatePassword = AddPassword(privateList)
        Expect(Net.HttpStatusCode.Forbidden, Send("POST", "passwordpermissions", """PasswordID"":""" & privatePassword & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & other & """"), "is a Private Password List")
        ' The refused POST added no row to the private password.
        Assert.Empty(PasswordAcl(privatePassword))
    End Sub

End Class
