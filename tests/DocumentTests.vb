Imports System.Net

''' <summary>
''' Documents: upload (POST api/document/{password|passwordlist|folder}/{id}, the raw body is the file,
''' DocumentName and DocumentDescription in the query string) and download (GET the same routes with
''' the DocumentID) of the DocumentController, with the rules those calls rest on.
''' </summary>
Public Class DocumentTests
    Private Shared ReadOnly AllBytes As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
    Private Shared ReadOnly Key As New Dictionary(Of String, String) From {{"APIKey", SystemKey}}

    Private Shared Function Unique(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A password list (or folder) written through the stand-in, with its own API key when one is given.</summary>
    Private Shared Function NewList(folder As Boolean, Optional listKey As String = Nothing) As Integer
        Init()
        Dim id = CInt(Exec("INSERT INTO [PasswordLists] (PasswordList, Folder) VALUES (@n, @f); SELECT SCOPE_IDENTITY()", "@n", Unique(If(folder, "Docs folder", "Docs list")), "@f", folder))
        If listKey IsNot Nothing Then Exec("UPDATE [PasswordLists] SET APIKey = @k WHERE PasswordListID = @id", "@k", Passwordstate.Crypto.AES_Encrypt(id & "¿" & listKey), "@id", id)
        Return id
    End Function

    Private Shared Function NewPassword(listID As Integer) As Integer
        Return CInt(Exec("INSERT INTO [Passwords] (PasswordListID, Title) VALUES (@l, @t); SELECT SCOPE_IDENTITY()", "@l", listID, "@t", Unique("Docs password")))
    End Function

    Private Shared Function Upload(route As String, id As Integer, name As String, description As String, content As Byte(), Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Init()
        Using client As New HttpClient() With {.BaseAddress = New Uri(BaseUrl)}
            Dim request As New HttpRequestMessage(HttpMethod.Post, String.Format("api/document/{0}/{1}?DocumentName={2}&DocumentDescription={3}", route, id, Uri.EscapeDataString(name), Uri.EscapeDataString(description)))
            request.Content = New ByteArrayContent(content)
            request.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
            For Each h In If(headers, Key)
                request.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
            Return client.SendAsync(request).Result
        End Using
    End Function

    Private Shared Function Created(response As HttpResponseMessage) As Integer
        Assert.Equal(HttpStatusCode.Created, response.StatusCode)
        Dim properties = Newtonsoft.Json.Linq.JObject.Parse(Body(response))
        Return CInt(properties("DocumentID"))
    End Function

    ''' <summary>Uploads two documents to one parent, checks the stored rows and downloads both again.</summary>
    Private Shared Sub RoundTrip(route As String, parentID As Integer, table As String, parentColumn As String)
        Dim documents = {Tuple.Create(Unique("all-bytes") & ".bin", AllBytes), Tuple.Create(Unique("reversed") & ".dat", AllBytes.Reverse().Concat(AllBytes).ToArray())}
        For Each d In documents
            Dim response = Upload(route, parentID, d.Item1, "about " & d.Item1, d.Item2)
            Dim documentID = Created(response)
            Assert.Contains("""DocumentName"":""" & d.Item1 & """", Body(response))

            Dim row = Query("SELECT * FROM [" & table & "] WHERE DocumentID = @id", "@id", documentID).Rows(0)
            Assert.Equal(parentID, CInt(row(parentColumn)))
            Assert.Equal(d.Item1, row("DocumentName"))
            Assert.Equal("about " & d.Item1, row("DocumentDescription"))
            Assert.Equal(d.Item2.Length, CInt(row("FileSize")))
            Assert.Equal("Web API", row("ModifiedBy"))
            Assert.Equal(d.Item2, Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(row("DocumentContent"))))

            Dim download = Send("GET", String.Format("api/document/{0}/{1}", route, documentID), headers:=Key)
            Assert.Equal(HttpStatusCode.OK, download.StatusCode)
            Assert.Equal(d.Item2, download.Content.ReadAsByteArrayAsync().Result)
            Assert.Equal(d.Item1, download.Content.Headers.ContentDisposition.FileName)
        Next
    End Sub

    <Fact>
    Public Sub PasswordDocuments_GoUpAndComeBack()
        Dim listID = NewList(False)
        Dim passwordID = NewPassword(listID)
        RoundTrip("password", passwordID, "PasswordDocuments", "PasswordID")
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
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordListID = @l AND Activity = 'Document Uploaded' AND Description LIKE '%to the Folder%'", "@l", folderID)))
    End Sub
End Class
