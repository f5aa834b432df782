Imports Newtonsoft.Json.Linq

''' <summary>
''' Folders through HTTP against the started program: read and create folders, with the tree,
''' tree path and permission propagation they rest on.
''' </summary>
Public Class FoldersTests

    ''' <summary>POSTs a FolderPost (JSON fields without braces) with the system key in the header.</summary>
    Friend Shared Function PostFolder(fields As String) As HttpResponseMessage
        ' The braces are added here so callers can pass a comma-joined run of fields, including
        ' extra ones tacked on by CreateFolder. Every call sends the system key in the header, so
        ' a refusal seen through this helper comes from the body's content, not from the key.
        Return Api.Send("POST", "api/folders", "{" & fields & "}", KeyHeader(Api.SystemKey))
    End Function

    ''' <summary>
    ''' Creates a folder and returns its new FolderID, or fails the test on any status but 201. The
    ''' description is always "d " plus the name, which ReadFolders checks back. The optional more
    ''' is appended right after Description's closing quote, so it must begin with a comma: for name
    ''' X and more ,"SiteID":"0" the body is {"FolderName":"X","Description":"d X","SiteID":"0"}.
    ''' </summary>
    Friend Shared Function CreateFolder(name As String, Optional more As String = "") As Integer
        Dim r = PostFolder("""FolderName"":""" & name & """,""Description"":""d " & name & """" & more)
        Dim text = Api.Body(r)
        ' The reply body is the assertion message, so a refused create shows the server's own
        ' error text in the failure.
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)("FolderID").Value(Of Integer)()
    End Function

    ''' <summary>
    ''' Same pattern as CreateFolder, but for a password list: the name field is PasswordList and
    ''' the ID is read from PasswordListID. The tests use such lists as a copy source and as a
    ''' non-folder that name searches must skip.
    ''' </summary>
    Friend Shared Function CreateList(name As String, Optional more As String = "") As Integer
        Dim r = Api.Send("POST", "api/passwordlists", "{""PasswordList"":""" & name & """,""Description"":""d""" & more & "}", KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)("PasswordListID").Value(Of Integer)()
    End Function

    ''' <summary>A user account written through the stand-in; the UserID is lower case, as the grants store it.</summary>
    Friend Shared Function AddUser(Optional siteID As Integer = 0) As String
        ' Lower-cased so that it compares equal to the UserID text that Acl reads back from the
        ' grants.
        Dim id = Unique("user").ToLower()
        ' Written straight into the database with no API call. The id doubles as surname and as
        ' the local part of the email. A site of 0 is used unless one is given.
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, SiteID) VALUES (@u, 'First', @u, @e, @s)", "@u", id, "@e", id & "@example.test", "@s", siteID)
        Return id
    End Function

    ''' <summary>A local security group (no directory) with the given members.</summary>
    Friend Shared Function AddGroup(name As String, ParamArray members() As String) As Integer
        ' The insert and SCOPE_IDENTITY run as one batch, so the scalar returned is the new
        ' SecurityGroupID. ADSecurityGroup 0 and SiteID 0 keep the group local.
        Dim id = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, Description, ADSecurityGroup, SiteID) VALUES (@n, 'local', 0, 0); SELECT SCOPE_IDENTITY()", "@n", name))
        ' One membership row per member; with no members the group stays empty.
        For Each m In members
            Api.Exec("INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (@g, @u)", "@g", id, "@u", m)
        Next
        Return id
    End Function

    ''' <summary>The ACL rows of a list or folder as "user:V" / "group:12:V", sorted.</summary>
    Friend Shared Function Acl(listID As Integer) As List(Of String)
        ' Folders and lists share PasswordListsACL, keyed by PasswordListID, so the same query
        ' serves both.
        Dim rows = Api.Query("SELECT UserID, SecurityGroupID, Permissions FROM [PasswordListsACL] WHERE PasswordListID = @id", "@id", listID)
        ' A row whose UserID is null counts as a group grant. For example, user "u1" with V and
        ' group 12 with M read as "u1:V" and "group:12:M", then sorted, so two ACLs compare equal
        ' whatever order the rows came back in.
        Return rows.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("UserID")), "group:" & r("SecurityGroupID").ToString(), r("UserID").ToString()) & ":" & r("Permissions").ToString()).OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>
    ''' Folders are rows of PasswordLists, told apart from lists by the Folder column. Rows(0)
    ''' throws when no row has that ID.
    ''' </summary>
    Friend Shared Function Row(listID As Integer) As DataRow
        Return Api.Query("SELECT * FROM [PasswordLists] WHERE PasswordListID = @id", "@id", listID).Rows(0)
    End Function

    Private Shared Function GetFolders(query As String) As HttpResponseMessage
        ' The query is appended as given, so callers escape each value with Enc first.
        Return Api.Send("GET", "api/folders?" & query, headers:=KeyHeader(Api.SystemKey))
    End Function

    Private Shared Function Enc(s As String) As String
        ' Escapes the double quotes that ask for an exact match as well, so "Web" in quotes is
        ' sent as %22Web%22.
        Return Uri.EscapeDataString(s)
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub ReadFolders_ByNameDescriptionTreePathAndSite()
        ' Unique names keep these folders apart from other rows in the shared database, so
        ' Assert.Single can expect exactly one hit.
        Dim parentName = Unique("Infra")
        Dim childName = Unique("Web")
        Dim parent = CreateFolder(parentName, ",""SiteID"":""0""")
        Dim child = CreateFolder(childName, ",""NestUnderFolderID"":""" & parent & """")

        ' Three filters are combined: an exact, quoted name match on the child, the parent's name
        ' as a TreePath substring, and site 0. Only the child passes all three.
        Dim r = GetFolders("FolderName=" & Enc("""" & childName & """") & "&TreePath=" & Enc(parentName) & "&SiteID=0")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim found = JArray.Parse(text)
        Assert.Single(found)
        Assert.Equal(child, found(0)("FolderID").Value(Of Integer)())
        Assert.Equal(childName, found(0)("FolderName").ToString())
        Assert.Equal("d " & childName, found(0)("Description").ToString())
        ' The GET reply's TreePath ends with the folder's own name: backslash, parent, backslash,
        ' child.
        Assert.Equal("\" & parentName & "\" & childName, found(0)("TreePath").ToString())

        ' The parent's description "d " plus its name contains the parent's name; the child's
        ' description does not, so only the parent is found.
        r = GetFolders("Description=" & Enc(parentName))
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        found = JArray.Parse(text)
        Assert.Single(found)
        ' For a root folder the reply is a single backslash followed by its own name.
        Assert.Equal("\" & parentName, found(0)("TreePath").ToString())

        ' The stored column holds only the ancestors, so a root folder stores a lone backslash.
        ' The GET reply adds the folder's own name to this stored path.
        Assert.Equal("\" & parentName, Row(child)("TreePath"))
        Assert.Equal("\", Row(parent)("TreePath"))
        Assert.True(CBool(Row(child)("Folder")))
    End Sub

    <Fact>
    Public Sub CreateFolders_AtRootAndNested_PropagatingPermissions()
        ' Only userA is in the group, so userA's direct grant and the group grant stay separate
        ' ACL rows.
        Dim userA = AddUser(), userB = AddUser()
        Dim group = AddGroup(Unique("Group"), userA)
        Dim rootName = Unique("Root")
        ' PropagatePermissions on the root is what the nested folder's copied ACL is later checked
        ' against. Guide is stored as sent.
        Dim root = CreateFolder(rootName, ",""PropagatePermissions"":true,""Guide"":""read me""")
        ' Three grants go on the root before the nested folder exists: A to userA, V to userB and
        ' M to the group. So the nested folder's matching ACL has to be set when it is created.
        For Each grant In {"""ApplyPermissionsForUserID"":""" & userA & """,""Permission"":""A""", """ApplyPermissionsForUserID"":""" & userB & """,""Permission"":""V""", """ApplyPermissionsForSecurityGroupID"":""" & group & """,""Permission"":""M"""}
            ' The key travels in the JSON body with no header, and the grant call accepts it.
            Dim g = Api.Send("POST", "api/folderpermissions", "{""FolderID"":""" & root & """," & grant & ",""APIKey"":""" & Api.SystemKey & """}")
            Assert.True(g.StatusCode = Net.HttpStatusCode.Created, Api.Body(g))
        Next

        Dim nestedName = Unique("Nested")
        Dim r = PostFolder("""FolderName"":""" & nestedName & """,""Description"":""inner"",""NestUnderFolderID"":""" & root & """")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Dim created = JObject.Parse(text)
        Dim nested = created("FolderID").Value(Of Integer)()
        Assert.Equal(nestedName, created("FolderName").ToString())
        ' Unlike the GET reply, the POST reply's TreePath is the stored ancestor path alone,
        ' without the new folder's name.
        Assert.Equal("\" & rootName, created("TreePath").ToString())

        Dim rootRow = Row(root)
        Assert.Equal(rootName, rootRow("PasswordList"))
        Assert.Equal("read me", rootRow("Guide"))
        Assert.True(CBool(rootRow("Folder")))
        Assert.True(CBool(rootRow("PropagatePermissions")))
        ' The root, which took its grants through folderpermissions, has ManualFolderPermissions
        ' set. The folder given only template permissions in a later test has it clear.
        Assert.True(CBool(rootRow("ManualFolderPermissions")))
        ' A top-level folder records ParentListID 0 in TreeViewState.
        Assert.Equal(0, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", root)))

        Dim nestedRow = Row(nested)
        Assert.True(CBool(nestedRow("Folder")))
        Assert.True(CBool(nestedRow("PropagatePermissions")))
        Assert.Equal("\" & rootName, nestedRow("TreePath"))
        Assert.Equal(root, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", nested)))
        ' Sorted the same way Acl sorts, so Assert.Equal compares element by element.
        Dim expected = {userA & ":A", userB & ":V", "group:" & group & ":M"}.OrderBy(Function(s) s).ToList()
        Assert.Equal(expected, Acl(root))
        Assert.Equal(expected, Acl(nested))
        ' Creating the nested folder writes exactly one 'Folder Added' audit row for it.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Folder Added' AND PasswordListID = @id", "@id", nested)))
    End Sub

    ' ---------------------------------------------------------------- rules

    <Fact>
    Public Sub ReadFolders_ExactOrSubstringMatch_SiteFilters_NoResults_AndKeySources()
        Dim stem = Unique("Match")
        ' The short folder's name equals the stem; the long one contains the stem and sits on site
        ' 7.
        Dim shortID = CreateFolder(stem)
        Dim longID = CreateFolder(stem & "-longer", ",""SiteID"":""7""")

        ' A quoted value is matched exactly, any other value as a substring.
        Dim r = GetFolders("FolderName=" & Enc("""" & stem & """"))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        ' A quoted value matches only the name that equals the stem exactly.
        Assert.Equal({shortID}, JArray.Parse(text).Select(Function(f) f("FolderID").Value(Of Integer)()).ToArray())
        r = GetFolders("FolderName=" & Enc(stem))
        ' Both sides are sorted, since the order of the reply is not what is tested.
        Assert.Equal({longID, shortID}.OrderBy(Function(i) i), JArray.Parse(Api.Body(r)).Select(Function(f) f("FolderID").Value(Of Integer)()).OrderBy(Function(i) i))
        r = GetFolders("FolderName=" & Enc(stem) & "&SiteID=7")
        ' The site filter narrows the two substring hits to the one on site 7.
        Assert.Equal({longID}, JArray.Parse(Api.Body(r)).Select(Function(f) f("FolderID").Value(Of Integer)()).ToArray())
        ' "Internal" picks folders whose site has no SiteLocations row.
        r = GetFolders("FolderName=" & Enc(stem) & "&SiteLocation=Internal&SiteID=0")
        ' The short folder was made with no SiteID and is still found under SiteID=0, so it sits
        ' on site 0.
        Assert.Equal({shortID}, JArray.Parse(Api.Body(r)).Select(Function(f) f("FolderID").Value(Of Integer)()).ToArray())
        ' A password list is not a folder.
        Dim listName = Unique("NotAFolder")
        ' The list's name contains "NotAFolder", but its row is not a folder.
        CreateList(listName)
        r = GetFolders("FolderName=" & Enc(listName))
        ' A search with no hits answers 404 with a message, not 200 with an empty array.
        Assert.Equal(Net.HttpStatusCode.NotFound, r.StatusCode)
        Assert.Contains("return zero results", Api.Body(r))

        ' The key comes from the query string or, without one there, from the header.
        r = Api.Send("GET", "api/folders?FolderName=" & Enc(stem) & "&APIKey=" & Api.SystemKey)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        ' A wrong key in the query string is refused even with the right key in the header. The
        ' header is only consulted when the query string carries no key.
        r = Api.Send("GET", "api/folders?FolderName=" & Enc(stem) & "&APIKey=wrong", headers:=KeyHeader(Api.SystemKey))
        Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)
        r = Api.Send("GET", "api/folders?FolderName=" & Enc(stem))
        Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)
        Assert.Contains("validate the API Key", Api.Body(r))
    End Sub

    <Fact>
    Public Sub CreateFolder_CopiesPermissionsFromListOrTemplate_AndTakesParentSite()
        ' Only userB is in the group, so the group grant and userB's template grant can be told
        ' apart in the copied ACLs.
        Dim userA = AddUser(), userB = AddUser()
        Dim group = AddGroup(Unique("Group"), userB)
        Dim source = CreateList(Unique("Source"))
        ' Any grant rows written when the list was created are removed first, so the source holds
        ' exactly the two rows inserted next.
        Api.Exec("DELETE FROM [PasswordListsACL] WHERE PasswordListID = @id", "@id", source)
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@id, @u, 'M', 0)", "@id", source, "@u", userA)
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, SecurityGroupID, Permissions, MobileAccess) VALUES (@id, @g, 'V', 0)", "@id", source, "@g", group)
        ' The insert and SCOPE_IDENTITY run as one batch, giving the new template's ID. The
        ' template gets a single grant: A to userB.
        Dim template = CInt(Api.Exec("INSERT INTO [PasswordListTemplates] (PasswordList, Description) VALUES (@n, 'tpl'); SELECT SCOPE_IDENTITY()", "@n", Unique("Tpl")))
        Api.Exec("INSERT INTO [PasswordListTemplatesACL] (PasswordListTemplateID, UserID, Permissions, MobileAccess) VALUES (@t, @u, 'A', 0)", "@t", template, "@u", userB)

        Dim fromList = CreateFolder(Unique("FromList"), ",""CopyPermissionsFromPasswordListID"":""" & source & """,""PropagatePermissions"":true")
        ' The copy takes both the user row and the group row, with their letters unchanged.
        Assert.Equal({userA & ":M", "group:" & group & ":V"}.OrderBy(Function(s) s).ToList(), Acl(fromList))
        ' A folder grant writes the folder's row only: no audit of the grant.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Access Granted' AND PasswordListID = @id", "@id", fromList)))

        Dim parent = CreateFolder(Unique("Remote"), ",""SiteID"":""5""")
        ' The nested folder asks for site 0 under a parent on site 5. The parent propagates
        ' nothing and holds no grants, so the template is its only source of grants.
        Dim fromTemplate = CreateFolder(Unique("FromTpl"), ",""CopyPermissionsFromTemplateID"":""" & template & """,""NestUnderFolderID"":""" & parent & """,""SiteID"":""0""")
        ' Exactly the template's one row, and nothing else.
        Assert.Equal({userB & ":A"}.ToList(), Acl(fromTemplate))
        ' A parent on a remote site gives the nested folder its site, whatever the body says.
        Assert.Equal(5, CInt(Row(fromTemplate)("SiteID")))
        ' Neither flag is set: the body did not ask for propagation, and no grant was made on this
        ' folder directly.
        Assert.False(CBool(Row(fromTemplate)("PropagatePermissions")))
        Assert.False(CBool(Row(fromTemplate)("ManualFolderPermissions")))
    End Sub

    <Fact>
    Public Sub CreateFolder_Refusals_WriteNothing()
        ' Because this parent propagates, any folder nested under it takes its ACL from the
        ' parent.
        Dim parent = CreateFolder(Unique("Propagating"), ",""PropagatePermissions"":true")
        Dim list = CreateList(Unique("Source"))
        Dim name = Unique("Refused")

        ' A folder under a propagating parent takes its permissions from it, none other.
        Dim r = PostFolder("""FolderName"":""" & name & """,""NestUnderFolderID"":""" & parent & """,""CopyPermissionsFromPasswordListID"":""" & list & """,""PropagatePermissions"":false")
        Assert.Equal(Net.HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Contains("inheriting permissions from an upper-level Folder", Api.Body(r))

        ' A body with no FolderName is refused before anything is written.
        r = PostFolder("""Description"":""" & name & """")
        Assert.Equal(Net.HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Contains("The Folder Name field is mandatory", Api.Body(r))

        ' The right key in the body does not help when the header carries a wrong one, so a
        ' present header is what gets checked.
        r = Api.Send("POST", "api/folders", "{""FolderName"":""" & name & """,""APIKey"":""" & Api.SystemKey & """}", KeyHeader("wrong"))
        Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)
        ' A wrong key in the body, with no header, is refused too.
        r = Api.Send("POST", "api/folders", "{""FolderName"":""" & name & """,""APIKey"":""wrong""}")
        Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)

        ' The refused calls used the name either as FolderName or as Description, so a zero count
        ' shows that none of them left a row.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordLists] WHERE PasswordList = @n OR Description = @n", "@n", name)))

        ' The key in the body serves when there is no header.
        r = Api.Send("POST", "api/folders", "{""FolderName"":""" & name & """,""APIKey"":""" & Api.SystemKey & """}")
        Assert.Equal(Net.HttpStatusCode.Created, r.StatusCode)
        ' Folder = 1 confirms the accepted call made a folder, not a list.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordLists] WHERE PasswordList = @n AND Folder = 1", "@n", name)))
    End Sub

End Class
