Imports System.Net

''' <summary>
''' Documents: upload (POST api/document/{password|passwordlist|folder}/{id}, the raw body is the file,
''' DocumentName and DocumentDescription in the query string) and download (GET the same routes with
''' the DocumentID) of the DocumentController, with the rules those calls rest on.
''' </summary>
Public Class DocumentTests
    ''' <summary>
    ''' Holds every byte value from 0 to 255 once. A round trip that returns it unchanged shows that
    ''' no byte is lost or altered by upload, encryption, storage and download.
    ''' </summary>
    Private Shared ReadOnly AllBytes As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
    ''' <summary>
    ''' These are the default headers, carrying the system-wide key that Api.Init stores encrypted
    ''' in SystemSettings before each test.
    ''' </summary>
    Private Shared ReadOnly Key As New Dictionary(Of String, String) From {{"APIKey", SystemKey}}

    ''' <summary>A password list (or folder) written through the stand-in, with its own API key when one is given.</summary>
    Private Shared Function NewList(folder As Boolean, Optional listKey As String = Nothing) As Integer
        ' Inserts the row directly and reads SCOPE_IDENTITY back as its ID. The Folder column
        ' decides whether the row serves the folder routes or the password list routes. Unique
        ' keeps the name apart from other tests' rows in the shared database.
        Dim id = CInt(Exec("INSERT INTO [PasswordLists] (PasswordList, Folder) VALUES (@n, @f); SELECT SCOPE_IDENTITY()", "@n", Unique(If(folder, "Docs folder", "Docs list")), "@f", folder))
        ' The key and the authorised-calls value are each stored AES-encrypted, with the list's ID
        ' and "¿" before the text. This is why they can only be written after the insert has
        ' produced the ID.
        If listKey IsNot Nothing Then Exec("UPDATE [PasswordLists] SET APIKey = @k, AuthorisedAPICalls = @c WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(id & "¿" & listKey), "@c", Passwordstate.Crypto.AES_Encrypt(id & "¿True:True:True:True:False:False"), "@id", id)
        Return id
    End Function

    Private Shared Function NewPassword(listID As Integer) As Integer
        ' A password row here needs only its list and a unique title. SCOPE_IDENTITY returns the
        ' new PasswordID.
        Return CInt(Exec("INSERT INTO [Passwords] (PasswordListID, Title) VALUES (@l, @t); SELECT SCOPE_IDENTITY()", "@l", listID, "@t", Unique("Docs password")))
    End Function

    Private Shared Function Upload(route As String, id As Integer, name As String, description As String, content As Byte(), Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        ' Uses a client of its own, disposed when the upload returns. It keeps HttpClient's
        ' default timeout rather than the shared client's five minutes.
        Using client As New HttpClient() With {.BaseAddress = New Uri(BaseUrl)}
            ' Name and description are escaped into the query string, so spaces or ampersands in
            ' them cannot break the query. The body carries only the file's bytes.
            Dim request As New HttpRequestMessage(HttpMethod.Post, String.Format("api/document/{0}/{1}?DocumentName={2}&DocumentDescription={3}", route, id, Uri.EscapeDataString(name), Uri.EscapeDataString(description)))
            request.Content = New ByteArrayContent(content)
            request.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
            ' With no headers given, the system key is sent. An empty dictionary sends no APIKey
            ' header at all, which the key tests rely on.
            For Each h In If(headers, Key)
                request.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
            Return client.SendAsync(request).Result
        End Using
    End Function

    ''' <summary>
    ''' Asserts 201 Created before parsing, so a refused upload fails here with its status code. On
    ''' success it returns DocumentID from the JSON body.
    ''' </summary>
    Private Shared Function Created(response As HttpResponseMessage) As Integer
        Assert.Equal(HttpStatusCode.Created, response.StatusCode)
        Dim properties = Newtonsoft.Json.Linq.JObject.Parse(Body(response))
        Return CInt(properties("DocumentID"))
    End Function

    ''' <summary>Uploads two documents to one parent, checks the stored rows and downloads both again.</summary>
    Private Shared Sub RoundTrip(route As String, parentID As Integer, table As String, parentColumn As String)
        ' The second document is 512 bytes: the 256 values descending, then ascending. A size or
        ' order mix-up between the two uploads therefore shows in FileSize or content.
        Dim documents = {Tuple.Create(Unique("all-bytes") & ".bin", AllBytes), Tuple.Create(Unique("reversed") & ".dat", AllBytes.Reverse().Concat(AllBytes).ToArray())}
        For Each d In documents
            Dim response = Upload(route, parentID, d.Item1, "about " & d.Item1, d.Item2)
            Dim documentID = Created(response)
            Assert.Contains("""DocumentName"":""" & d.Item1 & """", Body(response))

            ' Reads the stored row by DocumentID to check what the controller wrote, without going
            ' through the API.
            Dim row = Query("SELECT * FROM [" & table & "] WHERE DocumentID = @id", "@id", documentID).Rows(0)
            Assert.Equal(parentID, CInt(row(parentColumn)))
            Assert.Equal(d.Item1, row("DocumentName"))
            Assert.Equal("about " & d.Item1, row("DocumentDescription"))
            ' FileSize is the raw byte count: 256 for the first document and 512 for the second.
            Assert.Equal(d.Item2.Length, CInt(row("FileSize")))
            Assert.Equal("Web API", row("ModifiedBy"))
            ' Content is stored AES-encrypted as text. Decrypting it and turning it back into
            ' bytes with Encoding.Default must give the exact upload, and AllBytes checks this for
            ' all 256 values.
            Assert.Equal(d.Item2, Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(row("DocumentContent"))))

            ' The download uses the document's own ID on the same route where the upload used the
            ' parent's ID.
            Dim download = Send("GET", String.Format("api/document/{0}/{1}", route, documentID), headers:=Key)
            Assert.Equal(HttpStatusCode.OK, download.StatusCode)
            Assert.Equal(d.Item2, download.Content.ReadAsByteArrayAsync().Result)
            ' The original file name comes back in the Content-Disposition header.
            Assert.Equal(d.Item1, download.Content.Headers.ContentDisposition.FileName)
        Next
    End Sub

    <Fact>
    Public Sub PasswordDocuments_GoUpAndComeBack()
        Dim listID = NewList(False)
        Dim passwordID = NewPassword(listID)
        RoundTrip("password", passwordID, "PasswordDocuments", "PasswordID")
        ' Two uploads and two downloads in RoundTrip each leave one audit row against the
        ' password.
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @p AND Activity = 'Document Uploaded'", "@p", passwordID)))
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @p AND Activity = 'Document Viewed'", "@p", passwordID)))
    End Sub

    <Fact>
    Public Sub PasswordListDocuments_GoUpAndComeBack()
        Dim listID = NewList(False)
        RoundTrip("passwordlist", listID, "PasswordListDocuments", "PasswordListID")
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordListID = @l AND Activity = 'Document Uploaded'", "@l", listID)))
    End Sub

    <Fact>
    Public Sub FolderDocuments_GoUpAndComeBack()
        Dim folderID = NewList(True)
        RoundTrip("folder", folderID, "PasswordListDocuments", "PasswordListID")
        ' Folder documents share PasswordListDocuments with list documents. Only the audit
        ' description, which mentions the Folder, tells a folder upload apart.
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordListID = @l AND Activity = 'Document Uploaded' AND Description LIKE '%to the Folder%'", "@l", folderID)))
    End Sub
    ''' <summary>
    ''' Table and column are joined into the SQL text, so callers pass only fixed names. Only the ID
    ''' goes in as a parameter.
    ''' </summary>
    Private Shared Function Rows(table As String, parentColumn As String, parentID As Integer) As Integer
        Return CInt(Exec("SELECT COUNT(*) FROM [" & table & "] WHERE " & parentColumn & " = @id", "@id", parentID))
    End Function

    <Fact>
    Public Sub Upload_WithoutAName_IsRefused()
        Dim listID = NewList(False), folderID = NewList(True)
        Dim passwordID = NewPassword(listID)
        ' Each tuple holds the route, parent ID, table and parent column. Only the route and ID
        ' are used in this loop.
        For Each target In {Tuple.Create("password", passwordID, "PasswordDocuments", "PasswordID"), Tuple.Create("passwordlist", listID, "PasswordListDocuments", "PasswordListID"), Tuple.Create("folder", folderID, "PasswordListDocuments", "PasswordListID")}
            ' No DocumentName at all: no upload action takes the call.
            Dim request As New HttpRequestMessage(HttpMethod.Post, String.Format("{0}api/document/{1}/{2}?DocumentDescription=x", BaseUrl, target.Item1, target.Item2))
            request.Content = New ByteArrayContent(AllBytes)
            request.Headers.Add("APIKey", SystemKey)
            Using client As New HttpClient()
                ' Expects 405 rather than 400: without DocumentName, no upload action matches a
                ' POST on the route.
                Assert.Equal(HttpStatusCode.MethodNotAllowed, client.SendAsync(request).Result.StatusCode)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MissingDocumentsAndParents_AreNotFound()
        ' The test relies on no password, list, folder or document row having this ID.
        Const missing As Integer = 2147480000
        For Each kind In {Tuple.Create("password", "Password Document", "Password record"), Tuple.Create("passwordlist", "Password List Document", "Password List record"), Tuple.Create("folder", "Folder Document", "Folder record")}
            Dim download = Send("GET", String.Format("api/document/{0}/{1}", kind.Item1, missing), headers:=Key)
            Assert.Equal(HttpStatusCode.NotFound, download.StatusCode)
            ' Download messages name the document kind (Item2), while upload messages name the
            ' missing parent record (Item3).
            Assert.Contains(String.Format("A {0} of ID '{1}' was not found in the database.", kind.Item2, missing), Body(download))
            Dim uploaded = Upload(kind.Item1, missing, "nowhere.bin", "x", AllBytes)
            Assert.Equal(HttpStatusCode.NotFound, uploaded.StatusCode)
            Assert.Contains(String.Format("A {0} of ID '{1}' was not found in the database.", kind.Item3, missing), Body(uploaded))
        Next
        ' The folder route serves only documents of folders, not those of ordinary lists.
        Dim listDocument = Created(Upload("passwordlist", NewList(False), "list-only.bin", "x", AllBytes))
        ' The list's document is not served through the folder route, even though folders and
        ' lists share one table.
        Assert.Equal(HttpStatusCode.NotFound, Send("GET", "api/document/folder/" & listDocument, headers:=Key).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/document/passwordlist/" & listDocument, headers:=Key).StatusCode)
        ' The refused uploads to the missing parent left no rows behind.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM [PasswordListDocuments] WHERE PasswordListID = @id", "@id", missing)))
    End Sub

    <Fact>
    Public Sub Upload_UnderTheSameName_ReplacesTheDocument()
        Dim listID = NewList(False)
        Dim passwordID = NewPassword(listID)
        For Each target In {Tuple.Create("password", passwordID, "PasswordDocuments", "PasswordID"), Tuple.Create("passwordlist", listID, "PasswordListDocuments", "PasswordListID")}
            Dim first = Created(Upload(target.Item1, target.Item2, "same.bin", "first", AllBytes))
            ' Two bytes against the first upload's 256, so FileSize shows which upload the row now
            ' holds.
            Dim second = Created(Upload(target.Item1, target.Item2, "same.bin", "second", {CByte(7), CByte(0)}))
            ' A second upload under the same name and parent updates the existing row, so the
            ' DocumentID is unchanged.
            Assert.Equal(first, second)
            ' Single fails if the second upload added a row instead of replacing the first.
            Dim row = Query("SELECT * FROM [" & target.Item3 & "] WHERE " & target.Item4 & " = @id", "@id", target.Item2).Rows.Cast(Of DataRow).Single()
            Assert.Equal("second", row("DocumentDescription"))
            Assert.Equal(2, CInt(row("FileSize")))
            ' The GUID is the parent's HMAC, written on insert.
            Assert.Equal(Passwordstate.Crypto.GenerateHMACHash(target.Item2), row("GUID"))
            ' The download returns the second content, bytes 7 and 0, not the first upload's.
            Assert.Equal({CByte(7), CByte(0)}, Send("GET", String.Format("api/document/{0}/{1}", target.Item1, second), headers:=Key).Content.ReadAsByteArrayAsync().Result)
        Next
    End Sub

    <Fact>
    Public Sub APIKeys_DecideWhoUploadsAndDownloads()
        ' The second list exists so that list-key-2 is a real key that belongs to a different
        ' list.
        Dim listID = NewList(False, "list-key-1"), otherID = NewList(False, "list-key-2")
        Dim passwordID = NewPassword(listID)
        Dim listKey As New Dictionary(Of String, String) From {{"APIKey", "list-key-1"}}
        ' The list's own key and the system-wide key both admit; another list's key, a wrong key or none do not.
        Dim passwordDocument = Created(Upload("password", passwordID, "keyed.bin", "x", AllBytes, listKey))
        Dim listDocument = Created(Upload("passwordlist", listID, "keyed.bin", "x", AllBytes, listKey))
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/document/password/" & passwordDocument, headers:=listKey).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/document/passwordlist/" & listDocument, headers:=Key).StatusCode)
        ' Three refusals: another list's real key, a key no list has, and an empty dictionary that
        ' sends no APIKey header.
        For Each wrong In {New Dictionary(Of String, String) From {{"APIKey", "list-key-2"}}, New Dictionary(Of String, String) From {{"APIKey", "nonsense"}}, New Dictionary(Of String, String)}
            Assert.Equal(HttpStatusCode.Unauthorized, Upload("password", passwordID, "refused.bin", "x", AllBytes, wrong).StatusCode)
            Assert.Equal(HttpStatusCode.Unauthorized, Upload("passwordlist", listID, "refused.bin", "x", AllBytes, wrong).StatusCode)
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/document/password/" & passwordDocument, headers:=wrong).StatusCode)
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/document/passwordlist/" & listDocument, headers:=wrong).StatusCode)
        Next
        ' Exactly one document per parent remains: the keyed upload. None of the refused uploads
        ' stored anything.
        Assert.Equal(1, Rows("PasswordDocuments", "PasswordID", passwordID))
        Assert.Equal(1, Rows("PasswordListDocuments", "PasswordListID", listID))

        ' A key in the query string admits unless PreventAPIKeyQS is set (read again on each call).
        Dim url = "api/document/password/" & passwordDocument & "?APIKey=list-key-1"
        ' Sent with no header, so the key in the query string alone admits the call.
        Assert.Equal(HttpStatusCode.OK, Send("GET", url).StatusCode)
        Try
            ' PreventAPIKeyQS is read on each call, so it takes effect without Restart, unlike
            ' settings read only at start.
            Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = 1")
            Dim refused = Send("GET", url)
            Assert.Equal(HttpStatusCode.Forbidden, refused.StatusCode)
            Assert.Contains("API Keys are not allowed to be used in QueryStrings", Body(refused))
        Finally
            ' Runs even when an assertion fails, so other tests sharing the database can still
            ' pass keys in the query string.
            Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = 0")
            Send("GET", url)
        End Try
    End Sub

    <Fact>
    Public Sub ReasonHeader_GoesIntoTheAudit()
        Dim folderID = NewList(True)
        ' The Reason header travels alongside the system key on both the upload and the download.
        Dim withReason As New Dictionary(Of String, String) From {{"APIKey", SystemKey}, {"Reason", "ticket 42"}}
        Dim documentID = Created(Upload("folder", folderID, "reasoned.bin", "x", AllBytes, withReason))
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/document/folder/" & documentID, headers:=withReason).StatusCode)
        ' Ordering by AuditID puts the upload before the view, matching the expected array.
        Dim audit = Query("SELECT Activity, Description FROM [Auditing] WHERE PasswordListID = @id ORDER BY AuditID", "@id", folderID)
        Assert.Equal({"Document Uploaded", "Document Viewed"}, audit.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Activity"))).ToArray())
        ' The reason header is appended to each audit description, ending with " Reason = ", the
        ' header value and a full stop.
        Assert.All(audit.Rows.Cast(Of DataRow), Sub(r) Assert.EndsWith(" Reason = ticket 42.", CStr(r("Description"))))
    End Sub
End Class
