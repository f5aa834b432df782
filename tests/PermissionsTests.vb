Imports Newtonsoft.Json.Linq

''' <summary>
''' Folder, password list and password permissions through HTTP against the started program: add,
''' change and remove them for users and local security groups, with the checks they rest on.
''' </summary>
Public Class PermissionsTests

    ''' <summary>Sends a permission body (JSON fields without braces) with the system key in the body.</summary>
    Private Shared Function Send(method As String, controller As String, fields As String) As HttpResponseMessage
        Return Api.Send(method, "api/" & controller, "{" & fields & ",""APIKey"":""" & Api.SystemKey & """}")
    End Function

    Private Shared Sub Expect(status As Net.HttpStatusCode, r As HttpResponseMessage, Optional contains As String = Nothing)
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = status, r.StatusCode.ToString() & ": " & text)
        If contains IsNot Nothing Then Assert.Contains(contains, text)
    End Sub

    Private Shared Function Sorted(ParamArray items() As String) As List(Of String)
        Return items.OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>A password written through the stand-in as the program writes one (encrypted value, GUID over ID and list).</summary>
    Private Shared Function AddPassword(listID As Integer) As Integer
        Dim id = CInt(Api.Exec("INSERT INTO [Passwords] (PasswordListID, Title, UserName) VALUES (@l, @t, 'admin'); SELECT SCOPE_IDENTITY()", "@l", listID, "@t", FoldersTests.Unique("Pw")))
        Api.Exec("UPDATE [Passwords] SET Password = @p, GUID = @g WHERE PasswordID = @id", "@p", Passwordstate.Crypto.AES_Encrypt(id & "¿secret"), "@g", Passwordstate.Crypto.GenerateHMACHash(id & listID), "@id", id)
        Return id
    End Function

    ''' <summary>The ACL rows of a password as "user:V" / "group:12:V", sorted.</summary>
    Private Shared Function PasswordAcl(passwordID As Integer) As List(Of String)
        Dim rows = Api.Query("SELECT UserID, SecurityGroupID, Permissions FROM [PasswordsACL] WHERE PasswordID = @id", "@id", passwordID)
        Return rows.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("UserID")), "group:" & r("SecurityGroupID").ToString(), r("UserID").ToString()) & ":" & r("Permissions").ToString()).OrderBy(Function(s) s).ToList()
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub FolderPermissions_AddChangeRemove_ForUsersAndGroups_PropagatedToNestedList()
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = FoldersTests.Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userA)
        Dim folder = FoldersTests.CreateFolder(FoldersTests.Unique("Folder"), ",""PropagatePermissions"":true")
        Dim list = FoldersTests.CreateList(FoldersTests.Unique("List"), ",""NestUnderFolderID"":""" & folder & """")

        Dim r = Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""v"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Dim echoed = JObject.Parse(Api.Body(r))
        Assert.Equal("V", echoed("Permission").ToString())
        Assert.Equal("Redacted", echoed("APIKey").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.Created, Send("POST", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""A"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":A"), FoldersTests.Acl(folder))
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":A"), FoldersTests.Acl(list))

        Expect(Net.HttpStatusCode.OK, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & userA & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":A", userB & ":M", "group:" & group & ":V"), FoldersTests.Acl(folder))
        Assert.Equal(Sorted(userA & ":A", userB & ":M", "group:" & group & ":V"), FoldersTests.Acl(list))

        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "folderpermissions", """FolderID"":""" & folder & """,""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "folderpermissions", """FolderID"":""" & folder & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":A"), FoldersTests.Acl(folder))
        Assert.Equal(Sorted(userA & ":A"), FoldersTests.Acl(list))
    End Sub

    <Fact>
    Public Sub PasswordListPermissions_AddChangeRemove_ForUsersAndGroups()
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = FoldersTests.Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userB)
        Dim list = FoldersTests.CreateList(FoldersTests.Unique("List"))
        Dim before = FoldersTests.Acl(list)

        Dim r = Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""m"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Assert.Equal("M", JObject.Parse(Api.Body(r))("Permission").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""A"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":M", userB & ":V", "group:" & group & ":A"}).ToArray()), FoldersTests.Acl(list))
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Access Granted' AND PasswordListID = @id AND Description LIKE @d", "@id", list, "@d", "%Security Group '" & groupName & "'%")))

        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & userA & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":A", userB & ":V", "group:" & group & ":M"}).ToArray()), FoldersTests.Acl(list))

        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & list & """,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordlistpermissions", """PasswordListID"":""" & list & """,""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(before.Concat({userA & ":A"}).ToArray()), FoldersTests.Acl(list))
    End Sub

    <Fact>
    Public Sub PasswordPermissions_AddChangeRemove_ForUsersAndGroups()
        Dim userA = FoldersTests.AddUser(), userB = FoldersTests.AddUser()
        Dim groupName = FoldersTests.Unique("Group")
        Dim group = FoldersTests.AddGroup(groupName, userB)
        Dim list = FoldersTests.CreateList(FoldersTests.Unique("List"))
        Dim password = AddPassword(list)
        Dim listBefore = FoldersTests.Acl(list)

        Dim r = Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""v"",""ApplyPermissionsForUserID"":""" & userA & """")
        Expect(Net.HttpStatusCode.Created, r)
        Dim echoed = JObject.Parse(Api.Body(r))
        Assert.Equal(CStr(list), echoed("PasswordListID").ToString())
        Assert.Equal("V", echoed("Permission").ToString())
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.Created, Send("POST", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":V", userB & ":M", "group:" & group & ":V"), PasswordAcl(password))
        ' Each new member gets guest access to the list that holds the password.
        Assert.Equal(Sorted(listBefore.Concat({userA & ":G", userB & ":G", "group:" & group & ":G"}).ToArray()), FoldersTests.Acl(list))

        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userA & """"))
        Expect(Net.HttpStatusCode.OK, Send("PUT", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"))
        Assert.Equal(Sorted(userA & ":M", userB & ":M", "group:" & group & ":M"), PasswordAcl(password))

        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordpermissions", """PasswordID"":""" & password & """,""Permission"":""M"",""ApplyPermissionsForUserID"":""" & userB & """"))
        Expect(Net.HttpStatusCode.NoContent, Send("DELETE", "passwordpermissions", """PasswordID"":""" & password & """,""ApplyPermissionsForSecurityGroupID"":""" & group & """"))
        Assert.Equal(Sorted(userA & ":M"), PasswordAcl(password))
    End Sub

End Class
