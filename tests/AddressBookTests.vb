Imports System.Net
Imports Newtonsoft.Json.Linq
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' The anonymous address book (api/addressbook), audit records (api/auditing), queued emails
''' (api/queuedemail), dependencies (api/dependencies) and self-destruct messages
''' (api/selfdestruct), through HTTP against the started program.
''' </summary>
Public Class AddressBookTests
    ''' <summary>
    ''' The plain self-destruct key. Each test that needs it stores it encrypted in
    ''' SystemSettings.SelfDestructAPIKey, sends it in plain, and restores the old setting
    ''' afterwards.
    ''' </summary>
    Private Const BookKey As String = "bookkey-13"

    ' Sets one SystemSettings column and returns its old value, for the Finally that restores it.
    Private Shared Function SetSetting(column As String, value As Object) As Object
        ' Rows(0) assumes SystemSettings has at least one row. The UPDATE has no WHERE, so every
        ' row gets the value. The column name is pasted into the SQL text, so only literal column
        ' names from this file belong here.
        Dim old = Query("SELECT " & column & " FROM [SystemSettings]").Rows(0)(0)
        Exec("UPDATE [SystemSettings] SET " & column & " = @v", "@v", value)
        Return old
    End Function

    Private Shared Function Json(o As Object) As String
        ' Anonymous types and the Dictionary(Of String, String) built by FreeText, Without and
        ' Plus both serialize to one flat JSON object. Their property names or keys become the
        ' field names exactly as spelled.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(o)
    End Function

    Private Shared Function Phrase(response As HttpResponseMessage) As String
        ' Expects an error body shaped as a JSON array whose first element has an "errors" array
        ' of at least two entries, and returns the second entry's "phrase". Any other body, such
        ' as a success object, makes JArray.Parse or the indexing throw, so the test fails here.
        Return CStr(JArray.Parse(Body(response))(0)("errors")(1)("phrase"))
    End Function

    Private Shared Function BookRow(id As Object) As DataRow
        ' Returns Nothing when no row has the ID, so Assert.Null can prove a delete. CInt accepts
        ' both the JToken IDs from responses and plain integers.
        Dim t = Query("SELECT * FROM [AddressBook] WHERE AddressBookID = @id", "@id", CInt(id))
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
    End Function

    Private Shared Function Plain(value As Object) As String
        ' The AddressBook columns checked through this helper hold AES_Encrypt output, as the
        ' direct insert in AddressBook_OnlyGlobalEntriesAreReachable also writes. Assertions can
        ' therefore compare plain text.
        Return Crypto.AES_Decrypt(Common.CheckNullByte(value))
    End Function

    Private Shared Function Tag() As String
        ' Ten hex digits from a new GUID. Appended to names, addresses and user IDs, they let each
        ' test find only its own rows in shared tables across repeated runs.
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' ---- Address book ----

    <Fact>
    Public Sub AddressBook_AddReadUpdateDelete()
        Dim old = SetSetting("SelfDestructAPIKey", Crypto.AES_Encrypt(BookKey))
        Try
            Dim t = Tag()
            ' r1 sets every optional field and r2 only the required ones. The stored rows
            ' therefore show both what is kept and what is left NULL.
            Dim r1 = Send("POST", "api/addressbook", Json(New With {.FirstName = "Zoe", .Surname = "Ng", .EmailAddress = "zoe." & t & "@example.com", .Company = "Acme", .City = "Perth", .Passphrase = "open sesame", .APIKey = BookKey}))
            Dim r2 = Send("POST", "api/addressbook", Json(New With {.FirstName = "Adam", .EmailAddress = "adam." & t & "@example.com", .APIKey = BookKey}))
            Assert.Equal(HttpStatusCode.Created, r1.StatusCode)
            Assert.Equal(HttpStatusCode.Created, r2.StatusCode)
            Dim e1 = JObject.Parse(Body(r1)), e2 = JObject.Parse(Body(r2))
            Assert.Equal("Perth", CStr(e1("City")))
            ' GlobalContact was never sent, yet the echo and the row both carry it as true.
            ' Entries added through the API come out global.
            Assert.Equal("True", CStr(e1("GlobalContact")))
            Dim row1 = BookRow(e1("AddressBookID")), row2 = BookRow(e2("AddressBookID"))
            Assert.Equal("Zoe", Plain(row1("FirstName")))
            Assert.Equal("open sesame", Plain(row1("Passphrase")))
            Assert.Equal("adam." & t & "@example.com", Plain(row2("EmailAddress")))
            ' Surname was not sent for Adam, and it is stored as NULL rather than as encrypted
            ' empty text.
            Assert.True(IsDBNull(row2("Surname")))
            Assert.True(CBool(row2("GlobalContact")))

            ' Read: both, sorted by first name, by a part of their email address.
            Dim found = JArray.Parse(Body(Send("GET", "api/addressbook?EmailAddress=" & t, headers:=KeyHeader(BookKey))))
            ' Zoe was created first but comes second, so the order comes from the first name, not
            ' from insertion order.
            Assert.Equal({"Adam", "Zoe"}, found.Select(Function(x) CStr(x("FirstName"))).ToArray())

            ' Update: only the fields given change.
            Dim r3 = Send("PUT", "api/addressbook", Json(New With {.AddressBookID = CStr(e1("AddressBookID")), .City = "Hobart", .APIKey = BookKey}))
            ' A successful PUT answers 201 Created, the same as the POST, not 200.
            Assert.Equal(HttpStatusCode.Created, r3.StatusCode)
            Assert.Equal("Hobart", CStr(JObject.Parse(Body(r3))("City")))
            row1 = BookRow(e1("AddressBookID"))
            Assert.Equal("Hobart", Plain(row1("City")))
            ' Company was not in the PUT body and keeps its old value.
            Assert.Equal("Acme", Plain(row1("Company")))

            ' Delete: one by ID, one by email address.
            Assert.Equal(HttpStatusCode.NoContent, Send("DELETE", "api/addressbook?AddressBookID=" & CStr(e1("AddressBookID")), headers:=KeyHeader(BookKey)).StatusCode)
            ' The address is sent as "ADAM." in upper case, while "adam." was stored. The delete
            ' still matches, so email matching here ignores case.
            Assert.Equal(HttpStatusCode.NoContent, Send("DELETE", "api/addressbook?EmailAddress=ADAM." & t & "@example.com", headers:=KeyHeader(BookKey)).StatusCode)
            Assert.Null(BookRow(e1("AddressBookID")))
            Assert.Null(BookRow(e2("AddressBookID")))
        Finally
            ' Runs even when an assertion fails, so later tests see the original key setting.
            SetSetting("SelfDestructAPIKey", old)
        End Try
    End Sub

    <Fact>
    Public Sub AddressBook_KeyRules()
        Dim old = SetSetting("SelfDestructAPIKey", Crypto.AES_Encrypt(BookKey))
        ' Stays Nothing until PreventAPIKeyQS is changed. The Finally therefore restores that
        ' setting only when this test really changed it.
        Dim oldQS As Object = Nothing
        Try
            ' The row count taken before the refused POSTs. It is compared after them to show that
            ' no refused write inserted anything.
            Dim count = CInt(Exec("SELECT COUNT(*) FROM [AddressBook]"))
            ' Writes take the key from the body; a missing one and a wrong one are refused.
            Dim r = Send("POST", "api/addressbook", Json(New With {.FirstName = "K", .EmailAddress = "k@example.com"}))
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Contains("has been specified", Phrase(r))
            r = Send("POST", "api/addressbook", Json(New With {.FirstName = "K", .EmailAddress = "k@example.com", .APIKey = "wrong"}))
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            ' A key in the query string overrides the body's.
            Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "api/addressbook?APIKey=wrong", Json(New With {.FirstName = "K", .EmailAddress = "k@example.com", .APIKey = BookKey})).StatusCode)
            Assert.Equal(count, CInt(Exec("SELECT COUNT(*) FROM [AddressBook]")))
            ' Reads and deletes take it from the header or the query string.
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/addressbook").StatusCode)
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/addressbook", headers:=KeyHeader("wrong")).StatusCode)
            Assert.Equal(HttpStatusCode.Unauthorized, Send("DELETE", "api/addressbook?AddressBookID=1").StatusCode)
            ' A right key in the query string gets through to the search (which finds no such ID).
            Assert.Equal(HttpStatusCode.NotFound, Send("GET", "api/addressbook?AddressBookID=987654321&APIKey=" & BookKey).StatusCode)
            ' With PreventAPIKeyQS on, a query-string key is refused even when right.
            oldQS = SetSetting("PreventAPIKeyQS", True)
            r = Send("GET", "api/addressbook?APIKey=" & BookKey)
            ' This refusal is 403 Forbidden, not the 401 that a wrong key gets, even though the
            ' key itself is right.
            Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
            Assert.Contains("QueryStrings", Phrase(r))
        Finally
            If oldQS IsNot Nothing Then SetSetting("PreventAPIKeyQS", oldQS)
            SetSetting("SelfDestructAPIKey", old)
        End Try
    End Sub

    <Fact>
    Public Sub AddressBook_RequiredFieldsRefused()
        Dim old = SetSetting("SelfDestructAPIKey", Crypto.AES_Encrypt(BookKey))
        Try
            Dim count = CInt(Exec("SELECT COUNT(*) FROM [AddressBook]"))
            ' Only one required field is left out per request. The exact phrase shows which field
            ' the check names. Together with the count below, it shows that nothing was stored.
            Dim r = Send("POST", "api/addressbook", Json(New With {.EmailAddress = "n@example.com", .APIKey = BookKey}))
            Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
            Assert.Equal("The FirstName field is mandatory and must have a value specified.", Phrase(r))
            r = Send("POST", "api/addressbook", Json(New With {.FirstName = "N", .APIKey = BookKey}))
            Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
            Assert.Equal("The EmailAddress field is mandatory and must have a value specified.", Phrase(r))
            Assert.Equal(count, CInt(Exec("SELECT COUNT(*) FROM [AddressBook]")))
            ' A PUT with no field to change, and a DELETE with neither ID nor address, are refused.
            r = Send("PUT", "api/addressbook", Json(New With {.AddressBookID = "1", .APIKey = BookKey}))
            ' A PUT that names only the ID is refused with 403, not 400 like a POST that lacks a
            ' required field.
            Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
            Assert.Contains("at least one field", Phrase(r))
            r = Send("DELETE", "api/addressbook", headers:=KeyHeader(BookKey))
            Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
            Assert.Contains("either the AddressBookID or EmailAddress", Phrase(r))
        Finally
            SetSetting("SelfDestructAPIKey", old)
        End Try
    End Sub

    <Fact>
    Public Sub AddressBook_OnlyGlobalEntriesAreReachable()
        Dim old = SetSetting("SelfDestructAPIKey", Crypto.AES_Encrypt(BookKey))
        Try
            Dim t = Tag()
            ' Inserted straight into the table, bypassing the API, with GlobalContact 0 and an
            ' owner UserID. The name and address are encrypted as the API stores them, so only the
            ' non-global flag keeps the searches below from finding it. City is left NULL, for the
            ' refused PUT to be checked against.
            Dim privateID = CInt(Exec("INSERT INTO [AddressBook] (FirstName, EmailAddress, GlobalContact, UserID) VALUES (@f, @e, 0, 'someone'); SELECT SCOPE_IDENTITY()",
                                      "@f", Crypto.AES_Encrypt("Priv" & t), "@e", Crypto.AES_Encrypt("priv." & t & "@example.com")))
            Dim globalEntry = JObject.Parse(Body(Send("POST", "api/addressbook", Json(New With {.FirstName = "Joanne" & t, .EmailAddress = "jo." & t & "@example.com", .Company = "Widgets", .APIKey = BookKey}))))
            Dim globalID = CStr(globalEntry("AddressBookID"))

            ' Search is a case-insensitive substring on each filter, all filters together.
            Assert.Single(JArray.Parse(Body(Send("GET", "api/addressbook?FirstName=ANNE" & t, headers:=KeyHeader(BookKey)))))
            ' The first-name filter alone matches, but Company "gadget" is not part of "Widgets".
            ' The empty result shows the filters must all match.
            Assert.Empty(JArray.Parse(Body(Send("GET", "api/addressbook?FirstName=anne" & t & "&Company=gadget", headers:=KeyHeader(BookKey)))))
            ' "priv" & t is part of the private entry's first name, so the empty result comes from
            ' its GlobalContact 0, not from the text.
            Assert.Empty(JArray.Parse(Body(Send("GET", "api/addressbook?FirstName=priv" & t, headers:=KeyHeader(BookKey)))))
            Dim r = Send("GET", "api/addressbook?AddressBookID=" & privateID, headers:=KeyHeader(BookKey))
            Assert.Equal(HttpStatusCode.NotFound, r.StatusCode)
            ' A direct lookup by the private ID is refused as not found, the same as an ID that
            ' does not exist.
            Assert.Contains("zero results", Phrase(r))

            ' A non-global entry can be neither updated nor deleted.
            r = Send("PUT", "api/addressbook", Json(New With {.AddressBookID = CStr(privateID), .City = "X", .APIKey = BookKey}))
            Assert.Equal(HttpStatusCode.NotFound, r.StatusCode)
            Assert.Equal(HttpStatusCode.NotFound, Send("DELETE", "api/addressbook?AddressBookID=" & privateID, headers:=KeyHeader(BookKey)).StatusCode)
            ' City is still NULL, so the refused PUT changed nothing.
            Assert.True(IsDBNull(BookRow(privateID)("City")))
            ' Delete by ID and email must both match; the email must match whole.
            Assert.Equal(HttpStatusCode.NotFound, Send("DELETE", "api/addressbook?AddressBookID=" & globalID & "&EmailAddress=other@example.com", headers:=KeyHeader(BookKey)).StatusCode)
            ' t & "@example.com" is the end of the global entry's address "jo." & t &
            ' "@example.com". The 404 shows that a substring of the address does not count for a
            ' delete.
            Assert.Equal(HttpStatusCode.NotFound, Send("DELETE", "api/addressbook?EmailAddress=" & t & "@example.com", headers:=KeyHeader(BookKey)).StatusCode)
            Assert.NotNull(BookRow(globalID))
            Assert.NotNull(BookRow(privateID))
            ' Both parts match the global entry, so it is deleted. The private row, checked just
            ' above, is untouched.
            Assert.Equal(HttpStatusCode.NoContent, Send("DELETE", "api/addressbook?AddressBookID=" & globalID & "&EmailAddress=jo." & t & "@example.com", headers:=KeyHeader(BookKey)).StatusCode)
            Assert.Null(BookRow(globalID))
        Finally
            SetSetting("SelfDestructAPIKey", old)
        End Try
    End Sub

    ' ---- Audit record ----

    <Fact>
    Public Sub Auditing_AddRecords()
        ' A unique UserID per run. It is the only way the query below picks out these two rows. No
        ' API key is sent with these POSTs, and they still succeed.
        Dim user = "audit" & Tag()
        For Each n In {"1", "2"}
            ' Every value goes as text. For n = "2" this sends AuditDate 2024-03-02T10:20:30,
            ' PasswordListID "42", PasswordID "52" and HostID "62", which the row must hold as a
            ' date and as integers.
            Dim r = Send("POST", "api/auditing", Json(New With {.AuditDate = "2024-03-0" & n & "T10:20:30", .UserID = user, .FirstName = "Al", .Surname = "Bo" & n, .Activity = "Test Activity", .Description = "record " & n, .IPAddress = "10.0.0." & n, .PasswordListID = "4" & n, .PasswordID = "5" & n, .Platform = "1", .HostID = "6" & n}))
            Assert.Equal(HttpStatusCode.Created, r.StatusCode)
            Assert.Equal("record " & n, CStr(JObject.Parse(Body(r))("Description")))
        Next
        ' Ordering by Surname puts "Bo1" before "Bo2", so Rows(1) is always the second record and
        ' Rows(0) the first.
        Dim rows = Query("SELECT * FROM [Auditing] WHERE UserID = @u ORDER BY Surname", "@u", user)
        Assert.Equal(2, rows.Rows.Count)
        Assert.Equal(New DateTime(2024, 3, 2, 10, 20, 30), CDate(rows.Rows(1)("AuditDate")))
        Assert.Equal("Bo2", rows.Rows(1)("Surname"))
        Assert.Equal("10.0.0.2", rows.Rows(1)("IPAddress"))
        Assert.Equal(42, CInt(rows.Rows(1)("PasswordListID")))
        Assert.Equal(52, CInt(rows.Rows(1)("PasswordID")))
        Assert.Equal(62, CInt(rows.Rows(1)("HostID")))
        Assert.Equal(1, CInt(rows.Rows(0)("Platform")))
        ' HAInstance was never sent, yet the stored row has it set.
        Assert.True(CBool(rows.Rows(0)("HAInstance")))
    End Sub

    <Fact>
    Public Sub Auditing_ZeroOrEmptyIDsStoreNullAndTextIsCut()
        Dim user = "audit" & Tag()
        ' Activity is 60 characters and Description 1200. PasswordListID and HostID are "0", and
        ' PasswordID is empty text, so both zero and empty ID cases are checked at once.
        Dim r = Send("POST", "api/auditing", Json(New With {.AuditDate = "2024-03-01T00:00:00", .UserID = user, .Activity = New String("a"c, 60), .Description = New String("d"c, 1200), .PasswordListID = "0", .PasswordID = "", .Platform = "2", .HostID = "0"}))
        Assert.Equal(HttpStatusCode.Created, r.StatusCode)
        ' The echo carries what was sent; the row carries the cut text.
        Assert.Equal(60, CStr(JObject.Parse(Body(r))("Activity")).Length)
        Dim row = Query("SELECT * FROM [Auditing] WHERE UserID = @u", "@u", user).Rows(0)
        ' Only the stored copy is cut: 60 characters to 50, and 1200 to 1000 for Description.
        Assert.Equal(50, CStr(row("Activity")).Length)
        Assert.Equal(1000, CStr(row("Description")).Length)
        ' "0" and "" both end up as NULL, not as 0.
        Assert.True(IsDBNull(row("PasswordListID")))
        Assert.True(IsDBNull(row("PasswordID")))
        Assert.True(IsDBNull(row("HostID")))
    End Sub

    ' ---- Queued email ----

    <Fact>
    Public Sub QueuedEmail_QueueEmails()
        Dim user = "mail" & Tag()
        For Each n In {"1", "2"}
            ' EmailDate uses a space between date and time, unlike the ISO "T" form in the
            ' auditing tests. Both forms must parse.
            Dim r = Send("POST", "api/queuedemail", Json(New With {.Category = "Password Shared", .ToEmailAddress = "to" & n & "@example.com", .ToFirstName = "To" & n, .PasswordList = "List " & n, .PasswordTitle = "Title " & n, .PermissionType = "View", .AccessExpiresAt = "2024-12-31", .AdditionalBodyText = "text " & n, .FromFirstName = "From", .FromSurname = "Sender", .EmailDate = "2024-05-0" & n & " 07:08:09", .PasswordListID = "7" & n, .PasswordID = "8" & n, .ToUserID = user}))
            Assert.Equal(HttpStatusCode.Created, r.StatusCode)
            Assert.Equal("to" & n & "@example.com", CStr(JObject.Parse(Body(r))("ToEmailAddress")))
        Next
        ' to1@ sorts before to2@, so Rows(1) is the second email, sent with n = "2".
        Dim rows = Query("SELECT * FROM [QueuedEmail] WHERE ToUserID = @u ORDER BY ToEmailAddress", "@u", user)
        Assert.Equal(2, rows.Rows.Count)
        Dim row = rows.Rows(1)
        Assert.Equal("Password Shared", row("Category"))
        Assert.Equal("To2", row("ToFirstName"))
        Assert.Equal("List 2", row("PasswordList"))
        Assert.Equal("Title 2", row("PasswordTitle"))
        ' AccessExpiresAt comes back as the exact text that was sent, so it is compared as a
        ' string, not as a date.
        Assert.Equal("2024-12-31", row("AccessExpiresAt"))
        Assert.Equal("text 2", row("AdditionalBodyText"))
        Assert.Equal("Sender", row("FromSurname"))
        ' The date "2024-05-02 07:08:09" sent for n = "2" must come back as that DateTime.
        Assert.Equal(New DateTime(2024, 5, 2, 7, 8, 9), CDate(row("EmailDate")))
        Assert.Equal(72, CInt(row("PasswordListID")))
        Assert.Equal(82, CInt(row("PasswordID")))
    End Sub

    <Fact>
    Public Sub QueuedEmail_StoredValuesAndBadDate()
        Dim user = "mail" & Tag()
        ' PasswordList is 1100 characters and is expected back as 1000.
        ' AccessExpiresOnPasswordChange is not sent and is expected as false. PasswordListID "0"
        ' and an empty PasswordID both go in as NULL.
        Dim r = Send("POST", "api/queuedemail", Json(New With {.Category = "C", .PasswordList = New String("p"c, 1100), .AdditionalBodyText = "x", .EmailDate = "2024-01-01", .PasswordListID = "0", .PasswordID = "", .ToUserID = user}))
        Assert.Equal(HttpStatusCode.Created, r.StatusCode)
        Dim row = Query("SELECT * FROM [QueuedEmail] WHERE ToUserID = @u", "@u", user).Rows(0)
        Assert.Equal(1000, CStr(row("PasswordList")).Length)
        Assert.False(CBool(row("AccessExpiresOnPasswordChange")))
        Assert.True(IsDBNull(row("PasswordListID")))
        Assert.True(IsDBNull(row("PasswordID")))
        ' An EmailDate that is no date fails before anything is written.
        Dim user2 = "mail" & Tag()
        r = Send("POST", "api/queuedemail", Json(New With {.Category = "C", .EmailDate = "not a date", .ToUserID = user2}))
        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
        ' user2 is a fresh ID, so the row from the first POST of this test is not counted. Zero
        ' rows shows that the 500 came before any insert.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM [QueuedEmail] WHERE ToUserID = @u", "@u", user2)))
    End Sub

    ' ---- Dependencies ----

    ' A password list without its own key (the system-wide key opens it), a password in it,
    ' a reset script and a host.
    Private Shared Function MakePasswordScriptHost(t As String) As (PasswordID As Integer, ScriptID As Integer, HostName As String)
        ' TreePath '\' and no key of the list's own. Only the returned IDs and the host name reach
        ' the caller. The list ID must be looked up again from the password, and the host ID from
        ' its name.
        Dim listID = CInt(Exec("INSERT INTO [PasswordLists] (PasswordList, TreePath) VALUES (@n, '\'); SELECT SCOPE_IDENTITY()", "@n", "deps" & t))
        Dim passwordID = CInt(Exec("INSERT INTO [Passwords] (PasswordListID, Title, UserName) VALUES (@l, @t, 'svc'); SELECT SCOPE_IDENTITY()", "@l", listID, "@t", "dep" & t))
        Dim scriptID = CInt(Exec("INSERT INTO [Scripts] (ScriptName, Script) VALUES (@n, @s); SELECT SCOPE_IDENTITY()", "@n", "script" & t, "@s", Passwordstate.Crypto.AES_Encrypt("Write-Output " & t)))
        ' Folder 0 is the only host field set. The HostID is not returned, so callers that need it
        ' select it by name.
        Exec("INSERT INTO [Hosts] (HostName, Folder) VALUES (@h, 0)", "@h", "host" & t)
        Return (passwordID, scriptID, "host" & t)
    End Function

    <Fact>
    Public Sub Dependencies_AddDependencies()
        Dim t = Tag()
        Dim d = MakePasswordScriptHost(t)
        Dim hostID = CInt(Exec("SELECT HostID FROM [Hosts] WHERE HostName = @h", "@h", d.HostName))
        ' r1 carries the key in the body and names the host. r2 carries it in the header through
        ' KeyHeader and names no host. Both ways of passing the key must give 201.
        Dim r1 = Send("POST", "api/dependencies", Json(New With {.PasswordID = CStr(d.PasswordID), .DependencyType = "Windows Service", .DependencyName = "Spooler", .ScriptID = CStr(d.ScriptID), .HostName = d.HostName, .APIKey = SystemKey}))
        Dim r2 = Send("POST", "api/dependencies", Json(New With {.PasswordID = CStr(d.PasswordID), .DependencyType = "IIS Application Pool", .DependencyName = "DefaultAppPool", .ScriptID = CStr(d.ScriptID)}), KeyHeader(SystemKey))
        Assert.Equal(HttpStatusCode.Created, r1.StatusCode)
        Assert.Equal(HttpStatusCode.Created, r2.StatusCode)
        Dim e1 = JObject.Parse(Body(r1)), e2 = JObject.Parse(Body(r2))
        Assert.Equal(d.HostName, CStr(e1("HostName")))
        ' The APIKey sent in the body is absent from the echoed object.
        Assert.Null(e1("APIKey"))
        Dim rows = Query("SELECT * FROM [ResetTasks] WHERE PasswordID = @p ORDER BY TaskID", "@p", d.PasswordID)
        Assert.Equal(2, rows.Rows.Count)
        ' Ordering by TaskID puts r1's task first. The TaskID each response returns must be the ID
        ' of the row it made.
        Assert.Equal(CInt(e1("TaskID")), CInt(rows.Rows(0)("TaskID")))
        Assert.Equal(CInt(e2("TaskID")), CInt(rows.Rows(1)("TaskID")))
        Assert.Equal("Spooler", rows.Rows(0)("DependencyName"))
        Assert.Equal(hostID, CInt(rows.Rows(0)("HostID")))
        ' With no HostName given, HostID is stored as 0, not NULL.
        Assert.Equal(0, CInt(rows.Rows(1)("HostID")))
        Assert.Equal("IIS Application Pool", rows.Rows(1)("DependencyType"))
        Assert.Equal(d.ScriptID, CInt(rows.Rows(1)("ScriptID")))
        ' OrderIndex is 0 here, though it was never sent.
        Assert.Equal(0, CInt(rows.Rows(1)("OrderIndex")))
    End Sub

    <Fact>
    Public Sub Dependencies_RequiredFieldsKeyAndLookups()
        Dim t = Tag()
        Dim d = MakePasswordScriptHost(t)
        Dim p = CStr(d.PasswordID), s = CStr(d.ScriptID)
        ' PasswordID is checked before ScriptID. With only one of the two present, each request's
        ' phrase names the missing one.
        Dim r = Send("POST", "api/dependencies", Json(New With {.ScriptID = s, .APIKey = SystemKey}))
        Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Equal("The PasswordID value is missing and must be specified.", Phrase(r))
        r = Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .APIKey = SystemKey}))
        Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Equal("The ScriptID value is missing and must be specified.", Phrase(r))
        ' An unknown PasswordID gives 404, while an unknown ScriptID or HostName below gives 400
        ' with a phrase.
        Assert.Equal(HttpStatusCode.NotFound, Send("POST", "api/dependencies", Json(New With {.PasswordID = "987654", .ScriptID = s, .APIKey = SystemKey})).StatusCode)
        ' The header key is used when present, even over a right key in the body.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .ScriptID = s, .APIKey = SystemKey}), KeyHeader("wrong")).StatusCode)
        ' With no key in the body or the header, the request is refused as unauthorized before
        ' anything is stored.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .ScriptID = s})).StatusCode)
        r = Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .ScriptID = s, .HostName = "nohost" & t, .APIKey = SystemKey}))
        Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Equal("The Host Name was not found in the database.", Phrase(r))
        r = Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .ScriptID = "987654", .APIKey = SystemKey}))
        Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
        Assert.Equal("The ScriptID was not found in the database.", Phrase(r))
        ' None of the refused requests before this point left a task for this password.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM [ResetTasks] WHERE PasswordID = @p", "@p", d.PasswordID)))
        ' Type and name left out are stored as empty text.
        Assert.Equal(HttpStatusCode.Created, Send("POST", "api/dependencies", Json(New With {.PasswordID = p, .ScriptID = s, .APIKey = SystemKey})).StatusCode)
        ' The only row is the one from the single accepted POST above.
        Dim row = Query("SELECT * FROM [ResetTasks] WHERE PasswordID = @p", "@p", d.PasswordID).Rows(0)
        Assert.Equal("", row("DependencyType"))
        Assert.Equal("", row("DependencyName"))
    End Sub

    ' ---- Self-destruct message ----

    ' Points the program at the site stand-in and the mail server that the start command started
    ' (their ports and folder come from the same settings), with a self-destruct encryption key;
    ' runs the body, then restores every setting it changed.
    Private Shared ReadOnly DataDir As String = Environment.GetEnvironmentVariable("DATA_DIR")
    ''' <summary>
    ''' Falls back to 8081 when SELFDESTRUCT_PORT is unset. DATA_DIR has no fallback, so without it
    ''' Path.Combine in SiteMessage and Mail throws ArgumentNullException.
    ''' </summary>
    Private Shared ReadOnly SitePort As String = If(Environment.GetEnvironmentVariable("SELFDESTRUCT_PORT"), "8081")
    Private Shared ReadOnly SmtpPort As String = If(Environment.GetEnvironmentVariable("SMTP_PORT"), "8025")
    ''' <summary>
    ''' Kept here in plain so DecryptSelfDestruct can open what the site received. The program only
    ''' ever gets the AES_Encrypt form, through SelfDestructEncryptionKey.
    ''' </summary>
    Private Const SelfDestructKeyHex As String = "00112233445566778899aabbccddeeff00112233445566778899aabbccddeeff"

    Private Shared Sub WithSelfDestructSettings(body As Action)
        Dim columns = {"SelfDestructAPIKey", "SelfDestructURL", "MailServer", "MailServerPort", "SelfDestructEncryptionKey"}
        ' Parallel to columns, index by index. The CObj on the first element makes this an Object
        ' array, so it can hold the integer port next to strings.
        Dim values = {CObj(Crypto.AES_Encrypt(BookKey)), "http://127.0.0.1:" & SitePort, "127.0.0.1", CInt(SmtpPort), Crypto.AES_Encrypt(SelfDestructKeyHex)}
        Dim olds As New List(Of Object)
        Try
            ' Old values are added one at a time. If SetSetting throws partway, the Finally
            ' restores only the olds.Count settings already changed, each paired with columns at
            ' the same index.
            For i = 0 To columns.Length - 1
                olds.Add(SetSetting(columns(i), values(i)))
            Next
            body()
        Finally
            For i = 0 To olds.Count - 1
                SetSetting(columns(i), olds(i))
            Next
        End Try
    End Sub

    Private Shared Function MakeUser(t As String) As String
        ' A backslash user ID made unique by t. FromUserID must name an existing UserAccounts row,
        ' as SelfDestruct_RequiredFieldsRefused shows with an unknown ID.
        Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress) VALUES (@u, 'Sam', 'Sender', 'sam@example.com')", "@u", "dom\sam" & t)
        Return "dom\sam" & t
    End Function

    ' The message the site stand-in kept for this recipient, and the text it carries, decrypted.
    Private Shared Function SiteMessage(toAddress As String) As JObject
        ' Reads every .json file under DATA_DIR\selfdestruct and returns the first whose
        ' ToEmailAddress equals the address exactly. It returns Nothing when none matches, which
        ' the refusal tests use to show that nothing was sent. Unique addresses from Tag make the
        ' first match the right one.
        For Each f In IO.Directory.GetFiles(IO.Path.Combine(DataDir, "selfdestruct"), "*.json")
            Dim m = JObject.Parse(IO.File.ReadAllText(f))
            If CStr(m("ToEmailAddress")) = toAddress Then Return m
        Next
        Return Nothing
    End Function

    Private Shared Function DecryptSelfDestruct(hex As String) As String
        Dim bytes = Crypto.ToHexBytes(hex)
        ' The last 32 decoded bytes are passed as the IV and the rest as the ciphertext. For 80
        ' bytes, 48 are ciphertext and the last 32 the IV.
        Dim iv = bytes.Skip(bytes.Length - 32).ToArray()
        Return Crypto.decryptStringFromBytes_AES(bytes.Take(bytes.Length - 32).ToArray(), Crypto.ToHexBytes(SelfDestructKeyHex), iv)
    End Function

    ' The mail the mail server kept for this recipient, as received.
    Private Shared Function Mail(toAddress As String) As String
        ' Reads every file under DATA_DIR\mail\new and returns the first whose text contains "To:
        ' " and the address, or Nothing. The match is a plain substring, so it relies on the
        ' unique addresses.
        For Each f In IO.Directory.GetFiles(IO.Path.Combine(DataDir, "mail", "new"))
            Dim text = IO.File.ReadAllText(f)
            If text.Contains("To: " & toAddress) Then Return text
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub SelfDestruct_SendFreeTextAndPassword()
        WithSelfDestructSettings(
            Sub()
                Dim t = Tag()
                Dim user = MakeUser(t)
                Dim d = MakePasswordScriptHost(t)
                ' The list ID is needed for the column-settings row and for the PasswordListID the
                ' site is expected to receive.
                Dim listID = CInt(Exec("SELECT PasswordListID FROM [Passwords] WHERE PasswordID = @p", "@p", d.PasswordID))
                ' The stored password is the ID, "¿", "S3cret!" and t. The assertion below expects
                ' the span's text to start at "S3cret!".
                Exec("UPDATE [Passwords] SET Password = @pw WHERE PasswordID = @p", "@pw", Crypto.AES_Encrypt(d.PasswordID & "¿S3cret!" & t), "@p", d.PasswordID)
                ' Gives the list a column-settings row with the UserName and Password settings
                ' 'True'. The message text below is expected to show both the username and the
                ' password.
                Exec("INSERT INTO [PasswordListColumnSettings] (PasswordListID, UserName_Settings, Password_Settings) VALUES (@l, 'True', 'True')", "@l", listID)

                Dim free = "free." & t & "@example.com", pw = "pw." & t & "@example.com"
                ' A free-text message answers 200 OK, not 201 like the other POSTs in this file.
                ' It uses the self-destruct key, BookKey.
                Dim r1 = Send("POST", "api/selfdestruct", Json(New With {.Message = "Door code 4711", .ExpiresAt = "2h", .NoViews = "1", .FromUserID = user, .FromFirstName = "Sam", .FromSurname = "Sender", .FromEmailAddress = "sam@example.com", .ToEmailAddress = free, .ToFirstName = "Fay", .APIKey = BookKey}))
                Assert.Equal(HttpStatusCode.OK, r1.StatusCode)
                ' A message about a password uses SystemKey, not BookKey.
                ' SelfDestruct_KeyAndSettingRules shows that BookKey is refused for it.
                Dim r2 = Send("POST", "api/selfdestruct", Json(New With {.PasswordID = CStr(d.PasswordID), .ExpiresAt = "1d", .NoViews = "3", .Passphrase = "blue", .FromUserID = user, .FromFirstName = "Sam", .FromSurname = "Sender", .FromEmailAddress = "sam@example.com", .ToEmailAddress = pw, .ToFirstName = "Pat", .Reason = "handover", .APIKey = SystemKey}))
                Assert.Equal(HttpStatusCode.OK, r2.StatusCode)

                ' The site received each message encrypted with the self-destruct key.
                Dim m1 = SiteMessage(free), m2 = SiteMessage(pw)
                Assert.Equal("Door code 4711", DecryptSelfDestruct(CStr(m1("EncryptedMessage"))))
                ' With no password behind it, the message goes with PasswordListID "0", and with
                ' an empty Passphrase since none was given.
                Assert.Equal("0", CStr(m1("PasswordListID")))
                Assert.Equal("", CStr(m1("Passphrase")))
                Assert.Equal("1", CStr(m1("NoViews")))
                Dim text2 = DecryptSelfDestruct(CStr(m2("EncryptedMessage")))
                Assert.Contains("<strong>dep" & t & "</strong>", text2)
                Assert.Contains("<strong>Username:&nbsp;</strong><span>svc</span>", text2)
                Assert.Contains("<span>S3cret!" & t & "</span>", text2)
                ' The passphrase is also sent encrypted with the self-destruct key, not in plain.
                Assert.Equal("blue", DecryptSelfDestruct(CStr(m2("Passphrase"))))
                Assert.Equal(CStr(listID), CStr(m2("PasswordListID")))
                Assert.Equal("handover", CStr(m2("Reason")))

                ' Each recipient was mailed the link to its message.
                Dim mail1 = Mail(free), mail2 = Mail(pw)
                Assert.NotNull(mail1)
                Assert.Contains("Subject: Self Destruct Message", mail1)
                Assert.Contains("/?id=" & CStr(m1("UriID")), mail1)
                Assert.Contains("Hi Fay,", mail1)
                ' ExpiresAt "2h" is written out as "2 hours" in the mail, and "1d" below as "1
                ' day.".
                Assert.Contains("2 hours", mail1)
                Assert.Contains("/?id=" & CStr(m2("UriID")), mail2)
                Assert.Contains("1 day.", mail2)

                ' And each send is audited.
                Dim audits = Query("SELECT * FROM [Auditing] WHERE UserID = @u AND Activity = 'Self Destruct Message Sent' ORDER BY AuditID", "@u", user)
                Assert.Equal(2, audits.Rows.Count)
                Assert.Contains(free, CStr(audits.Rows(0)("Description")))
                ' The free-text send audits a NULL PasswordID. The password send audits its ID and
                ' the reason, in the form "Reason: handover.".
                Assert.True(IsDBNull(audits.Rows(0)("PasswordID")))
                Assert.Equal(d.PasswordID, CInt(audits.Rows(1)("PasswordID")))
                Assert.Contains("Reason: handover.", CStr(audits.Rows(1)("Description")))
            End Sub)
    End Sub

    ' A free-text message with every field set, to be changed one field at a time.
    Private Shared Function FreeText(user As String, toAddress As String) As Dictionary(Of String, String)
        ' All required fields of a valid free-text message, with APIKey BookKey. Each refusal test
        ' takes it from a fresh user and address, and changes one field with Without or Plus.
        Return New Dictionary(Of String, String) From {
            {"Message", "hello"}, {"ExpiresAt", "30m"}, {"NoViews", "1"}, {"FromUserID", user}, {"FromFirstName", "Sam"},
            {"FromSurname", "Sender"}, {"FromEmailAddress", "sam@example.com"}, {"ToEmailAddress", toAddress}, {"APIKey", BookKey}}
    End Function

    Private Shared Function Without(fields As Dictionary(Of String, String), name As String) As Dictionary(Of String, String)
        ' Works on a copy, so the shared base dictionary stays whole from one loop pass to the
        ' next.
        Dim copy = New Dictionary(Of String, String)(fields)
        copy.Remove(name)
        Return copy
    End Function

    Private Shared Function Plus(fields As Dictionary(Of String, String), name As String, value As String) As Dictionary(Of String, String)
        Dim copy = New Dictionary(Of String, String)(fields)
        ' Adds the field or replaces its value, again on a copy. Calls can nest to change several
        ' fields.
        copy(name) = value
        Return copy
    End Function

    <Fact>
    Public Sub SelfDestruct_RequiredFieldsRefused()
        WithSelfDestructSettings(
            Sub()
                Dim t = Tag()
                Dim toAddress = "req." & t & "@example.com"
                Dim fields = FreeText(MakeUser(t), toAddress)
                ' Each of these seven fields is left out in turn from an otherwise valid message.
                ' The exact phrase must name the field left out.
                For Each name In {"ExpiresAt", "FromUserID", "FromFirstName", "FromSurname", "FromEmailAddress", "ToEmailAddress", "NoViews"}
                    Dim r = Send("POST", "api/selfdestruct", Json(Without(fields, name)))
                    Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
                    Assert.Equal("The " & name & " field is mandatory and must have a value specified.", Phrase(r))
                Next
                ' An ExpiresAt that is present but empty is refused the same as a missing one.
                Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "api/selfdestruct", Json(Plus(fields, "ExpiresAt", ""))).StatusCode)
                Dim r2 = Send("POST", "api/selfdestruct", Json(Without(fields, "Message")))
                Assert.Equal(HttpStatusCode.BadRequest, r2.StatusCode)
                ' Only the start of this phrase is checked, since the Message refusal carries more
                ' text than the fixed form above.
                Assert.Contains("The Message field is mandatory", Phrase(r2))
                r2 = Send("POST", "api/selfdestruct", Json(Plus(fields, "FromUserID", "dom\nobody" & t)))
                Assert.Equal(HttpStatusCode.BadRequest, r2.StatusCode)
                ' A FromUserID with no UserAccounts row is refused before anything is sent.
                Assert.Equal("The UserID specified was not found in the UserAccounts table in the database.", Phrase(r2))
                ' Nothing was sent, mailed or audited.
                Assert.Null(SiteMessage(toAddress))
                Assert.Null(Mail(toAddress))
                ' The audit is looked up through the address in Description, where the successful
                ' send's audit puts it.
                Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE Description LIKE @d", "@d", "%" & toAddress & "%")))
            End Sub)
    End Sub

    <Fact>
    Public Sub SelfDestruct_KeyAndSettingRules()
        WithSelfDestructSettings(
            Sub()
                Dim t = Tag()
                Dim toAddress = "key." & t & "@example.com"
                Dim fields = FreeText(MakeUser(t), toAddress)
                ' A free-text message needs the self-destruct key, from the body or the query string.
                Dim r = Send("POST", "api/selfdestruct", Json(Without(fields, "APIKey")))
                Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
                Assert.Contains("has been specified", Phrase(r))
                ' SystemKey opens the password list in the first self-destruct test, but a
                ' free-text message refuses it. Only the self-destruct key is taken.
                Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "api/selfdestruct", Json(Plus(fields, "APIKey", SystemKey))).StatusCode)
                ' The body holds the right key and the query string a wrong one. The refusal shows
                ' that the query string wins here too.
                Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "api/selfdestruct?APIKey=wrong", Json(fields)).StatusCode)
                ' A message about a password needs a key of its list, not the self-destruct key.
                Dim d = MakePasswordScriptHost(t)
                ' Here fields still carries BookKey. The refusal names the PasswordID, showing
                ' that the self-destruct key does not open the password's list.
                r = Send("POST", "api/selfdestruct", Json(Plus(Without(fields, "Message"), "PasswordID", CStr(d.PasswordID))))
                Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
                Assert.Contains("PasswordID '" & d.PasswordID & "'", Phrase(r))
                ' A list that asks for a reason refuses a message without one.
                Exec("UPDATE [PasswordLists] SET ProvideAccessReason = 1 WHERE PasswordListID = (SELECT PasswordListID FROM [Passwords] WHERE PasswordID = @p)", "@p", d.PasswordID)
                ' Now SystemKey opens the list, so the only thing missing is Reason, and the
                ' refusal is 403, not 401.
                r = Send("POST", "api/selfdestruct", Json(Plus(Plus(Without(fields, "Message"), "PasswordID", CStr(d.PasswordID)), "APIKey", SystemKey)))
                Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
                Assert.Contains("'Reason'", Phrase(r))
                ' The system setting can turn sending through the API off.
                Dim old = SetSetting("AllowSelfDestructViaAPI", False)
                Try
                    r = Send("POST", "api/selfdestruct", Json(fields))
                    Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
                    Assert.Contains("preventing sending Self Destruct Messages", Phrase(r))
                Finally
                    SetSetting("AllowSelfDestructViaAPI", old)
                End Try
                Assert.Null(SiteMessage(toAddress))
                Assert.Null(Mail(toAddress))
            End Sub)
    End Sub

    <Fact>
    Public Sub SelfDestruct_ExpiryEmailAndPassphrase()
        WithSelfDestructSettings(
            Sub()
                Dim t = Tag()
                Dim fields = FreeText(MakeUser(t), "exp." & t & "@example.com")
                ' "5w" has a unit other than m, h or d.
                Dim r = Send("POST", "api/selfdestruct", Json(Plus(fields, "ExpiresAt", "5w")))
                Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
                Assert.Contains("must be either m, h, or d", Phrase(r))
                ' "xh" has a valid unit but a count that is no integer. The asserted text must
                ' match the phrase exactly as the program writes it.
                r = Send("POST", "api/selfdestruct", Json(Plus(fields, "ExpiresAt", "xh")))
                Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
                Assert.Contains("valid interger", Phrase(r))
                ' Prefix and append text go only with a password, and an own body needs an own subject.
                Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "api/selfdestruct", Json(Plus(fields, "PrefixMessageContent", "p"))).StatusCode)
                r = Send("POST", "api/selfdestruct", Json(Plus(fields, "EmailBody", "body")))
                Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode)
                Assert.Contains("specify a Subject", Phrase(r))
                Assert.Null(Mail("exp." & t & "@example.com"))

                ' Less than one minute counts as one; an own subject and body take the placeholders.
                Dim own = "own." & t & "@example.com"
                ' "0m" is expected to read as "1 minute". [ToFirstName] becomes "Olive",
                ' [UserName] the sender's first name and surname, [ExpirePeriod] "1 minute", and
                ' [URL] SelfDestructURL, "/?id=" and the UriID the site stored.
                Dim sent = Plus(Plus(Plus(Plus(fields, "ToEmailAddress", own), "ExpiresAt", "0m"), "EmailSubject", "Note " & t), "EmailBody", "Dear [ToFirstName], from [UserName] for [ExpirePeriod]: [URL]")
                Assert.Equal(HttpStatusCode.OK, Send("POST", "api/selfdestruct", Json(Plus(sent, "ToFirstName", "Olive"))).StatusCode)
                Dim mail1 = Mail(own)
                Assert.Contains("Subject: Note " & t, mail1)
                Assert.Contains("Dear Olive, from Sam Sender for 1 minute: http://127.0.0.1:" & SitePort & "/?id=" & CStr(SiteMessage(own)("UriID")), mail1)

                ' With a forced passphrase, the default one goes with a message that names none.
                Dim forced = "forced." & t & "@example.com"
                ' Neither setting is among WithSelfDestructSettings' columns, so both are restored
                ' in the Finally below.
                Dim oldForce = SetSetting("SelfDestructForcePassphrase", True)
                Dim oldPhrase = SetSetting("SelfDestructDefaultPassphrase", Crypto.AES_Encrypt("default words"))
                Try
                    Assert.Equal(HttpStatusCode.OK, Send("POST", "api/selfdestruct", Json(Plus(fields, "ToEmailAddress", forced))).StatusCode)
                Finally
                    SetSetting("SelfDestructForcePassphrase", oldForce)
                    SetSetting("SelfDestructDefaultPassphrase", oldPhrase)
                End Try
                ' The forced message named no passphrase and received the default. The own
                ' message, sent before forcing was on, still has an empty passphrase.
                Assert.Equal("default words", DecryptSelfDestruct(CStr(SiteMessage(forced)("Passphrase"))))
                Assert.Equal("", CStr(SiteMessage(own)("Passphrase")))
            End Sub)
    End Sub
End Class
