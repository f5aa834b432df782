Imports Newtonsoft.Json.Linq

''' <summary>
''' Password lists through HTTP against the started program: read, create, search, templates and
''' the API key listing, with the key rules and request checks these rest on.
''' </summary>
Public Class PasswordListsTests

    ''' <summary>POSTs a PasswordListPost (JSON fields without braces) with the system key in the header.</summary>
    Private Shared Function Post(fields As String) As HttpResponseMessage
        ' Callers pass fields that start with a quote. Extra fields are appended after a leading
        ' comma, so the braces added here close a valid JSON object.
        Return Api.Send("POST", "api/passwordlists", "{" & fields & "}", KeyHeader(Api.SystemKey))
    End Function

    ''' <summary>
    ''' Creates a list through the API and returns its new PasswordListID. If the status is not 201
    ''' Created, the assertion ends the test with the server's body as the message, so callers never
    ''' see an id from a failed create.
    ''' </summary>
    Private Shared Function CreateList(name As String, Optional more As String = "") As Integer
        ' Example: name "X" and more ",""SiteID"":""3""" produce the body
        ' {"PasswordList":"X","Description":"d X","SiteID":"3"} once Post adds the braces. This
        ' means `more` must begin with a comma or be empty.
        Dim r = Post("""PasswordList"":""" & name & """,""Description"":""d " & name & """" & more)
        Dim text = Api.Body(r)
        ' The body text is the assertion message, so a refused create shows the server's reason
        ' rather than only a status mismatch.
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)("PasswordListID").Value(Of Integer)()
    End Function

    ''' <summary>Gives a list its own API key, stored as the program stores it: "PasswordListID¿key", encrypted.</summary>
    Private Shared Sub SetListKey(id As Integer, key As String)
        ' The list id goes in front of the key before encryption. For list 12 with key
        ' "keyOfListA", the stored bytes decrypt to "12¿keyOfListA", which
        ' ListAPIKeys_DecryptedPerListAndFolder reads back.
        Api.Exec("UPDATE [PasswordLists] SET APIKey = @k WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(id & "¿" & key), "@id", id)
    End Sub

    ''' <summary>A folder in the tree, written through the stand-in (the folder API is not part of these jobs).</summary>
    Private Shared Function AddFolder(name As String, propagate As Boolean, siteID As Integer) As Integer
        ' The row is a folder (Folder = 1) at TreePath "\", never private, with the caller's
        ' propagate flag and site. SCOPE_IDENTITY comes back as a decimal, hence CInt.
        ' CreatePasswordList_PermissionSources and the site test rely on the propagate flag and
        ' the SiteID set here.
        Dim id = CInt(Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath, Folder, PropagatePermissions, SiteID, PrivatePasswordList) VALUES (@n, '', '\', 1, @p, @s, 0); SELECT SCOPE_IDENTITY()", "@n", name, "@p", propagate, "@s", siteID))
        ' ParentListID 0 places the folder at the top of the tree. Lists nested under it later get
        ' this folder's id as their ParentListID, which
        ' CreatePasswordLists_AtRootAndFromTemplateUnderFolder checks.
        Api.Exec("INSERT INTO [TreeViewState] (PasswordListID, ParentListID) VALUES (@id, 0)", "@id", id)
        Return id
    End Function

    ''' <summary>
    ''' Inserts a template whose settings are deliberately unlike a default list, so a list built
    ''' from it can be told apart. It then adds the matching column settings row, and returns the
    ''' new template id.
    ''' </summary>
    Private Shared Function AddTemplate(name As String, inbuilt As Boolean) As Integer
        ' Read against the column list: AllowExport 0, TimeBasedAccessRequired 1,
        ' PreventPasswordReuse 7, PasswordResetSchedule "02:30" and AddDaysToExpiryDate 45. The
        ' nested-list test expects these exact values back on a list created from the template.
        Dim id = CInt(Api.Exec("INSERT INTO [PasswordListTemplates] (PasswordList, Description, ImageFileName, Guide, Inbuilt, AllowExport, PrivatePasswordList, TimeBasedAccessRequired, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, AuthenticationType, AuthenticationPerSession, PreventExpiryDateModification, SetExpiryDate, ResetExpiryDate, PreventDragDrop, PreventBadPasswordUse, ProvideAccessReason, ShowActiveDirectoryActions, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, ForcePasswordGenerator, HidePasswords, ShowGuide, OneTimePasswords, NoApprovers, DisableNotifications) " &
                               "VALUES (@n, 'template', 'tpl.png', 'template guide', @i, 0, 0, 1, 1, 0, '', 7, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, '02:30', 45, 0, 1, 0, 1, 0, 2, 1); SELECT SCOPE_IDENTITY()", "@n", name, "@i", inbuilt))
        ' The template needs its column settings row as well. GenericField1_Settings is the one
        ' value set apart from the other generic fields, and the create test reads it back from
        ' the new list's own column settings.
        Api.Exec("INSERT INTO [PasswordListTemplateColumnSettings] (PasswordListTemplateID, UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings) " &
                 "VALUES (@id, 'True;True;;;;;;;False', 'False;False;;;;;;;False', 'False;False;;;;;;;False', 'True;False;;;;;;;False', 'True;True;;;;;;;False', 'True;True;;;;;;;False', 'False;False;;;;;;;False', 'True;False;;;;;;;False', 'True;False;Tag;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False')", "@id", id)
        Return id
    End Function

    ''' <summary>
    ''' Counts audit rows for one activity and one list. Lists are created fresh in each test, so
    ''' the expected counts describe only that test's calls.
    ''' </summary>
    Private Shared Function AuditCount(activity As String, listID As Integer) As Integer
        Return CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = @a AND PasswordListID = @id", "@a", activity, "@id", listID))
    End Function

    ''' <summary>
    ''' Rows(0) throws when the id has no row, so a missing list fails the test at this point
    ''' instead of returning Nothing.
    ''' </summary>
    Private Shared Function Row(listID As Integer) As DataRow
        Return Api.Query("SELECT * FROM [PasswordLists] WHERE PasswordListID = @id", "@id", listID).Rows(0)
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub CreatePasswordLists_AtRootAndFromTemplateUnderFolder()
        Dim folderName = Unique("Folder")
        Dim folder = AddFolder(folderName, False, 0)
        Dim template = AddTemplate(Unique("Tpl"), False)
        Dim rootName = Unique("Root")
        Dim nestedName = Unique("Nested")

        ' The root list is created with defaults only, while the nested one below asks for a
        ' parent folder, a template to copy and a link to that template. Ids are sent as JSON
        ' strings.
        Dim rootID = CreateList(rootName)
        Dim r = Post("""PasswordList"":""" & nestedName & """,""Description"":""nested"",""NestUnderFolderID"":""" & folder & """,""CopySettingsFromTemplateID"":""" & template & """,""LinkToTemplate"":true")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Dim nested = JObject.Parse(text)
        Dim nestedID = nested("PasswordListID").Value(Of Integer)()
        Assert.Equal(nestedName, nested("PasswordList").ToString())
        ' The TreePath of a new list is its parent's path. Here the folder sits at "\", so the
        ' nested list gets "\" & folderName, and a list created at the top gets plain "\".
        Assert.Equal("\" & folderName, nested("TreePath").ToString())
        ' These four values exist only in the template inserted by AddTemplate, so they prove the
        ' settings were copied rather than defaulted.
        Assert.Equal(7, nested("PreventPasswordReuse").Value(Of Integer)())
        Assert.Equal(45, nested("AddDaysToExpiryDate").Value(Of Integer)())
        Assert.Equal("02:30", nested("PasswordResetSchedule").ToString())
        Assert.Equal("template guide", nested("Guide").ToString())

        Dim root = Row(rootID)
        Assert.Equal(rootName, root("PasswordList"))
        Assert.Equal("\", root("TreePath"))
        ' A default list allows export, whereas the template-based one below does not (AllowExport
        ' 0 in AddTemplate).
        Assert.True(CBool(root("AllowExport")))
        Assert.Equal(0, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", rootID)))
        ' AuthorisedAPICalls is stored encrypted. The decrypted value is passed through
        ' Common.ExtractPasswordValue, with the table, key column, id and column name, before it
        ' is compared with the default flag string.
        Assert.Equal("True:True:True:True:False:False", Common.ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(rootID), "AuthorisedAPICalls", Passwordstate.Crypto.AES_Decrypt(CType(root("AuthorisedAPICalls"), Byte()))))
        ' The default UserName column setting differs from the template's, so the nested list's
        ' column settings can be told apart from a default list's.
        Assert.Equal("True;False;;;;;;;False", Api.Exec("SELECT UserName_Settings FROM [PasswordListColumnSettings] WHERE PasswordListID = @id", "@id", rootID))

        Dim nestedRow = Row(nestedID)
        Assert.False(CBool(nestedRow("AllowExport")))
        Assert.True(CBool(nestedRow("TimeBasedAccessRequired")))
        Assert.Equal("\" & folderName, nestedRow("TreePath"))
        ' Nesting writes the folder's id as ParentListID. The root list got 0 instead.
        Assert.Equal(folder, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", nestedID)))
        Assert.Equal("True;False;Tag;1;;;;False;False", Api.Exec("SELECT GenericField1_Settings FROM [PasswordListColumnSettings] WHERE PasswordListID = @id", "@id", nestedID))
        ' The LinkedPasswordLists row exists because LinkToTemplate was true together with a
        ' template id. CreatePasswordList_RefusesBadKeysAndInconsistentRequests shows that linking
        ' without a template is refused.
        Assert.Equal(template, CInt(Api.Exec("SELECT PasswordListTemplateID FROM [LinkedPasswordLists] WHERE PasswordListID = @id", "@id", nestedID)))
        ' Each create writes exactly one "Password List Added" row.
        Assert.Equal(1, AuditCount("Password List Added", rootID))
        Assert.Equal(1, AuditCount("Password List Added", nestedID))
    End Sub

    <Fact>
    Public Sub ReadPasswordLists_WithSystemKeyOrListKey_FromQueryStringOrHeader()
        Dim nameA = Unique("ReadA")
        Dim nameB = Unique("ReadB")
        Dim a = CreateList(nameA)
        Dim b = CreateList(nameB)
        SetListKey(a, "keyOfListA")

        ' The list's own key works in the query string. Even a single-id read comes back as a JSON
        ' array, hence the index (0).
        Dim r = Api.Send("GET", "api/passwordlists/" & a & "?APIKey=keyOfListA")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Assert.Equal(nameA, JArray.Parse(text)(0)("PasswordList").ToString())

        ' List b has no key of its own, so it is read with the system-wide key sent in the header.
        r = Api.Send("GET", "api/passwordlists/" & b, headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Assert.Equal(nameB, JArray.Parse(text)(0)("PasswordList").ToString())

        ' The full listing includes lists from other tests, so only membership is checked, not the
        ' count or order.
        r = Api.Send("GET", "api/passwordlists", headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim names = JArray.Parse(text).Select(Function(l) l("PasswordList").ToString()).ToList()
        Assert.Contains(nameA, names)
        Assert.Contains(nameB, names)

        ' The system-wide key is also accepted in the query string for the full listing.
        r = Api.Send("GET", "api/passwordlists?APIKey=" & Api.SystemKey)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Contains(nameB, Api.Body(r))

        ' Each list was read once by id and appears in both full listings, yet each ends up with
        ' one "Password List Retrieved" row. The full listings therefore add no such row of their
        ' own for these lists.
        Assert.Equal(1, AuditCount("Password List Retrieved", a))
        Assert.Equal(1, AuditCount("Password List Retrieved", b))
    End Sub

    <Fact>
    Public Sub SearchPasswordLists_ByNameDescriptionTreePathAndSite()
        Dim stem = Unique("Srch")
        Dim folderName = Unique("SrchFolder")
        Dim folder = AddFolder(folderName, False, 0)
        Dim a = CreateList(stem & "-Alpha")
        ' Passes the folder through CreateList's optional fields, so list b is created under the
        ' folder and list a stays at the top.
        Dim b = CreateList(stem & "-Beta", ",""NestUnderFolderID"":""" & folder & """")

        Dim r = Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem, headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim found = JArray.Parse(text)
        ' The assertion needs exactly these two names, with Alpha before Beta. A search on the
        ' stem matches it as part of a name, since both lists carry a suffix.
        Assert.Equal({stem & "-Alpha", stem & "-Beta"}, found.Select(Function(l) l("PasswordList").ToString()).ToArray())
        ' Search results show TreePath including the list's own name, unlike the parent-only
        ' TreePath stored on the row. For folder "F" and list "S-Beta" this gives "\F\S-Beta" here
        ' but "\F" in the table.
        Assert.Equal("\" & stem & "-Alpha", found(0)("TreePath").ToString())
        Assert.Equal("\" & folderName & "\" & stem & "-Beta", found(1)("TreePath").ToString())

        ' Combines every filter, with the key in the query string. Quoting the name with %22 asks
        ' for the whole name; SearchPasswordLists_KeysAndWhatIsLeftOut shows that the quoted stem
        ' alone matches nothing.
        r = Api.Send("GET", "api/searchpasswordlists?APIKey=" & Api.SystemKey & "&PasswordList=%22" & stem & "-Beta%22&Description=Beta&TreePath=" & folderName & "&SiteID=0&SiteLocation=Internal")
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        found = JArray.Parse(text)
        Assert.Equal(1, found.Count)
        Assert.Equal(b, found(0)("PasswordListID").Value(Of Integer)())

        Assert.Equal(1, AuditCount("Password List Retrieved", a))
        ' Search writes a Retrieved row for each list it returns. List a was returned once (the
        ' first search) and list b twice (both searches).
        Assert.Equal(2, AuditCount("Password List Retrieved", b))
    End Sub

    <Fact>
    Public Sub ReadPasswordListTemplates_ByType()
        Dim inbuiltName = Unique("TplIn")
        Dim ownName = Unique("TplOwn")
        Dim inbuilt = AddTemplate(inbuiltName, True)
        Dim own = AddTemplate(ownName, False)

        ' The id in the path selects the template type: 1 returns inbuilt templates only, 2
        ' returns user-made ones only, and 0 returns both, as the three blocks below assert.
        Dim r = Api.Send("GET", "api/passwordlisttemplates/1", headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim names = JArray.Parse(text).Select(Function(t) t("PasswordList").ToString()).ToList()
        Assert.Contains(inbuiltName, names)
        Assert.DoesNotContain(ownName, names)

        r = Api.Send("GET", "api/passwordlisttemplates/2", headers:=KeyHeader(Api.SystemKey))
        Dim templates = JArray.Parse(Api.Body(r))
        ' Single throws unless the template name appears exactly once in the user-made set.
        Dim mine = templates.Single(Function(t) t("PasswordList").ToString() = ownName)
        Assert.Equal(own, mine("PasswordListTemplateID").Value(Of Integer)())
        Assert.False(mine("Inbuilt").Value(Of Boolean)())
        Assert.DoesNotContain(inbuiltName, templates.Select(Function(t) t("PasswordList").ToString()))

        r = Api.Send("GET", "api/passwordlisttemplates/0", headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.Contains(inbuiltName, text)
        Assert.Contains(ownName, text)
        ' Confirms that reading templates leaves the inbuilt flag on the row unchanged.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordListTemplates] WHERE PasswordListTemplateID = @id AND Inbuilt = 1", "@id", inbuilt)))
    End Sub

    <Fact>
    Public Sub ListAPIKeys_DecryptedPerListAndFolder()
        Dim nameA = Unique("KeyA")
        Dim nameB = Unique("KeyB")
        Dim a = CreateList(nameA)
        Dim b = CreateList(nameB)
        Dim folder = AddFolder(Unique("KeyFolder"), False, 0)
        SetListKey(a, "aaaa-key")
        SetListKey(b, "bbbb-key")
        ' A folder can hold a key too. It is listed with "NA" for the password-retrieval flag,
        ' because it holds no passwords of its own.
        SetListKey(folder, "ffff-key")

        Dim r = Api.Send("GET", "api/apikeys", headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim keys = JArray.Parse(text)
        ' Single fails if a list is missing from the listing or appears twice. The listing returns
        ' the decrypted key without the id prefix shown in SetListKey.
        Dim keyA = keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = a)
        Assert.Equal("aaaa-key", keyA("APIKey").ToString())
        Assert.Equal(nameA, keyA("PasswordList").ToString())
        ' Per-list flags come back as the strings "True" or "False", not JSON booleans, which is
        ' why they are compared with ToString.
        Assert.Equal("True", keyA("RetrievePasswords").ToString())
        Assert.Equal("False", keyA("ReturnBlankPasswordsGenericFields").ToString())
        Assert.Equal("bbbb-key", keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = b)("APIKey").ToString())
        Dim keyF = keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = folder)
        Assert.Equal("ffff-key", keyF("APIKey").ToString())
        Assert.True(keyF("Folder").Value(Of Boolean)())
        Assert.Equal("NA", keyF("RetrievePasswords").ToString())

        ' The key listing also accepts the system-wide key from the query string.
        r = Api.Send("GET", "api/apikeys?APIKey=" & Api.SystemKey)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("aaaa-key", Api.Body(r))
        ' The keys stay encrypted in the database.
        Assert.Equal(a & "¿aaaa-key", Passwordstate.Crypto.AES_Decrypt(CType(Row(a)("APIKey"), Byte())))
    End Sub

    ' ---------------------------------------------------------------- rules and error paths

    Private Shared Sub AssertRefused(r As HttpResponseMessage, status As Net.HttpStatusCode, phrase As String)
        ' The status and body go into the failure message. The phrase only has to appear somewhere
        ' in the body.
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = status, r.StatusCode & " " & text)
        Assert.Contains(phrase, text)
    End Sub

    ''' <summary>
    ''' Saves the current SystemSettings value, sets the new one, runs the action, and restores the
    ''' saved value in Finally, so a failing assertion inside still leaves the setting as it was.
    ''' The column name is spliced into the SQL, so only literal column names are passed. The UPDATE
    ''' has no WHERE and changes every row of the table.
    ''' </summary>
    Private Shared Sub WithSetting(column As String, value As Object, action As Action)
        Dim before = Api.Exec("SELECT " & column & " FROM [SystemSettings]")
        Api.Exec("UPDATE [SystemSettings] SET " & column & " = @v", "@v", value)
        Try
            action()
        Finally
            Api.Exec("UPDATE [SystemSettings] SET " & column & " = @v", "@v", before)
        End Try
    End Sub

    Private Shared Function AddUser() As String
        ' The id is lower-cased here. CreatePasswordList_PermissionSources then sends it
        ' upper-cased and expects the stored ACL row to hold this lower-case form.
        Dim id = Unique("user").ToLower()
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress) VALUES (@u, 'Test', 'User', 'test@example.com')", "@u", id)
        Return id
    End Function

    <Fact>
    Public Sub ReadPasswordList_RefusesWrongMissingOrOtherListsKey()
        Dim a = CreateList(Unique("KeyedA"))
        Dim b = CreateList(Unique("KeyedB"))
        Dim unkeyed = CreateList(Unique("Unkeyed"))
        SetListKey(a, "key-a")
        SetListKey(b, "key-b")
        ' Failed calls are counted as a delta from this snapshot rather than as an absolute
        ' number, because other tests also write "Failed API Call" rows.
        Dim failedBefore = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call'"))

        ' Shared prefix of the message for a wrong, missing or foreign list key on a single-list
        ' read.
        Const BadListKey = "An error has occurred trying to validate the API Key for PasswordListID"
        AssertRefused(Api.Send("GET", "api/passwordlists/" & a & "?APIKey=wrong"), Net.HttpStatusCode.Unauthorized, BadListKey)
        ' Sending no key at all to a keyed list gives the same 401 as a wrong key.
        AssertRefused(Api.Send("GET", "api/passwordlists/" & a), Net.HttpStatusCode.Unauthorized, BadListKey)
        ' Key "key-a" is valid only for list a. Sent in the header for list b, it is refused.
        AssertRefused(Api.Send("GET", "api/passwordlists/" & b, headers:=KeyHeader("key-a")), Net.HttpStatusCode.Unauthorized, BadListKey)
        ' A list without its own key takes only the system-wide key.
        AssertRefused(Api.Send("GET", "api/passwordlists/" & unkeyed & "?APIKey=key-a"), Net.HttpStatusCode.Unauthorized, BadListKey)
        ' This successful read adds no failed-call row. It is the only call in this test that is
        ' not counted among the seven failures.
        Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", "api/passwordlists/" & unkeyed & "?APIKey=" & Api.SystemKey).StatusCode)
        ' Every list is read with the system-wide key only; a list's key does not open them all.
        AssertRefused(Api.Send("GET", "api/passwordlists?APIKey=key-a"), Net.HttpStatusCode.Unauthorized, "validate the API Key")
        AssertRefused(Api.Send("GET", "api/passwordlists"), Net.HttpStatusCode.Unauthorized, "Please ensure a valid API Key is specified")
        ' An unknown id is a 404 even with the system-wide key.
        AssertRefused(Api.Send("GET", "api/passwordlists/987654321", headers:=KeyHeader(Api.SystemKey)), Net.HttpStatusCode.NotFound, "PasswordListID '987654321' Not Found in the Database.")

        Assert.Equal(0, AuditCount("Password List Retrieved", a))
        Assert.Equal(0, AuditCount("Password List Retrieved", b))
        ' Seven refusals come before this line (wrong, missing and foreign key, unkeyed list with
        ' a list key, all-lists with a list key, no key, unknown id). Each adds one failed-call
        ' row, including the 404.
        Assert.Equal(failedBefore + 7, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call'")))
    End Sub

    <Fact>
    Public Sub ReadPasswordList_PrivateListsIPRangesAndQueryStringKeys()
        Dim user = AddUser()
        Dim privateName = Unique("Private")
        ' A private list needs Permission "A" for a named user.
        ' CreatePasswordList_RefusesBadKeysAndInconsistentRequests shows that other permissions,
        ' groups or a missing user are refused.
        Dim p = CreateList(privateName, ",""PrivatePasswordList"":true,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & user & """")
        SetListKey(p, "key-private")
        Dim fenced = CreateList(Unique("Fenced"))
        ' Allowed IP ranges are stored encrypted, like the list key. The wildcard range
        ' deliberately does not cover the local address the tests call from.
        Api.Exec("UPDATE [PasswordLists] SET APIAllowedIPRanges = @r WHERE PasswordListID = @id", "@r", Passwordstate.Crypto.AES_Encrypt("10.20.30.*"), "@id", fenced)

        ' A private list is hidden from the system-wide key (once that key is in use) but opens with its own key.
        Dim all = Api.Send("GET", "api/passwordlists", headers:=KeyHeader(Api.SystemKey))
        Assert.DoesNotContain(privateName, Api.Body(all))
        ' With the system-wide key the private list is reported as not found rather than refused.
        AssertRefused(Api.Send("GET", "api/passwordlists/" & p, headers:=KeyHeader(Api.SystemKey)), Net.HttpStatusCode.NotFound, "Not Found in the Database")
        Dim own = Api.Send("GET", "api/passwordlists/" & p, headers:=KeyHeader("key-private"))
        Assert.Equal(Net.HttpStatusCode.OK, own.StatusCode)
        ' The private flag is returned as a JSON boolean, so Value(Of Boolean) reads it directly.
        Assert.True(JArray.Parse(Api.Body(own))(0)("PrivatePasswordList").Value(Of Boolean)())

        ' A list's own allowed IP ranges always admit the local address (the one these tests call from).
        Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", "api/passwordlists/" & fenced, headers:=KeyHeader(Api.SystemKey)).StatusCode)

        ' With PreventAPIKeyQS the key must come in the header.
        WithSetting("PreventAPIKeyQS", True,
            Sub()
                ' With the setting on, query-string keys get 403 whether they are a list key or
                ' the system-wide key. The header form on the next lines still succeeds.
                AssertRefused(Api.Send("GET", "api/passwordlists/" & p & "?APIKey=key-private"), Net.HttpStatusCode.Forbidden, "not allowed to be used in QueryStrings")
                AssertRefused(Api.Send("GET", "api/passwordlists?APIKey=" & Api.SystemKey), Net.HttpStatusCode.Forbidden, "not allowed to be used in QueryStrings")
                Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", "api/passwordlists/" & p, headers:=KeyHeader("key-private")).StatusCode)
            End Sub)

        ' List p has two Retrieved rows, from its two successful reads. The 404 read with the
        ' system-wide key and the 403 refusal add none.
        Assert.Equal(2, AuditCount("Password List Retrieved", p))
        Assert.Equal(1, AuditCount("Password List Retrieved", fenced))
        ' The private list's creator permission is stored as an ACL row with "A" for that user.
        Assert.Equal(user, Api.Exec("SELECT UserID FROM [PasswordListsACL] WHERE PasswordListID = @id AND Permissions = 'A'", "@id", p))
    End Sub

    <Fact>
    Public Sub CreatePasswordList_RefusesBadKeysAndInconsistentRequests()
        Dim user = AddUser()
        Dim groupName = Unique("Group")
        ' SCOPE_IDENTITY returns this group's id. It is used for lookups by id, and groupName for
        ' lookups by name.
        Dim group = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup) VALUES (@n, 0); SELECT SCOPE_IDENTITY()", "@n", groupName))
        ' Two groups share the "-twin" name, so looking a group up by that name is ambiguous (the
        ' "more than one Security Group" case below).
        Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup) VALUES (@n, 0); INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup) VALUES (@n, 0)", "@n", groupName & "-twin")
        ' A folder that propagates its permissions, for the refusal that forbids explicit
        ' permissions beneath it.
        Dim propagating = AddFolder(Unique("Propagating"), True, 0)
        Dim name = Unique("Refused")
        ' The fields are kept without braces so each request below can add its own fields after a
        ' comma.
        Dim n = """PasswordList"":""" & name & """,""Description"":""x"""

        ' Wrong key in the header, wrong key in the body, and no key at all all get the
        ' system-wide key message. Creating a list takes only the system-wide key.
        AssertRefused(Api.Send("POST", "api/passwordlists", "{" & n & "}", KeyHeader("wrong")), Net.HttpStatusCode.Unauthorized, "validate the System Wide API Key")
        AssertRefused(Api.Send("POST", "api/passwordlists", "{" & n & ",""APIKey"":""wrong""}"), Net.HttpStatusCode.Unauthorized, "validate the System Wide API Key")
        AssertRefused(Api.Send("POST", "api/passwordlists", "{" & n & "}"), Net.HttpStatusCode.Unauthorized, "validate the System Wide API Key")
        ' Each request from here on breaks exactly one rule while sending a valid system-wide key,
        ' so the status and phrase identify which rule was applied.
        AssertRefused(Post("""Description"":""no name"""), Net.HttpStatusCode.BadRequest, "The Password List name field is mandatory")
        AssertRefused(Post(n & ",""LinkToTemplate"":true"), Net.HttpStatusCode.BadRequest, "you must copy settings from the Template")
        AssertRefused(Post(n & ",""PrivatePasswordList"":true,""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """"), Net.HttpStatusCode.BadRequest, "you can only explicitly add Administrator Permissions")
        AssertRefused(Post(n & ",""PrivatePasswordList"":true,""Permission"":""A"",""ApplyPermissionsForSecurityGroupID"":""" & group & """"), Net.HttpStatusCode.BadRequest, "you cannot add permissions for a Security Group")
        AssertRefused(Post(n & ",""PrivatePasswordList"":true,""Permission"":""A"""), Net.HttpStatusCode.BadRequest, "you must specify a value for the ApplyPermissionsForUserID")
        ' Naming the same group both by id and by name is refused; only one of the two may be
        ' given.
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""" & group & """,""ApplyPermissionsForSecurityGroupName"":""" & groupName & """"), Net.HttpStatusCode.BadRequest, "please choose one or the other")
        ' Explicit permissions and copying permissions from another list cannot be combined.
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """,""CopyPermissionsFromPasswordListID"":""1"""), Net.HttpStatusCode.BadRequest, "you cannot copy permissions")
        AssertRefused(Post(n & ",""Permission"":""X"",""ApplyPermissionsForUserID"":""" & user & """"), Net.HttpStatusCode.BadRequest, "please use A, M or V")
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """,""ApplyPermissionsForSecurityGroupID"":""" & group & """"), Net.HttpStatusCode.BadRequest, "either a UserID or SecurityGroupID")
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForUserID"":""nobody-" & user & """"), Net.HttpStatusCode.BadRequest, "was not found in the database")
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupID"":""987654"""), Net.HttpStatusCode.BadRequest, "SecurityGroupID of '987654' was not found")
        ' The name matches the two twin groups, so the group cannot be resolved.
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & "-twin"""), Net.HttpStatusCode.BadRequest, "more than one Security Group")
        ' Under a folder that propagates its permissions, explicit permissions are refused.
        AssertRefused(Post(n & ",""Permission"":""V"",""ApplyPermissionsForUserID"":""" & user & """,""NestUnderFolderID"":""" & propagating & """"), Net.HttpStatusCode.BadRequest, "upper-level Folder is propagating its permissions")

        ' None of the refused requests wrote a list under this name.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordLists] WHERE PasswordList = @n", "@n", name)))
        ' The key may also come in the body when there is no header.
        Dim r = Api.Send("POST", "api/passwordlists", "{" & n & ",""APIKey"":""" & Api.SystemKey & """}")
        ' The same fields with the system-wide key in the body now succeed, once the earlier
        ' refusals have been checked to write nothing.
        Assert.Equal(Net.HttpStatusCode.Created, r.StatusCode)
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordLists] WHERE PasswordList = @n", "@n", name)))
    End Sub

    <Fact>
    Public Sub CreatePasswordList_PermissionSources()
        Dim user = AddUser()
        Dim groupName = Unique("Group")
        Dim group = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup) VALUES (@n, 0); SELECT SCOPE_IDENTITY()", "@n", groupName))

        ' Explicit grants: to a user, and to a security group named by its name.
        Dim forUser = CreateList(Unique("ForUser"), ",""Permission"":""M"",""ApplyPermissionsForUserID"":""" & user.ToUpper() & """")
        Dim forGroup = CreateList(Unique("ForGroup"), ",""Permission"":""V"",""ApplyPermissionsForSecurityGroupName"":""" & groupName & """")
        Dim acl = Api.Query("SELECT UserID, Permissions FROM [PasswordListsACL] WHERE PasswordListID = @id", "@id", forUser)
        Assert.Equal(1, acl.Rows.Count)
        Assert.Equal(user, acl.Rows(0)("UserID"))
        Assert.Equal("M", acl.Rows(0)("Permissions"))
        ' Granting the user permission writes one "Access Granted" audit row.
        Assert.Equal(1, AuditCount("Access Granted", forUser))
        Assert.Equal(group, CInt(Api.Exec("SELECT SecurityGroupID FROM [PasswordListsACL] WHERE PasswordListID = @id AND Permissions = 'V'", "@id", forGroup)))

        ' Copied from another list.
        Dim copied = CreateList(Unique("Copied"), ",""CopyPermissionsFromPasswordListID"":""" & forUser & """")
        ' Copying from forUser reproduces that list's "M" grant for the same user.
        Assert.Equal("M", Api.Exec("SELECT Permissions FROM [PasswordListsACL] WHERE PasswordListID = @id AND UserID = @u", "@id", copied, "@u", user))

        ' Inherited from a parent folder that propagates its permissions.
        Dim folder = AddFolder(Unique("Propagating"), True, 0)
        ' The ACL row is written directly on the folder, so any permission the new list has can
        ' only have been inherited.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, Permissions, MobileAccess) VALUES (@id, @u, 'A', 0)", "@id", folder, "@u", user)
        Dim inherited = CreateList(Unique("Inherited"), ",""NestUnderFolderID"":""" & folder & """")
        ' The nested list takes PropagatePermissions from its propagating parent as well as the
        ' parent's grant below.
        Assert.True(CBool(Row(inherited)("PropagatePermissions")))
        Assert.Equal("A", Api.Exec("SELECT Permissions FROM [PasswordListsACL] WHERE PasswordListID = @id AND UserID = @u", "@id", inherited, "@u", user))
    End Sub

    <Fact>
    Public Sub CreatePasswordList_SettingsCopiedFromListAndHostFromFolderOrSiteID()
        Dim site = CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation) VALUES (@n); SELECT SCOPE_IDENTITY()", "@n", Unique("Site")))
        Dim otherSite = CInt(Api.Exec("INSERT INTO [SiteLocations] (SiteLocation) VALUES (@n); SELECT SCOPE_IDENTITY()", "@n", Unique("Site")))
        Dim source = CreateList(Unique("Source"), ",""Guide"":""source guide""")
        ' The source row is changed directly so that the copied values differ from every default.
        Api.Exec("UPDATE [PasswordLists] SET PreventPasswordReuse = 9, HidePasswords = 1, AllowExport = 0 WHERE PasswordListID = @id", "@id", source)

        ' Post is used instead of CreateList, so the body is parsed without a status check; the
        ' field asserts below fail if the create did not work.
        Dim copy = JObject.Parse(Api.Body(Post("""PasswordList"":""" & Unique("Copy") & """,""Description"":""c"",""CopySettingsFromPasswordListID"":""" & source & """,""SiteID"":""" & site & """")))
        Assert.Equal(9, copy("PreventPasswordReuse").Value(Of Integer)())
        Assert.True(copy("HidePasswords").Value(Of Boolean)())
        Assert.Equal("source guide", copy("Guide").ToString())
        Assert.Equal(site, copy("SiteID").Value(Of Integer)())
        Dim copyRow = Row(copy("PasswordListID").Value(Of Integer)())
        ' AllowExport 0 is copied even though the create response is not checked for it.
        Assert.False(CBool(copyRow("AllowExport")))
        Assert.Equal(site, CInt(copyRow("SiteID")))

        ' No list or template to copy from: refused, and nothing is written for a list id of 0.
        Dim noSource = Post("""PasswordList"":""" & Unique("NoSource") & """,""Description"":""c"",""CopySettingsFromPasswordListID"":""987654""")
        AssertRefused(noSource, Net.HttpStatusCode.BadRequest, "CopySettingsFromPasswordListID of '987654' was not found")
        AssertRefused(Post("""PasswordList"":""" & Unique("NoTemplate") & """,""Description"":""c"",""CopySettingsFromTemplateID"":""987654"""), Net.HttpStatusCode.BadRequest, "CopySettingsFromTemplateID of '987654' was not found")
        ' Refused creates leave no TreeViewState row with PasswordListID 0, so nothing is written
        ' before the refusal.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [TreeViewState] WHERE PasswordListID = 0")))

        ' The parent folder's site wins over the SiteID asked for.
        Dim folder = AddFolder(Unique("SiteFolder"), False, otherSite)
        Dim nested = CreateList(Unique("Nested"), ",""NestUnderFolderID"":""" & folder & """,""SiteID"":""" & site & """")
        ' The folder was given otherSite and the request asked for site, yet the stored SiteID is
        ' the folder's.
        Assert.Equal(otherSite, CInt(Row(nested)("SiteID")))
    End Sub

    <Fact>
    Public Sub SearchPasswordLists_KeysAndWhatIsLeftOut()
        Dim stem = Unique("Hidden")
        Dim user = AddUser()
        Dim p = CreateList(stem & "-Private", ",""PrivatePasswordList"":true,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & user & """")
        AddFolder(stem & "-Folder", False, 0)
        Dim listed = CreateList(stem & "-Shared")
        SetListKey(listed, "key-shared")

        Dim r = Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem, headers:=KeyHeader(Api.SystemKey))
        Dim found = JArray.Parse(Api.Body(r))
        ' Of the private list, the folder and the shared list, only the shared list is returned.
        Assert.Equal({listed}, found.Select(Function(l) l("PasswordListID").Value(Of Integer)()).ToArray())

        Const BadKey = "An error has occurred trying to validate the API Key as specified in the 'System Settings' section"
        AssertRefused(Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem & "&APIKey=wrong"), Net.HttpStatusCode.Unauthorized, BadKey)
        ' A list's own key is refused for search; only the system-wide key is accepted.
        AssertRefused(Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem, headers:=KeyHeader("key-shared")), Net.HttpStatusCode.Unauthorized, BadKey)
        AssertRefused(Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem), Net.HttpStatusCode.Unauthorized, BadKey)
        ' The quoted stem asks for that exact name. No list is named exactly the stem, so the
        ' search gives 404 rather than an empty array.
        AssertRefused(Api.Send("GET", "api/searchpasswordlists?PasswordList=%22" & stem & "%22", headers:=KeyHeader(Api.SystemKey)), Net.HttpStatusCode.NotFound, "return zero results")
        WithSetting("PreventAPIKeyQS", True,
            Sub() AssertRefused(Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem & "&APIKey=" & Api.SystemKey), Net.HttpStatusCode.Forbidden, "not allowed to be used in QueryStrings"))

        ' The shared list has one Retrieved row, from the single successful search. The refused
        ' and empty searches add none.
        Assert.Equal(1, AuditCount("Password List Retrieved", listed))
        Assert.Equal(0, AuditCount("Password List Retrieved", p))
    End Sub

    <Fact>
    Public Sub ListAPIKeys_TakesOnlyTheSystemKeyAndLeavesOutPrivateLists()
        Dim user = AddUser()
        Dim p = CreateList(Unique("PrivKey"), ",""PrivatePasswordList"":true,""Permission"":""A"",""ApplyPermissionsForUserID"":""" & user & """")
        Dim sharedList = CreateList(Unique("SharedKey"))
        SetListKey(p, "key-of-private")
        SetListKey(sharedList, "key-of-shared")

        Dim text = Api.Body(Api.Send("GET", "api/apikeys", headers:=KeyHeader(Api.SystemKey)))
        ' The private list's key is left out of the listing, while the shared list's key appears.
        Assert.Contains("key-of-shared", text)
        Assert.DoesNotContain("key-of-private", text)

        Const BadKey = "An error has occurred trying to validate the API Key"
        AssertRefused(Api.Send("GET", "api/apikeys?APIKey=wrong"), Net.HttpStatusCode.Unauthorized, BadKey)
        ' A list's own key is refused for the key listing, just as it is for search.
        AssertRefused(Api.Send("GET", "api/apikeys", headers:=KeyHeader("key-of-shared")), Net.HttpStatusCode.Unauthorized, BadKey)
        AssertRefused(Api.Send("GET", "api/apikeys"), Net.HttpStatusCode.Unauthorized, "Please ensure a valid API Key is specified")
        WithSetting("PreventAPIKeyQS", True,
            Sub() AssertRefused(Api.Send("GET", "api/apikeys?APIKey=" & Api.SystemKey), Net.HttpStatusCode.Forbidden, "not allowed to be used in QueryStrings"))
    End Sub
End Class
