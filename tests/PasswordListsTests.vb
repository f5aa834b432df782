Imports Newtonsoft.Json.Linq

''' <summary>
''' Password lists through HTTP against the started program: read, create, search, templates and
''' the API key listing, with the key rules and request checks these rest on.
''' </summary>
Public Class PasswordListsTests

    Private Shared Function Unique(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private Shared Function KeyHeader(key As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", key}}
    End Function

    ''' <summary>POSTs a PasswordListPost (JSON fields without braces) with the system key in the header.</summary>
    Private Shared Function Post(fields As String) As HttpResponseMessage
        Return Api.Send("POST", "api/passwordlists", "{" & fields & "}", KeyHeader(Api.SystemKey))
    End Function

    Private Shared Function CreateList(name As String, Optional more As String = "") As Integer
        Dim r = Post("""PasswordList"":""" & name & """,""Description"":""d " & name & """" & more)
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)("PasswordListID").Value(Of Integer)()
    End Function

    ''' <summary>Gives a list its own API key, stored as the program stores it: "PasswordListID¿key", encrypted.</summary>
    Private Shared Sub SetListKey(id As Integer, key As String)
        Api.Exec("UPDATE [PasswordLists] SET APIKey = @k WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(id & "¿" & key), "@id", id)
    End Sub

    ''' <summary>A folder in the tree, written through the stand-in (the folder API is not part of these jobs).</summary>
    Private Shared Function AddFolder(name As String, propagate As Boolean, siteID As Integer) As Integer
        Dim id = CInt(Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath, Folder, PropagatePermissions, SiteID, PrivatePasswordList) VALUES (@n, '', '\', 1, @p, @s, 0); SELECT SCOPE_IDENTITY()", "@n", name, "@p", propagate, "@s", siteID))
        Api.Exec("INSERT INTO [TreeViewState] (PasswordListID, ParentListID) VALUES (@id, 0)", "@id", id)
        Return id
    End Function

    Private Shared Function AddTemplate(name As String, inbuilt As Boolean) As Integer
        Dim id = CInt(Api.Exec("INSERT INTO [PasswordListTemplates] (PasswordList, Description, ImageFileName, Guide, Inbuilt, AllowExport, PrivatePasswordList, TimeBasedAccessRequired, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, AuthenticationType, AuthenticationPerSession, PreventExpiryDateModification, SetExpiryDate, ResetExpiryDate, PreventDragDrop, PreventBadPasswordUse, ProvideAccessReason, ShowActiveDirectoryActions, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, ForcePasswordGenerator, HidePasswords, ShowGuide, OneTimePasswords, NoApprovers, DisableNotifications) " &
                               "VALUES (@n, 'template', 'tpl.png', 'template guide', @i, 0, 0, 1, 1, 0, '', 7, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, '02:30', 45, 0, 1, 0, 1, 0, 2, 1); SELECT SCOPE_IDENTITY()", "@n", name, "@i", inbuilt))
        Api.Exec("INSERT INTO [PasswordListTemplateColumnSettings] (PasswordListTemplateID, UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings) " &
                 "VALUES (@id, 'True;True;;;;;;;False', 'False;False;;;;;;;False', 'False;False;;;;;;;False', 'True;False;;;;;;;False', 'True;True;;;;;;;False', 'True;True;;;;;;;False', 'False;False;;;;;;;False', 'True;False;;;;;;;False', 'True;False;Tag;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False', 'False;False;;1;;;;False;False')", "@id", id)
        Return id
    End Function

    Private Shared Function AuditCount(activity As String, listID As Integer) As Integer
        Return CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = @a AND PasswordListID = @id", "@a", activity, "@id", listID))
    End Function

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

        Dim rootID = CreateList(rootName)
        Dim r = Post("""PasswordList"":""" & nestedName & """,""Description"":""nested"",""NestUnderFolderID"":""" & folder & """,""CopySettingsFromTemplateID"":""" & template & """,""LinkToTemplate"":true")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.Created, text)
        Dim nested = JObject.Parse(text)
        Dim nestedID = nested("PasswordListID").Value(Of Integer)()
        Assert.Equal(nestedName, nested("PasswordList").ToString())
        Assert.Equal("\" & folderName, nested("TreePath").ToString())
        Assert.Equal(7, nested("PreventPasswordReuse").Value(Of Integer)())
        Assert.Equal(45, nested("AddDaysToExpiryDate").Value(Of Integer)())
        Assert.Equal("02:30", nested("PasswordResetSchedule").ToString())
        Assert.Equal("template guide", nested("Guide").ToString())

        Dim root = Row(rootID)
        Assert.Equal(rootName, root("PasswordList"))
        Assert.Equal("\", root("TreePath"))
        Assert.True(CBool(root("AllowExport")))
        Assert.Equal(0, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", rootID)))
        Assert.Equal("True:True:True:True:False:False", Common.ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(rootID), "AuthorisedAPICalls", Passwordstate.Crypto.AES_Decrypt(CType(root("AuthorisedAPICalls"), Byte()))))
        Assert.Equal("True;False;;;;;;;False", Api.Exec("SELECT UserName_Settings FROM [PasswordListColumnSettings] WHERE PasswordListID = @id", "@id", rootID))

        Dim nestedRow = Row(nestedID)
        Assert.False(CBool(nestedRow("AllowExport")))
        Assert.True(CBool(nestedRow("TimeBasedAccessRequired")))
        Assert.Equal("\" & folderName, nestedRow("TreePath"))
        Assert.Equal(folder, CInt(Api.Exec("SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = @id", "@id", nestedID)))
        Assert.Equal("True;False;Tag;1;;;;False;False", Api.Exec("SELECT GenericField1_Settings FROM [PasswordListColumnSettings] WHERE PasswordListID = @id", "@id", nestedID))
        Assert.Equal(template, CInt(Api.Exec("SELECT PasswordListTemplateID FROM [LinkedPasswordLists] WHERE PasswordListID = @id", "@id", nestedID)))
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

        Dim r = Api.Send("GET", "api/passwordlists/" & a & "?APIKey=keyOfListA")
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Assert.Equal(nameA, JArray.Parse(text)(0)("PasswordList").ToString())

        r = Api.Send("GET", "api/passwordlists/" & b, headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Assert.Equal(nameB, JArray.Parse(text)(0)("PasswordList").ToString())

        r = Api.Send("GET", "api/passwordlists", headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim names = JArray.Parse(text).Select(Function(l) l("PasswordList").ToString()).ToList()
        Assert.Contains(nameA, names)
        Assert.Contains(nameB, names)

        r = Api.Send("GET", "api/passwordlists?APIKey=" & Api.SystemKey)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Contains(nameB, Api.Body(r))

        Assert.Equal(1, AuditCount("Password List Retrieved", a))
        Assert.Equal(1, AuditCount("Password List Retrieved", b))
    End Sub

    <Fact>
    Public Sub SearchPasswordLists_ByNameDescriptionTreePathAndSite()
        Dim stem = Unique("Srch")
        Dim folderName = Unique("SrchFolder")
        Dim folder = AddFolder(folderName, False, 0)
        Dim a = CreateList(stem & "-Alpha")
        Dim b = CreateList(stem & "-Beta", ",""NestUnderFolderID"":""" & folder & """")

        Dim r = Api.Send("GET", "api/searchpasswordlists?PasswordList=" & stem, headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim found = JArray.Parse(text)
        Assert.Equal({stem & "-Alpha", stem & "-Beta"}, found.Select(Function(l) l("PasswordList").ToString()).ToArray())
        Assert.Equal("\" & stem & "-Alpha", found(0)("TreePath").ToString())
        Assert.Equal("\" & folderName & "\" & stem & "-Beta", found(1)("TreePath").ToString())

        r = Api.Send("GET", "api/searchpasswordlists?APIKey=" & Api.SystemKey & "&PasswordList=%22" & stem & "-Beta%22&Description=Beta&TreePath=" & folderName & "&SiteID=0&SiteLocation=Internal")
        text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        found = JArray.Parse(text)
        Assert.Equal(1, found.Count)
        Assert.Equal(b, found(0)("PasswordListID").Value(Of Integer)())

        Assert.Equal(1, AuditCount("Password List Retrieved", a))
        Assert.Equal(2, AuditCount("Password List Retrieved", b))
    End Sub

    <Fact>
    Public Sub ReadPasswordListTemplates_ByType()
        Dim inbuiltName = Unique("TplIn")
        Dim ownName = Unique("TplOwn")
        Dim inbuilt = AddTemplate(inbuiltName, True)
        Dim own = AddTemplate(ownName, False)

        Dim r = Api.Send("GET", "api/passwordlisttemplates/1", headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim names = JArray.Parse(text).Select(Function(t) t("PasswordList").ToString()).ToList()
        Assert.Contains(inbuiltName, names)
        Assert.DoesNotContain(ownName, names)

        r = Api.Send("GET", "api/passwordlisttemplates/2", headers:=KeyHeader(Api.SystemKey))
        Dim templates = JArray.Parse(Api.Body(r))
        Dim mine = templates.Single(Function(t) t("PasswordList").ToString() = ownName)
        Assert.Equal(own, mine("PasswordListTemplateID").Value(Of Integer)())
        Assert.False(mine("Inbuilt").Value(Of Boolean)())
        Assert.DoesNotContain(inbuiltName, templates.Select(Function(t) t("PasswordList").ToString()))

        r = Api.Send("GET", "api/passwordlisttemplates/0", headers:=KeyHeader(Api.SystemKey))
        text = Api.Body(r)
        Assert.Contains(inbuiltName, text)
        Assert.Contains(ownName, text)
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
        SetListKey(folder, "ffff-key")

        Dim r = Api.Send("GET", "api/apikeys", headers:=KeyHeader(Api.SystemKey))
        Dim text = Api.Body(r)
        Assert.True(r.StatusCode = Net.HttpStatusCode.OK, text)
        Dim keys = JArray.Parse(text)
        Dim keyA = keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = a)
        Assert.Equal("aaaa-key", keyA("db").ToString())
        Assert.Equal(nameA, keyA("PasswordList").ToString())
        Assert.Equal("True", keyA("RetrievePasswords").ToString())
        Assert.Equal("False", keyA("ReturnBlankPasswordsGenericFields").ToString())
        Assert.Equal("bbbb-key", keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = b)("db").ToString())
        Dim keyF = keys.Single(Function(k) k("PasswordListID").Value(Of Integer)() = folder)
        Assert.Equal("ffff-key", keyF("db").ToString())
        Assert.True(keyF("Folder").Value(Of Boolean)())
        Assert.Equal("NA", keyF("RetrievePasswords").ToString())

        r = Api.Send("GET", "api/apikeys?APIKey=" & Api.SystemKey)
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("aaaa-key", Api.Body(r))
        ' The keys stay encrypted in the database.
        Assert.Equal(a & "¿aaaa-key", Passwordstate.Crypto.AES_Decrypt(CType(Row(a)("APIKey"), Byte())))
    End Sub
End Class
