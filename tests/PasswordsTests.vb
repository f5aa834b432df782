Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The password jobs through HTTP against the started program: read one password, read all of a
''' list or of every list, add, update, delete or recycle, search, and history. Each test makes
''' its own password lists through the SQL Server stand-in, as a new list holds them (GUID hash,
''' encrypted API key and API-call settings, column settings), and its passwords through the API.
''' </summary>
Public Class PasswordsTests

    ''' <summary>A password list written as the program writes one, with its own API key.</summary>
    Private Class TestList
        ''' <summary>
        ''' Taken from the identity the insert reports. It is sent as PasswordListID and used in
        ''' every query that looks at the list's rows.
        ''' </summary>
        Public ID As Integer
        Public Name As String
        ''' <summary>
        ''' A 32-hex-digit GUID string. The list stores it only encrypted, and each request sends it
        ''' back in plain form as the APIKey header.
        ''' </summary>
        Public Key As String
    End Class

    ''' <summary>
    ''' Builds a password list directly in the database in the shape the API expects, then returns
    ''' its ID, name and plain API key. The optional settings text is raw SQL spliced into a SET
    ''' clause. The apiCalls string is six colon-separated flags. The tests below show what some of
    ''' them do: a first False refuses reading by ID and deleting, a second False refuses updating,
    ''' a third False refuses adding, a fourth False refuses history, and a fifth True withholds the
    ''' password value.
    ''' </summary>
    Private Shared Function MakeList(Optional settings As String = "", Optional apiCalls As String = "True:True:True:True:False:False") As TestList
        ' The random eight-digit suffix keeps list names apart between tests and runs, so LIKE
        ' searches on the name and the name checks in responses find only this list.
        Dim list As New TestList With {.Name = "PW list " & Guid.NewGuid().ToString("N").Substring(0, 8), .Key = Guid.NewGuid().ToString("N")}
        ' The batch ends with SELECT SCOPE_IDENTITY(), so the scalar result is the new
        ' PasswordListID. The TreePath is the name under a leading backslash.
        list.ID = CInt(Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath) VALUES (@n, @d, @t); SELECT SCOPE_IDENTITY()",
                                "@n", list.Name, "@d", "made by PasswordsTests", "@t", "\" & list.Name))
        ' The GUID is an HMAC over the ID, the private flag and 0 run together: ID 42 gives
        ' "42False0". The Reads test recomputes it with True when it makes a list private. Both
        ' encrypted values are prefixed with the ID and "¿", for example
        ' "42¿True:True:True:True:False:False".
        Api.Exec("UPDATE [PasswordLists] SET GUID = @g, AuthorisedAPICalls = @c, APIKey = @k WHERE PasswordListID = @id",
                 "@g", Passwordstate.Crypto.GenerateHMACHash(list.ID & False & 0),
                 "@c", Passwordstate.Crypto.AES_Encrypt(list.ID & "¿" & apiCalls),
                 "@k", Passwordstate.Crypto.AES_Encrypt(list.ID & "¿" & list.Key),
                 "@id", list.ID)
        ' An empty settings string skips this step. Callers pass fragments such as
        ' "PreventPasswordReuse = 5" or several assignments joined by commas.
        If settings <> "" Then Api.Exec("UPDATE [PasswordLists] SET " & settings & " WHERE PasswordListID = @id", "@id", list.ID)
        ' Semicolon-separated column settings. Later tests set the second field to True to make
        ' UserName mandatory, so False here leaves a column optional.
        Dim f = "True;False;;;;;;;False"
        ' Default for GenericField2 to GenericField10. Its eighth field is False. The
        ' GenericFields test sets that field to True to make a field stored encrypted.
        Dim g = "False;False;;1;;;;False;False"
        ' Inserts one settings row covering all 18 columns. Password and PasswordStrength get the
        ' required form, and GenericField1 alone gets a label, so the tests can send it a value.
        ' Placeholders such as @f and @g are bound once and reused for several columns.
        Api.Exec("INSERT INTO [PasswordListColumnSettings] (PasswordListID, UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, " &
                 "GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings) " &
                 "VALUES (@id, @f, @f, @a, @f, @p, @p, @f, @f, @g1, @g, @g, @g, @g, @g, @g, @g, @g, @g)",
                 "@id", list.ID, "@f", f, "@a", "False;False;;;;;;;False", "@p", "True;True;;;;;;;False", "@g1", "True;False;Colour;1;;;;False;False", "@g", g)
        Return list
    End Function

    ''' <summary>
    ''' Returns a new dictionary on each call, so a test can add Reason or X-Forwarded-For headers
    ''' to its copy without touching other requests.
    ''' </summary>
    Private Shared Function Key(list As TestList) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", list.Key}}
    End Function

    ''' <summary>
    ''' Adds a password through POST, asserts 201 Created and returns the created record as parsed
    ''' from the body.
    ''' </summary>
    Private Shared Function AddPassword(list As TestList, fields As Object) As JObject
        Dim body = JObject.FromObject(fields)
        ' Overwrites any PasswordListID in the fields and always sends it as a string, so callers
        ' never pass it.
        body("PasswordListID") = list.ID.ToString()
        Dim response = Api.Send("POST", "api/passwords", body.ToString(), Key(list))
        Dim text = Api.Body(response)
        ' The response body is the failure message, so a refused add shows the program's reason
        ' rather than only a status.
        Assert.True(response.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)
    End Function

    ''' <summary>
    ''' Single throws when the rows hold the ID zero times or more than once, so this also checks
    ''' that the ID appears exactly once.
    ''' </summary>
    Private Shared Function ById(rows As IEnumerable(Of JToken), passwordID As Integer) As JToken
        Return rows.Single(Function(r) CInt(r("PasswordID")) = passwordID)
    End Function

    ''' <summary>
    ''' Reads the raw encrypted column and decrypts it. The result keeps the stored prefix, so
    ''' callers compare against the ID, "¿" and the value.
    ''' </summary>
    Private Shared Function StoredPassword(passwordID As Integer) As String
        Dim bytes = DirectCast(Api.Exec("SELECT Password FROM [Passwords] WHERE PasswordID = @id", "@id", passwordID), Byte())
        Return Passwordstate.Crypto.AES_Decrypt(bytes)
    End Function

    ''' <summary>
    ''' Checks that adding stores the record in its list, encrypted, with one history row and one
    ''' audit row, and that a missing title is refused.
    ''' </summary>
    <Fact>
    Public Sub AddPassword_StoresEncryptedValueAndHistory()
        ' The fragment sets SiteID to 1 on the new list before passwords are added.
        Dim list = MakeList("SiteID = 1")
        ' The heartbeat value "2:30" is stored as the time of day of NextAgentSchedule, which the
        ' later assertion checks.
        Dim first = AddPassword(list, New With {.Title = "Router", .UserName = "admin", .Password = "Blue-Ocean-42", .GenericField1 = "green", .HeartbeatSchedule = "2:30"})
        ' No Password is sent. The program generates one, and the test only asks that it is not
        ' empty and that it is stored as sent back.
        Dim second = AddPassword(list, New With {.Title = "Switch", .GeneratePassword = True})
        Dim firstID = CInt(first("PasswordID"))
        Dim secondID = CInt(second("PasswordID"))

        Assert.Equal("Blue-Ocean-42", CStr(first("Password")))
        Assert.Equal("green", CStr(first("GenericField1")))
        Assert.NotEqual("", CStr(second("Password")))
        ' Stored values carry the record's own ID: password 17 would decrypt to
        ' "17¿Blue-Ocean-42".
        Assert.Equal(firstID & "¿Blue-Ocean-42", StoredPassword(firstID))
        Assert.Equal(secondID & "¿" & CStr(second("Password")), StoredPassword(secondID))
        Assert.Equal(list.ID, CInt(Api.Exec("SELECT PasswordListID FROM [Passwords] WHERE PasswordID = @id", "@id", firstID)))
        Assert.Equal(New TimeSpan(2, 30, 0), CDate(Api.Exec("SELECT NextAgentSchedule FROM [Passwords] WHERE PasswordID = @id", "@id", firstID)).TimeOfDay)
        ' Adding alone already writes one history row.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordHistory] WHERE PasswordID = @id", "@id", secondID)))
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Added'", "@id", firstID)))

        ' An empty title is refused.
        Dim refused = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Password"":""x""}", Key(list))
        ' The body is built by hand so that it has no Title at all, which AddPassword cannot do
        ' because it expects 201.
        Assert.Equal(Net.HttpStatusCode.BadRequest, refused.StatusCode)
        Assert.Contains("Title field is mandatory", Api.Body(refused))
    End Sub

    ''' <summary>
    ''' Checks single reads, the ExcludePassword and HashType options, the audit text written with a
    ''' Reason header, and 404 for an unknown ID.
    ''' </summary>
    <Fact>
    Public Sub GetPassword_ReturnsDecryptedValueWithOptions()
        Dim list = MakeList()
        Dim first = CInt(AddPassword(list, New With {.Title = "Mail", .UserName = "ann", .Password = "Sea-Shell-77"})("PasswordID"))
        Dim second = CInt(AddPassword(list, New With {.Title = "Web", .UserName = "bob", .Password = "Red-Kite-19"})("PasswordID"))
        Dim headers = Key(list)
        ' A Reason header is added to this one read only. Its text later appears in the audit
        ' description.
        headers("Reason") = "ticket 4711"

        Dim response = Api.Send("GET", "api/passwords/" & first, Nothing, headers)
        Dim one = JArray.Parse(Api.Body(response))
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("Mail", CStr(one(0)("Title")))
        Assert.Equal("Sea-Shell-77", CStr(one(0)("Password")))
        Assert.Equal("Red-Kite-19", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & second, Nothing, Key(list))))(0)("Password")))
        ' ExcludePassword keeps the field but sends it empty.
        Assert.Equal("", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first & "?ExcludePassword=true", Nothing, Key(list))))(0)("Password")))
        ' Upper-case hex of the SHA-256 of the UTF-8 bytes, with BitConverter's dashes removed.
        ' The response is compared ignoring case.
        Dim sha = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Sea-Shell-77"))).Replace("-", "")
        Assert.Equal(sha, CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first & "?HashType=SHA256", Nothing, Key(list))))(0)("Password")), ignoreCase:=True)
        ' An HMAC type gives the hash of its own algorithm: 64 hex digits for HMACSHA256.
        Assert.Matches("^[0-9a-f]{64}$", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first & "?HashType=HMACSHA256", Nothing, Key(list))))(0)("Password")))
        ' The scalar is the first row, and ORDER BY AuditID makes that the earliest retrieval of
        ' this password: the read that carried the Reason header.
        Dim audit = CStr(Api.Exec("SELECT Description FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Retrieved' ORDER BY AuditID", "@id", first))
        Assert.Contains("Reason = ticket 4711.", audit)

        ' A password that does not exist is refused.
        Dim missing = Api.Send("GET", "api/passwords/999999", Nothing, Key(list))
        ' A single read of an unknown password gives 404.
        Assert.Equal(Net.HttpStatusCode.NotFound, missing.StatusCode)
    End Sub

    ''' <summary>
    ''' Checks reading a whole list with its own key and reading every list with the system key.
    ''' Also checks the PreventAuditing switch and that an unknown list ID fails on the key.
    ''' </summary>
    <Fact>
    Public Sub GetPasswords_OfAListAndOfEveryList()
        Dim list = MakeList()
        Dim other = MakeList()
        Dim a = CInt(AddPassword(list, New With {.Title = "Alpha", .Password = "Alpha-Pass-1"})("PasswordID"))
        Dim b = CInt(AddPassword(list, New With {.Title = "Beta", .Password = "Beta-Pass-2"})("PasswordID"))
        Dim c = CInt(AddPassword(other, New With {.Title = "Gamma", .Password = "Gamma-Pass-3"})("PasswordID"))

        ' The ID in the path is read as a list ID because of the QueryAll flag.
        Dim response = Api.Send("GET", "api/passwords/" & list.ID & "?QueryAll", Nothing, Key(list))
        Dim rows = JArray.Parse(Api.Body(response))
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        ' Sorting the titles makes the check independent of the order the rows come back in.
        Assert.Equal({"Alpha", "Beta"}, rows.Select(Function(r) CStr(r("Title"))).OrderBy(Function(t) t).ToArray())
        Assert.Equal("Beta-Pass-2", CStr(ById(rows, b)("Password")))
        ' A list read audits each password it returns, once per password.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Retrieved'", "@id", a)))

        ' The read of every list fails on any list that another test wrote through SQL in a shape of its
        ' own, so the other shared lists are made private (left out) for this read and then put back.
        Dim others = Api.Query("SELECT PasswordListID FROM [PasswordLists] WHERE PrivatePasswordList = 0 AND PasswordListID NOT IN (@l, @o)", "@l", list.ID, "@o", other.ID).Rows.Cast(Of DataRow)().Select(Function(row) CInt(row(0))).ToList()
        Dim all As JArray
        Try
            Api.Exec("UPDATE [PasswordLists] SET PrivatePasswordList = 1 WHERE PrivatePasswordList = 0 AND PasswordListID NOT IN (@l, @o)", "@l", list.ID, "@o", other.ID)
            ' Only the system-wide key can read every list.
            all = JArray.Parse(Api.Body(Api.Send("GET", "api/passwords?QueryAll", Nothing, New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}})))
        Finally
            ' Each hidden list is reset one by one, even when the read throws.
            For Each id In others
                Api.Exec("UPDATE [PasswordLists] SET PrivatePasswordList = 0 WHERE PasswordListID = @id", "@id", id)
            Next
        End Try
        ' The read of every list returns rows of other tests too, so only this test's three IDs
        ' are kept.
        Dim mine = all.Where(Function(r) {a, b, c}.Contains(CInt(r("PasswordID")))).ToList()
        Assert.Equal(3, mine.Count)
        Assert.Equal("Gamma-Pass-3", CStr(ById(mine, c)("Password")))
        ' Rows from the read of every list carry the name of the list each came from.
        Assert.Equal(other.Name, CStr(ById(mine, c)("PasswordList")))

        ' PreventAuditing is refused unless the system setting allows it; when allowed, nothing is audited.
        Dim refused = Api.Send("GET", "api/passwords/" & list.ID & "?QueryAll&PreventAuditing=true", Nothing, Key(list))
        Assert.Equal(Net.HttpStatusCode.Forbidden, refused.StatusCode)
        ' The audit count for the list is taken before the quiet read, so the next check can show
        ' that nothing was added.
        Dim audited = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordListID = @id", "@id", list.ID))
        Try
            ' The Finally block turns the setting off again even when an assertion fails, so other
            ' tests run with it off.
            Api.Exec("UPDATE [SystemSettings] SET AllowPreventAuditing = 1")
            Dim quiet = Api.Send("GET", "api/passwords/" & list.ID & "?QueryAll&PreventAuditing=true", Nothing, Key(list))
            Assert.Equal(Net.HttpStatusCode.OK, quiet.StatusCode)
            Assert.Equal(audited, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordListID = @id", "@id", list.ID)))
        Finally
            Api.Exec("UPDATE [SystemSettings] SET AllowPreventAuditing = 0")
        End Try

        ' A list that does not exist is refused: no list's key can match it.
        Dim missing = Api.Send("GET", "api/passwords/999999?QueryAll", Nothing, Key(list))
        ' An unknown list is reported as 401, not 404, because the key is checked against the list
        ' first. The message names the ID.
        Assert.Equal(Net.HttpStatusCode.Unauthorized, missing.StatusCode)
        Assert.Contains("PasswordListID '999999'", Api.Body(missing))
    End Sub

    ''' <summary>
    ''' Checks that an update changes the stored value and keeps the old one in history, and drops
    ''' access set to end on a change. Also checks that a generated password and a flag-only update
    ''' are kept, and that an unknown ID gives 404.
    ''' </summary>
    <Fact>
    Public Sub UpdatePassword_KeepsOldValueInHistory()
        Dim list = MakeList("SiteID = 1")
        Dim first = CInt(AddPassword(list, New With {.Title = "Db", .UserName = "sa", .Password = "Old-Value-11"})("PasswordID"))
        Dim second = CInt(AddPassword(list, New With {.Title = "Ftp", .Password = "Old-Value-22"})("PasswordID"))
        ' Access that ends on a password change goes, also that of a group without members.
        Dim group = CInt(Api.Exec("INSERT INTO [SecurityGroups] (SecurityGroupName, ADSecurityGroup) VALUES (@n, 0); SELECT SCOPE_IDENTITY()", "@n", list.Name))
        ' Grants view access that is flagged to end on the next password change.
        Api.Exec("INSERT INTO [PasswordsACL] (PasswordID, SecurityGroupID, Permissions, AccessExpiresOnPasswordChange) VALUES (@p, @g, 'V', 1)", "@p", first, "@g", group)

        ' The body names only the fields to change, and other fields keep their values.
        Dim response = Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & first & """,""Password"":""New-Value-11"",""Notes"":""rotated""}", Key(list))
        Dim text = Api.Body(response)
        Assert.True(response.StatusCode = Net.HttpStatusCode.OK, text)
        Dim updated = JArray.Parse(text)(0)
        Assert.Equal("New-Value-11", CStr(updated("Password")))
        Assert.Equal("rotated", CStr(updated("Notes")))
        Assert.Equal(first & "¿New-Value-11", StoredPassword(first))
        Assert.Equal("New-Value-11", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first, Nothing, Key(list))))(0)("Password")))
        Dim history = Api.Query("SELECT Password FROM [PasswordHistory] WHERE PasswordID = @id ORDER BY PasswordHistoryID", "@id", first)
        ' Two rows: one written by the add, one by this update. The older row holds the old value.
        Assert.Equal(2, history.Rows.Count)
        Assert.Equal(first & "¿Old-Value-11", Passwordstate.Crypto.AES_Decrypt(DirectCast(history.Rows(0)(0), Byte())))
        ' The expiring grant is gone after the change.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordsACL] WHERE PasswordID = @id", "@id", first)))

        ' A password left out of the answer is still kept in history; a heartbeat time is a time of day.
        Assert.Equal(Net.HttpStatusCode.OK, Api.Send("PUT", "api/passwords?ExcludePassword=true", "{""PasswordID"":""" & first & """,""Password"":""New-Value-12"",""HeartbeatSchedule"":""2:30""}", Key(list)).StatusCode)
        ' DESC ordering makes the scalar the newest history row.
        Assert.Equal(first & "¿New-Value-12", Passwordstate.Crypto.AES_Decrypt(DirectCast(Api.Exec("SELECT Password FROM [PasswordHistory] WHERE PasswordID = @id ORDER BY PasswordHistoryID DESC", "@id", first), Byte())))
        Assert.Equal(New TimeSpan(2, 30, 0), CDate(Api.Exec("SELECT NextAgentSchedule FROM [Passwords] WHERE PasswordID = @id", "@id", first)).TimeOfDay)

        ' The validation flag alone is stored, and a later change of other fields keeps it.
        Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & second & """,""ValidatewithPrivAccount"":true}", Key(list))

        ' GeneratePassword on update replaces the value with a new generated one.
        Dim generated = JArray.Parse(Api.Body(Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & second & """,""GeneratePassword"":true}", Key(list))))(0)
        Assert.NotEqual("Old-Value-22", CStr(generated("Password")))
        Assert.Equal(second & "¿" & CStr(generated("Password")), StoredPassword(second))
        Assert.True(CBool(Api.Exec("SELECT ValidatewithPrivAccount FROM [Passwords] WHERE PasswordID = @id", "@id", second)))

        ' A password that does not exist is refused.
        Assert.Equal(Net.HttpStatusCode.NotFound, Api.Send("PUT", "api/passwords", "{""PasswordID"":""999999"",""Title"":""x""}", Key(list)).StatusCode)
    End Sub

    ''' <summary>
    ''' Checks recycling against removing, the audit row a removal leaves, 404 for an unknown ID,
    ''' and key settings that refuse deleting.
    ''' </summary>
    <Fact>
    Public Sub DeletePassword_RecyclesOrRemoves()
        Dim list = MakeList()
        Dim recycled = CInt(AddPassword(list, New With {.Title = "Old box", .Password = "Recycle-Me-1"})("PasswordID"))
        Dim removed = CInt(AddPassword(list, New With {.Title = "Gone box", .Password = "Remove-Me-2"})("PasswordID"))

        ' With MoveToRecycleBin=true the row stays but is flagged Deleted, and a read of it then
        ' gives 404.
        Assert.Equal(Net.HttpStatusCode.NoContent, Api.Send("DELETE", "api/passwords/" & recycled & "?MoveToRecycleBin=true", Nothing, Key(list)).StatusCode)
        Assert.Equal(True, CBool(Api.Exec("SELECT Deleted FROM [Passwords] WHERE PasswordID = @id", "@id", recycled)))
        Assert.Equal(Net.HttpStatusCode.NotFound, Api.Send("GET", "api/passwords/" & recycled, Nothing, Key(list)).StatusCode)

        ' With MoveToRecycleBin=false the row is removed from the table.
        Assert.Equal(Net.HttpStatusCode.NoContent, Api.Send("DELETE", "api/passwords/" & removed & "?MoveToRecycleBin=false", Nothing, Key(list)).StatusCode)
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Passwords] WHERE PasswordID = @id", "@id", removed)))
        ' Its audit row names its list (the password id itself is cleared with the password's other audit rows).
        Assert.Equal(list.ID, CInt(Api.Exec("SELECT PasswordListID FROM [Auditing] WHERE Activity = 'Password Deleted' AND Description LIKE @d", "@d", "%'Gone box' (" & list.Name & ")%")))

        ' A password that does not exist is refused.
        Assert.Equal(Net.HttpStatusCode.NotFound, Api.Send("DELETE", "api/passwords/999999?MoveToRecycleBin=false", Nothing, Key(list)).StatusCode)

        ' A list whose API key settings prevent deleting keeps its password.
        Dim kept = MakeList(apiCalls:="False:True:True:True:False:False")
        Dim keptID = CInt(AddPassword(kept, New With {.Title = "Kept box", .Password = "Keep-Me-3"})("PasswordID"))
        Dim refused = Api.Send("DELETE", "api/passwords/" & keptID & "?MoveToRecycleBin=false", Nothing, Key(kept))
        Assert.Equal(Net.HttpStatusCode.Forbidden, refused.StatusCode)
        Assert.Contains("prevents Deleting of Passwords", Api.Body(refused))
        ' The refused delete leaves the row in place and not flagged.
        Assert.Equal(False, CBool(Api.Exec("SELECT Deleted FROM [Passwords] WHERE PasswordID = @id", "@id", keptID)))
    End Sub

    ''' <summary>
    ''' Checks free-text and per-field search in one list and in all lists, the audit a search
    ''' writes, and 404 for an unknown list.
    ''' </summary>
    <Fact>
    Public Sub SearchPasswords_InOneListAndInAll()
        Dim list = MakeList()
        ' A unique word keeps rows left by other tests out of the search of all lists.
        Dim word = "srch" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The apostrophe is there so that the later search for "one's" finds this row and only
        ' this row.
        Dim a = CInt(AddPassword(list, New With {.Title = word & " one's", .UserName = "carol", .Password = "Search-Pass-1"})("PasswordID"))
        Dim b = CInt(AddPassword(list, New With {.Title = word & " two", .UserName = "dave", .Password = "Search-Pass-2"})("PasswordID"))
        AddPassword(list, New With {.Title = "unrelated", .Password = "Search-Pass-3"})

        ' Search is a free-text term, matched here against the titles.
        Dim response = Api.Send("GET", "api/searchpasswords/" & list.ID & "?Search=" & word, Nothing, Key(list))
        Dim text = Api.Body(response)
        Assert.True(response.StatusCode = Net.HttpStatusCode.OK, text)
        Dim rows = JArray.Parse(text)
        Assert.Equal({a, b}, rows.Select(Function(r) CInt(r("PasswordID"))).OrderBy(Function(i) i).ToArray())
        Assert.Equal("Search-Pass-1", CStr(ById(rows, a)("Password")))
        ' A search that returns a password audits it as retrieved, once.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Retrieved'", "@id", a)))
        Assert.Equal(a, CInt(JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords/" & list.ID & "?Search=one's", Nothing, Key(list)))).Single()("PasswordID")))

        Dim system = New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}}
        ' The system key searches every list. The unique word limits the result to this test's two
        ' rows.
        Dim everywhere = JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords?Search=" & word, Nothing, system)))
        Assert.Equal({a, b}, everywhere.Select(Function(r) CInt(r("PasswordID"))).OrderBy(Function(i) i).ToArray())

        ' Title and UserName together match only the row that fits both, so this call has both
        ' criteria applying.
        Dim byCriteria = JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords/" & list.ID & "?Title=" & word & "&UserName=dave", Nothing, Key(list))))
        Assert.Equal(b, CInt(byCriteria.Single()("PasswordID")))
        Dim criteriaEverywhere = JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords?UserName=carol&Title=" & word, Nothing, system)))
        Assert.Equal(a, CInt(criteriaEverywhere.Single()("PasswordID")))

        ' A list that does not exist is refused.
        Assert.Equal(Net.HttpStatusCode.NotFound, Api.Send("GET", "api/searchpasswords/999999?Search=" & word, Nothing, Key(list)).StatusCode)
    End Sub

    ''' <summary>
    ''' Checks that history returns every value a password has had, in plain text, writes an audit
    ''' row, and gives 404 for an unknown ID.
    ''' </summary>
    <Fact>
    Public Sub PasswordHistory_ListsEveryVersion()
        Dim list = MakeList()
        Dim first = CInt(AddPassword(list, New With {.Title = "Vpn", .Password = "Hist-One-1"})("PasswordID"))
        Dim second = CInt(AddPassword(list, New With {.Title = "Ssh", .Password = "Hist-Two-1"})("PasswordID"))
        ' The response is not checked. The history read below shows the update took effect.
        Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & first & """,""Password"":""Hist-One-2""}", Key(list))

        Dim response = Api.Send("GET", "api/passwordhistory/" & first, Nothing, Key(list))
        Dim text = Api.Body(response)
        Assert.True(response.StatusCode = Net.HttpStatusCode.OK, text)
        Dim rows = JArray.Parse(text)
        ' History returns plain values without the ID prefix used in storage. Sorting makes the
        ' check independent of the order.
        Assert.Equal({"Hist-One-1", "Hist-One-2"}, rows.Select(Function(r) CStr(r("Password"))).OrderBy(Function(p) p).ToArray())
        Assert.Equal("Hist-Two-1", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwordhistory/" & second, Nothing, Key(list)))).Single()("Password")))
        ' One history read gives one audit row.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password History Retrieved'", "@id", first)))

        ' A password that does not exist is refused.
        Assert.Equal(Net.HttpStatusCode.NotFound, Api.Send("GET", "api/passwordhistory/999999", Nothing, Key(list)).StatusCode)
    End Sub

    ''' <summary>
    ''' Checks the list's strength policy and bad-password rule, required columns, unknown account
    ''' types, wrong keys and unknown lists. Also checks key settings that refuse adding, and that
    ''' no refused add stores a row.
    ''' </summary>
    <Fact>
    Public Sub AddPassword_ListRulesAndRefusals()
        ' The list's strength policy, when mandatory, refuses a weak password and takes a strong one.
        Dim policy = CInt(Api.Exec("INSERT INTO [PasswordStrengthPolicies] (PolicyName, PolicyDescription, MinimumLowerCaseCharacters, MinimumNumericCharacters, MinimumSymbolCharacters, MinimumUpperCaseCharacters, PreferredPasswordLength, RequiresUpperAndLowerCase, CalculationWeightings, PasswordStrengthCompliance, ComplianceMandatory) " &
                                   "VALUES ('PasswordsTests strict', '', 1, 1, 1, 1, 12, 1, '25;25;25;25', 4, 1); SELECT SCOPE_IDENTITY()"))
        ' A unique bad word, so this test's entry cannot clash with another's.
        Dim bad = "badword" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Api.Exec("INSERT INTO [BadPasswords] (BadPassword) VALUES (@b)", "@b", bad)
        ' The list takes the new policy's ID and turns on the bad-password check.
        Dim list = MakeList("PasswordStrengthPolicyID = " & policy & ", PreventBadPasswordUse = 1")
        ' A lambda, so each call counts the rows again at that moment.
        Dim count = Function() CInt(Api.Exec("SELECT COUNT(*) FROM [Passwords] WHERE PasswordListID = @id", "@id", list.ID))

        Dim weak = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Title"":""weak"",""Password"":""abc""}", Key(list))
        Assert.Equal(Net.HttpStatusCode.Forbidden, weak.StatusCode)
        Assert.Contains("does not meet the minimum Password Strength Policy", Api.Body(weak))
        Dim badOne = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Title"":""bad"",""Password"":""" & bad & """}", Key(list))
        Assert.Equal(Net.HttpStatusCode.Forbidden, badOne.StatusCode)
        Assert.Contains("is deemed to be a 'Bad Password'", Api.Body(badOne))
        ' Neither refused add stored a row.
        Assert.Equal(0, count())
        ' This value has upper case, lower case, digits and symbols and is 20 characters long,
        ' which fits each minimum set in the policy.
        Dim strong = AddPassword(list, New With {.Title = "strong", .Password = "Str0ng!Passw0rd#2024"})
        Assert.Equal("Str0ng!Passw0rd#2024", CStr(strong("Password")))
        Assert.Equal(1, count())

        ' A required column, an unknown account type, a wrong key and a list that does not exist are refused.
        Api.Exec("UPDATE [PasswordListColumnSettings] SET UserName_Settings = 'True;True;;;;;;;False' WHERE PasswordListID = @id", "@id", list.ID)
        Dim noUser = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Title"":""t"",""Password"":""Str0ng!Passw0rd#2025""}", Key(list))
        Assert.Equal(Net.HttpStatusCode.BadRequest, noUser.StatusCode)
        Assert.Contains("UserName field is mandatory", Api.Body(noUser))
        Dim noType = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Title"":""t"",""UserName"":""u"",""AccountType"":""No Such Type"",""Password"":""Str0ng!Passw0rd#2025""}", Key(list))
        Assert.Equal(Net.HttpStatusCode.BadRequest, noType.StatusCode)
        Assert.Contains("'No Such Type' specified does not exist", Api.Body(noType))
        Dim wrongKey = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Title"":""t"",""UserName"":""u"",""Password"":""Str0ng!Passw0rd#2025""}", New Dictionary(Of String, String) From {{"APIKey", "wrong"}})
        Assert.Equal(Net.HttpStatusCode.Unauthorized, wrongKey.StatusCode)
        ' Even the system key gives 401 for a list that does not exist.
        Dim noList = Api.Send("POST", "api/passwords", "{""PasswordListID"":""999999"",""Title"":""t"",""Password"":""x""}", New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}})
        Assert.Equal(Net.HttpStatusCode.Unauthorized, noList.StatusCode)
        ' Still the one strong password: every refusal since stored nothing.
        Assert.Equal(1, count())

        ' The key's API settings can forbid adding.
        Dim readOnlyList = MakeList(apiCalls:="True:True:False:True:False:False")
        Dim forbidden = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & readOnlyList.ID & """,""Title"":""t"",""Password"":""x""}", Key(readOnlyList))
        Assert.Equal(Net.HttpStatusCode.Forbidden, forbidden.StatusCode)
        Assert.Contains("prevents adding of new Passwords", Api.Body(forbidden))
    End Sub

    ''' <summary>
    ''' Checks that a generic field set to be encrypted is stored encrypted, while a plain one is
    ''' stored as sent. Both read back as sent.
    ''' </summary>
    <Fact>
    Public Sub GenericFields_EncryptedFieldsAreStoredEncryptedAndReadBack()
        Dim list = MakeList()
        ' The eighth field True marks GenericField2 as encrypted, with the label PIN.
        Api.Exec("UPDATE [PasswordListColumnSettings] SET GenericField2_Settings = 'True;False;PIN;1;;;;True;False' WHERE PasswordListID = @id", "@id", list.ID)
        Dim added = AddPassword(list, New With {.Title = "Card", .Password = "Card-Pass-1", .GenericField1 = "visible", .GenericField2 = "4321"})
        Dim id = CInt(added("PasswordID"))
        Assert.Equal("4321", CStr(added("GenericField2")))

        Dim stored = Api.Query("SELECT GenericField1, GenericField2 FROM [Passwords] WHERE PasswordID = @id", "@id", id).Rows(0)
        Assert.Equal("visible", CStr(stored("GenericField1")))
        Assert.NotEqual("4321", CStr(stored("GenericField2")))
        ' The encrypted field is stored as a hex string. It is turned back into bytes before it is
        ' decrypted, and like passwords it carries the record ID and "¿".
        Assert.Equal(id & "¿4321", Passwordstate.Crypto.AES_Decrypt(Passwordstate.Crypto.ToHexBytes(CStr(stored("GenericField2")))))
        Dim read = JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & id, Nothing, Key(list))))(0)
        Assert.Equal("4321", CStr(read("GenericField2")))
        Assert.Equal("visible", CStr(read("GenericField1")))
    End Sub

    ''' <summary>
    ''' Checks that a reused value is refused under PreventPasswordReuse, that a wrong key gives
    ''' 401, and that key settings that refuse updating leave the value unchanged.
    ''' </summary>
    <Fact>
    Public Sub UpdatePassword_ReuseAndKeySettingsAreRefused()
        ' The list refuses values found among its recent history.
        Dim list = MakeList("PreventPasswordReuse = 5")
        Dim id = CInt(AddPassword(list, New With {.Title = "Reuse", .Password = "First-Value-1"})("PasswordID"))
        Assert.Equal(Net.HttpStatusCode.OK, Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & id & """,""Password"":""Second-Value-2""}", Key(list)).StatusCode)

        ' First-Value-1 is in history from the add, so setting it again is refused.
        Dim reused = Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & id & """,""Password"":""First-Value-1""}", Key(list))
        Assert.Equal(Net.HttpStatusCode.Forbidden, reused.StatusCode)
        Assert.Contains("has been previously used", Api.Body(reused))
        ' The refused update left the second value in place.
        Assert.Equal(id & "¿Second-Value-2", StoredPassword(id))

        Dim wrongKey = Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & id & """,""Password"":""Third-Value-3""}", New Dictionary(Of String, String) From {{"APIKey", "wrong"}})
        Assert.Equal(Net.HttpStatusCode.Unauthorized, wrongKey.StatusCode)

        ' The second flag is False, which refuses updating for this list's key.
        Dim lockedList = MakeList(apiCalls:="True:False:True:True:False:False")
        Dim locked = CInt(AddPassword(lockedList, New With {.Title = "Locked", .Password = "Locked-Value-1"})("PasswordID"))
        Dim forbidden = Api.Send("PUT", "api/passwords", "{""PasswordID"":""" & locked & """,""Password"":""Other-Value-2""}", Key(lockedList))
        Assert.Equal(Net.HttpStatusCode.Forbidden, forbidden.StatusCode)
        Assert.Contains("prevents Updating of Passwords", Api.Body(forbidden))
        Assert.Equal(locked & "¿Locked-Value-1", StoredPassword(locked))
    End Sub

    ''' <summary>
    ''' Checks the list's read rules in turn on one password: reason and hash requirements, invalid
    ''' hash types, wrong and system keys, private lists, allowed IP ranges and the integrity hash.
    ''' Then key settings that refuse or limit reads.
    ''' </summary>
    <Fact>
    Public Sub Reads_FollowTheListsApiSettings()
        Dim list = MakeList()
        Dim id = CInt(AddPassword(list, New With {.Title = "Guarded", .Password = "Guarded-Pass-1"})("PasswordID"))
        Dim url = "api/passwords/" & id
        ' The Finally block deletes the password even when an assertion fails, so a record whose
        ' hash was altered is not left behind.
        Try
            ' A reason, and a hash type, when the list requires them.
            Api.Exec("UPDATE [PasswordLists] SET APIReasonRequired = 1, APIHashRequired = 1 WHERE PasswordListID = @id", "@id", list.ID)
            ' A hash type is sent but no Reason, and the missing reason is what the message
            ' reports.
            Dim noReason = Api.Send("GET", url & "?HashType=MD5", Nothing, Key(list))
            Assert.Equal(Net.HttpStatusCode.Unauthorized, noReason.StatusCode)
            Assert.Contains("Reason Header Attribute is mandatory", Api.Body(noReason))
            Dim withReason = Key(list)
            withReason("Reason") = "audit"
            ' Now with a reason but no hash type, the missing hash type is reported instead.
            Dim noHash = Api.Send("GET", url, Nothing, withReason)
            Assert.Equal(Net.HttpStatusCode.Unauthorized, noHash.StatusCode)
            Assert.Contains("HashType paramater is mandatory", Api.Body(noHash))
            Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", url & "?HashType=MD5", Nothing, withReason).StatusCode)
            ' The reason requirement also covers history reads.
            Assert.Equal(Net.HttpStatusCode.Unauthorized, Api.Send("GET", "api/passwordhistory/" & id, Nothing, Key(list)).StatusCode)
            Api.Exec("UPDATE [PasswordLists] SET APIReasonRequired = 0, APIHashRequired = 0 WHERE PasswordListID = @id", "@id", list.ID)
            ' An unknown hash type is not refused. The reply is 200, and the message is put in the
            ' Password field.
            Assert.Equal("Invalid Hash Type specified - please check spelling.", CStr(JArray.Parse(Api.Body(Api.Send("GET", url & "?HashType=NOPE", Nothing, Key(list))))(0)("Password")))

            ' The wrong key, and the system-wide key on a private list, are refused.
            Assert.Equal(Net.HttpStatusCode.Unauthorized, Api.Send("GET", url, Nothing, New Dictionary(Of String, String) From {{"APIKey", "wrong"}}).StatusCode)
            Dim system = New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}}
            Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", url, Nothing, system).StatusCode)
            ' The GUID is recomputed with True, the same way MakeList builds it, so the record's
            ' hash agrees with the new private flag.
            Api.Exec("UPDATE [PasswordLists] SET PrivatePasswordList = 1, GUID = @g WHERE PasswordListID = @id", "@g", Passwordstate.Crypto.GenerateHMACHash(list.ID & True & 0), "@id", list.ID)
            Dim privateRead = Api.Send("GET", url, Nothing, system)
            Assert.Equal(Net.HttpStatusCode.Forbidden, privateRead.StatusCode)
            Assert.Contains("System Wide API Key cannot be used with Private Password Lists", Api.Body(privateRead))
            ' The list's own key still reads a private list.
            Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", url, Nothing, Key(list)).StatusCode)

            ' The list's allowed IP ranges shut out other addresses (the caller's address taken
            ' from X-Forwarded-For, which the program trusts from a local proxy once set up to).
            Api.Exec("UPDATE [PasswordLists] SET APIAllowedIPRanges = @r WHERE PasswordListID = @id", "@r", Passwordstate.Crypto.AES_Encrypt("203.0.113.*"), "@id", list.ID)
            Try
                ' The proxy address is stored encrypted. The Finally block clears it so no other
                ' test sees forwarded addresses trusted.
                Api.Exec("UPDATE [SystemSettings] SET XForwardedAddresses = @x", "@x", Passwordstate.Crypto.AES_Encrypt("10.255.255.1"))
                Dim inside = Key(list)
                inside("X-Forwarded-For") = "203.0.113.9"
                ' An address inside the range is let through.
                Assert.Equal(Net.HttpStatusCode.OK, Api.Send("GET", url, Nothing, inside).StatusCode)
                inside("X-Forwarded-For") = "198.51.100.9"
                Dim outside = Api.Send("GET", url, Nothing, inside)
                Assert.Equal(Net.HttpStatusCode.Forbidden, outside.StatusCode)
                Assert.Contains("Allowed IP Ranges", Api.Body(outside))
            Finally
                Api.Exec("UPDATE [SystemSettings] SET XForwardedAddresses = NULL")
            End Try
            ' Clears the range again so the integrity check below is the only rule in play.
            Api.Exec("UPDATE [PasswordLists] SET APIAllowedIPRanges = NULL WHERE PasswordListID = @id", "@id", list.ID)

            ' A record whose integrity hash does not match is refused.
            Api.Exec("UPDATE [Passwords] SET GUID = @g WHERE PasswordID = @id", "@g", Passwordstate.Crypto.GenerateHMACHash(id & "0"), "@id", id)
            Dim tampered = Api.Send("GET", url, Nothing, Key(list))
            Assert.Equal(Net.HttpStatusCode.Forbidden, tampered.StatusCode)
            Assert.Contains("HMAC Hash Validation Failure", Api.Body(tampered))
        Finally
            Api.Exec("DELETE FROM [Passwords] WHERE PasswordID = @id", "@id", id)
        End Try

        ' Key settings: reading by ID forbidden, the password value withheld, history forbidden.
        Dim noRead = MakeList(apiCalls:="False:True:True:True:False:False")
        Dim hidden = MakeList(apiCalls:="True:True:True:True:True:False")
        Dim noHistory = MakeList(apiCalls:="True:True:True:False:False:False")
        Dim a = CInt(AddPassword(noRead, New With {.Title = "a", .Password = "Read-Me-1"})("PasswordID"))
        Dim b = CInt(AddPassword(hidden, New With {.Title = "b", .Password = "Read-Me-2"})("PasswordID"))
        Dim c = CInt(AddPassword(noHistory, New With {.Title = "c", .Password = "Read-Me-3"})("PasswordID"))
        Assert.Equal(Net.HttpStatusCode.Forbidden, Api.Send("GET", "api/passwords/" & a, Nothing, Key(noRead)).StatusCode)
        ' With the fifth flag True the read succeeds but the password comes back empty.
        Assert.Equal("", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & b, Nothing, Key(hidden))))(0)("Password")))
        Dim history = Api.Send("GET", "api/passwordhistory/" & c, Nothing, Key(noHistory))
        Assert.Equal(Net.HttpStatusCode.Forbidden, history.StatusCode)
        Assert.Contains("prevents retrieving history records", Api.Body(history))
    End Sub

    ''' <summary>
    ''' Checks expiry ranges with one or two bounds, AND/OR criteria, 404 for no results, and
    ''' leaving out lists that shut out the caller's address. Also checks ExcludePassword, malformed
    ''' ranges, and a wrong key in search.
    ''' </summary>
    <Fact>
    Public Sub SearchPasswords_CriteriaBranches()
        Dim list = MakeList()
        Dim word = "crit" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' a expires in the earlier of the two years and b in the later, so the range checks below
        ' can split them.
        Dim a = CInt(AddPassword(list, New With {.Title = word & " a", .UserName = "erin", .Password = "Crit-Pass-1", .ExpiryDate = "2030-06-15"})("PasswordID"))
        Dim b = CInt(AddPassword(list, New With {.Title = word & " b", .UserName = "frank", .Description = word & "-desc", .Password = "Crit-Pass-2", .ExpiryDate = "2031-06-15"})("PasswordID"))
        ' Returns the matched IDs sorted. Each call searches this list with its key.
        Dim search = Function(query As String) JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords/" & list.ID & "?" & query, Nothing, Key(list)))).Select(Function(r) CInt(r("PasswordID"))).OrderBy(Function(i) i).ToArray()

        ' %3E%3D is ">=" URL-encoded, so one lower bound keeps only b.
        Assert.Equal({b}, search("Title=" & word & "&ExpiryDateRange=ExpiryDate%3E%3D2031-01-01"))
        ' Two bounds joined by a comma form a closed range around a's year.
        Assert.Equal({a}, search("Title=" & word & "&ExpiryDateRange=ExpiryDate%3E%3D2030-01-01,ExpiryDate%3C%3D2030-12-31"))
        ' With OR, a matches on UserName and b on Description, so both are returned.
        Assert.Equal({a, b}, search("UserName=erin&Description=" & word & "-desc&AndOr=OR"))
        ' With AND no row has both values, and an empty result is reported as 404 with a message.
        Dim none = Api.Send("GET", "api/searchpasswords/" & list.ID & "?UserName=erin&Description=" & word & "-desc&AndOr=AND", Nothing, Key(list))
        Assert.Equal(Net.HttpStatusCode.NotFound, none.StatusCode)
        Assert.Contains("return zero results", Api.Body(none))
        ' A search of every list leaves out the rows of a list that shuts out the caller's address.
        Dim fenced = MakeList()
        ' This row matches the search word, so only the IP rule can keep it out of the result
        ' below.
        AddPassword(fenced, New With {.Title = word & " c", .Password = "Crit-Pass-3"})
        Api.Exec("UPDATE [PasswordLists] SET APIAllowedIPRanges = @r WHERE PasswordListID = @id", "@r", Passwordstate.Crypto.AES_Encrypt("203.0.113.*"), "@id", fenced.ID)
        Api.Exec("UPDATE [SystemSettings] SET XForwardedAddresses = @x", "@x", Passwordstate.Crypto.AES_Encrypt("10.255.255.1"))
        Try
            ' The forwarded address lies outside the fenced list's range, so that list's row is
            ' dropped while the rows of this test's own list remain.
            Dim everywhere = Api.Send("GET", "api/searchpasswords?Title=" & word, Nothing, New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}, {"X-Forwarded-For", "198.51.100.9"}})
            Assert.Equal({a, b}, JArray.Parse(Api.Body(everywhere)).Select(Function(r) CInt(r("PasswordID"))).OrderBy(Function(i) i).ToArray())
        Finally
            Api.Exec("UPDATE [SystemSettings] SET XForwardedAddresses = NULL")
        End Try

        Dim hidden = JArray.Parse(Api.Body(Api.Send("GET", "api/searchpasswords/" & list.ID & "?Search=" & word & "&ExcludePassword=true", Nothing, Key(list))))
        Assert.Equal(2, hidden.Count)
        ' Both rows come back, each with an empty Password.
        Assert.All(hidden, Sub(r) Assert.Equal("", CStr(r("Password"))))

        ' The semicolon makes the range parameter malformed, which is refused with 403 and not
        ' ignored.
        Dim malformed = Api.Send("GET", "api/searchpasswords/" & list.ID & "?Title=" & word & "&ExpiryDateRange=ExpiryDate%3E%3D2030-01-01;x", Nothing, Key(list))
        Assert.Equal(Net.HttpStatusCode.Forbidden, malformed.StatusCode)
        Assert.Contains("Input parameters malformed", Api.Body(malformed))
        Dim wrongKey = Api.Send("GET", "api/searchpasswords/" & list.ID & "?Search=" & word, Nothing, New Dictionary(Of String, String) From {{"APIKey", "wrong"}})
        ' A key that matches neither the list nor the system leaves every found record out.
        Assert.Equal(Net.HttpStatusCode.OK, wrongKey.StatusCode)
        ' A wrong key in search is not a 401. It gives 200 with an empty array.
        Assert.Empty(JArray.Parse(Api.Body(wrongKey)))
    End Sub

End Class
