Imports System.Data.SQLite
Imports System.IO
Imports System.Net

''' <summary>
''' The request gate that every API call passes, through HTTP: for each rule a call it refuses and
''' one it lets through to the job (GET api/PasswordLists on a list the test makes). The settings
''' the gate reads are re-read from SystemSettings by CheckMaintenanceMode in each call's action, after
''' the anonymous-API check and the two filters have run on the values before; Refresh makes that
''' read happen first (GeneratePasswordWebTier runs it before any other check), over https so that
''' ForceSSL cannot stop it.
''' </summary>
Public Class GateTests
    ''' <summary>
    ''' The HTTPS base address comes from the environment, with a local default on port 18080.
    ''' </summary>
    Private Shared ReadOnly HttpsUrl As String = If(Environment.GetEnvironmentVariable("PASSWORDSTATE_HTTPS_URL"), "https://127.0.0.1:18080/")
    ''' <summary>
    ''' One client is shared by the whole class. Its callback accepts every server certificate, so
    ''' the local https endpoint answers whatever certificate it presents.
    ''' </summary>
    Private Shared ReadOnly Https As New HttpClient(New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = Function(a, b, c, d) True}) With {.BaseAddress = New Uri(HttpsUrl)}

    Private Shared Function KeyHeader(Optional extra As String = Nothing, Optional value As String = Nothing) As Dictionary(Of String, String)
        Dim headers As New Dictionary(Of String, String) From {{"APIKey", Api.SystemKey}}
        If extra IsNot Nothing Then headers(extra) = value
        Return headers
    End Function

    ''' <summary>
    ''' Sends over the https client rather than Api.Send. Headers are added without validation, so a
    ''' comma-joined X-Forwarded-For is sent as written. The call blocks on Result.
    ''' </summary>
    Private Shared Function HttpsGet(url As String, Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        If headers IsNot Nothing Then
            For Each h In headers
                request.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
        End If
        Return Https.SendAsync(request).Result
    End Function

    Private Shared Sub Refresh()
        ' The reply is thrown away; only the settings reload that this call triggers matters. It
        ' sends no key.
        HttpsGet("api/GeneratePasswordWebTier?PasswordGeneratorID=1")
    End Sub

    Private Shared Sub SetSetting(column As String, value As Object)
        ' The column name is pasted into the SQL, so only the fixed column names used here go
        ' through it. The update has no WHERE and so sets every row; Refresh follows so the next
        ' call sees the new value.
        Api.Exec("UPDATE [SystemSettings] SET " & column & " = @v", "@v", value)
        Refresh()
    End Sub

    Private Shared Function MakeList() As String
        ' A GUID in "N" form gives 32 hex digits with no dashes, so each list name is unique and
        ' can be searched for in replies.
        Dim name As String = "Gate " & Guid.NewGuid().ToString("N")
        Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description) VALUES (@n, 'gate test')", "@n", name)
        Return name
    End Function

    Private Shared Function AuditCount(descriptionLike As String, Optional ipAddress As String = Nothing) As Integer
        ' When ipAddress is Nothing, @ip is null and the IP filter drops out. The audit table is
        ' shared, so the tests compare counts before and after a call rather than absolute values.
        Return CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description LIKE @d AND (@ip IS NULL OR IPAddress = @ip)", "@d", descriptionLike, "@ip", ipAddress))
    End Function

    <Fact>
    Public Sub ApiKeyInHeaderOrQueryString_LetsTheCallThrough()
        Dim name = MakeList()
        Dim viaHeader = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
        Assert.Equal(HttpStatusCode.OK, viaHeader.StatusCode)
        Assert.Contains(name, Api.Body(viaHeader))
        Dim viaQuery = Api.Send("GET", "api/passwordlists?APIKey=" & Api.SystemKey)
        Assert.Equal(HttpStatusCode.OK, viaQuery.StatusCode)
        Assert.Contains(name, Api.Body(viaQuery))
        ' Exactly one row still carries the name, so the two keyed GETs did not change the list.
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordLists] WHERE PasswordList = @n", "@n", name)))
    End Sub

    <Fact>
    Public Sub ApiKey_WrongMissingOrInQueryStringWhenPrevented_IsRefused()
        Dim name = MakeList()
        Dim denied = "%validate the API Key as specified in the 'System Settings'%"
        Dim before = AuditCount(denied)
        ' A wrong header key gives 401, leaks no list names, and adds exactly one failed-call
        ' audit row.
        Dim wrong = Api.Send("GET", "api/passwordlists", headers:=New Dictionary(Of String, String) From {{"APIKey", "not-the-key"}})
        Assert.Equal(HttpStatusCode.Unauthorized, wrong.StatusCode)
        Assert.DoesNotContain(name, Api.Body(wrong))
        Assert.Equal(before + 1, AuditCount(denied))
        ' A call with no key at all is refused the same way.
        Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/passwordlists").StatusCode)

        ' The Finally restores the setting even when an assertion fails, so the tests that follow
        ' run on the defaults.
        Try
            SetSetting("PreventAPIKeyQS", True)
            Dim viaQuery = Api.Send("GET", "api/passwordlists?APIKey=" & Api.SystemKey)
            ' With PreventAPIKeyQS set, the correct key in the query string is refused with 403,
            ' not 401, while the same key in the header still works.
            Assert.Equal(HttpStatusCode.Forbidden, viaQuery.StatusCode)
            Assert.Contains("API Keys are not allowed to be used in QueryStrings", Api.Body(viaQuery))
            Dim viaHeader = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
            Assert.Equal(HttpStatusCode.OK, viaHeader.StatusCode)
            Assert.Contains(name, Api.Body(viaHeader))
        Finally
            SetSetting("PreventAPIKeyQS", False)
        End Try
    End Sub

    <Fact>
    Public Sub AnonymousApiSwitch_Off_RefusesEveryCall()
        Dim name = MakeList()
        Dim refused = "%Making calls to the Anonymous API is not allowed%"
        Dim before = AuditCount(refused)
        Try
            ' With AnonAPIAllowed off, even a correctly keyed call gets 403 and adds one audit
            ' row.
            SetSetting("AnonAPIAllowed", False)
            Dim off = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
            Assert.Equal(HttpStatusCode.Forbidden, off.StatusCode)
            Assert.Contains("Making calls to the Anonymous API is not allowed", Api.Body(off))
            Assert.Equal(before + 1, AuditCount(refused))
        Finally
            SetSetting("AnonAPIAllowed", True)
        End Try
        Dim onAgain = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
        Assert.Equal(HttpStatusCode.OK, onAgain.StatusCode)
        Assert.Contains(name, Api.Body(onAgain))
    End Sub

    <Fact>
    Public Sub MaintenanceMode_RefusesCallsUntilCleared()
        Dim name = MakeList()
        Try
            ' No Refresh here: the maintenance check reads the column during the call itself, and
            ' any non-null user ID turns the mode on.
            Api.Exec("UPDATE [SystemSettings] SET MaintenanceModeUserID = 'gate\admin'")
            Dim during = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
            Assert.Equal(HttpStatusCode.Forbidden, during.StatusCode)
            ' The refusal body is compared whole, letter case included.
            Assert.Equal("{""error"":""Passwordstate Is currently in Maintenance Mode, preventing access to the API.""}", Api.Body(during))
        Finally
            Api.Exec("UPDATE [SystemSettings] SET MaintenanceModeUserID = NULL")
        End Try
        Dim after = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
        Assert.Equal(HttpStatusCode.OK, after.StatusCode)
        Assert.Contains(name, Api.Body(after))
    End Sub

    <Fact>
    Public Sub AllowedIPRanges_JudgeTheForwardedAddressOfATrustedProxy()
        ' nginx reaches the program from 127.0.0.1, which the ranges always admit and the trusted
        ' proxies always include; X-Forwarded-For names the client.
        Dim name = MakeList()
        Dim refused = "%The IP address of this client is not allowed to access the API.%"
        Try
            ' The ranges are stored encrypted, so the plain pattern goes through AES_Encrypt
            ' before it is written.
            SetSetting("APIAllowedIPRanges", Passwordstate.Crypto.AES_Encrypt("192.0.2.*"))
            ' With no trusted proxies the header is ignored and the caller is 127.0.0.1.
            Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/passwordlists", headers:=KeyHeader("X-Forwarded-For", "203.0.113.9")).StatusCode)

            ' The trusted proxy is set to an unrelated address; from here on the forwarded header
            ' is honoured, and is judged instead of 127.0.0.1.
            SetSetting("XForwardedAddresses", Passwordstate.Crypto.AES_Encrypt("198.51.100.1"))
            Dim before = AuditCount(refused, "203.0.113.9")
            Dim outside = Api.Send("GET", "api/passwordlists", headers:=KeyHeader("X-Forwarded-For", "203.0.113.9, 192.0.2.1"))
            Assert.Equal(HttpStatusCode.Forbidden, outside.StatusCode)
            Assert.Equal("[{""errors"":[{""message"":""Forbidden""},{""phrase"":""The IP address of this client is not allowed to access the API.""}]}]", Api.Body(outside))
            Assert.Equal(before + 1, AuditCount(refused, "203.0.113.9"))

            ' A single forwarded address inside the range lets the call through.
            Dim inside = Api.Send("GET", "api/passwordlists", headers:=KeyHeader("X-Forwarded-For", "192.0.2.77"))
            Assert.Equal(HttpStatusCode.OK, inside.StatusCode)
            Assert.Contains(name, Api.Body(inside))
        Finally
            ' Cleared without Refresh, because the SetSetting call that follows refreshes once for
            ' both columns.
            Api.Exec("UPDATE [SystemSettings] SET XForwardedAddresses = NULL")
            SetSetting("APIAllowedIPRanges", Nothing)
        End Try
        ' With both settings cleared, the same outside forwarded address is admitted again.
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/passwordlists", headers:=KeyHeader("X-Forwarded-For", "203.0.113.9")).StatusCode)
    End Sub

    <Fact>
    Public Sub Https_SendsHsts_AndForceSSLRefusesHttp()
        Dim name = MakeList()
        Dim secure = HttpsGet("api/passwordlists", KeyHeader())
        Assert.Equal(HttpStatusCode.OK, secure.StatusCode)
        ' Over https the reply carries HSTS with a max-age of 31536000 seconds, which is 365 days
        ' of 86400 seconds each.
        Assert.Equal("max-age=31536000", secure.Headers.GetValues("Strict-Transport-Security").Single())
        Dim plain = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
        Assert.Equal(HttpStatusCode.OK, plain.StatusCode)
        ' Plain http gets the same 200 reply, but without the HSTS header.
        Assert.False(plain.Headers.Contains("Strict-Transport-Security"))

        Try
            SetSetting("ForceSSL", True)
            Dim refused = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
            ' With ForceSSL set, plain http gets 403 and a bare "HTTPS Required" body rather than
            ' JSON.
            Assert.Equal(HttpStatusCode.Forbidden, refused.StatusCode)
            Assert.Equal("HTTPS Required", Api.Body(refused))
            Dim allowed = HttpsGet("api/passwordlists", KeyHeader())
            Assert.Equal(HttpStatusCode.OK, allowed.StatusCode)
            Assert.Contains(name, allowed.Content.ReadAsStringAsync().Result)
        Finally
            SetSetting("ForceSSL", False)
        End Try
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/passwordlists", headers:=KeyHeader()).StatusCode)
    End Sub

    <Fact>
    Public Sub ErrorHandler_RewritesErrorBodiesAndAuditsThem()
        ' A unique controller name lets the audit query below find exactly one row with LIKE and
        ' Single.
        Dim controller = "gatenosuch" & Guid.NewGuid().ToString("N")
        ' Sent with no key, the call still gets 404 for the unknown route rather than 401.
        Dim missing = Api.Send("GET", "api/" & controller)
        Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode)
        ' The handler rewrites the error into the array form, and the phrase joins both framework
        ' messages, the full request URI included.
        Assert.Equal("[{""errors"":[{""message"":""Not Found""},{""phrase"":""No HTTP resource was found that matches the request URI '" & Api.BaseUrl & "api/" & controller & "'., No type was found that matches the controller named '" & controller & "'.""}]}]", Api.Body(missing))
        Dim row = Api.Query("SELECT UserID, FirstName, Surname, Platform, IPAddress FROM [Auditing] WHERE Description LIKE @d", "@d", "Failed API Call: No HTTP resource%" & controller & "%").Rows.Cast(Of DataRow).Single()
        ' The five columns are read in query order. A failed API call is audited under these fixed
        ' user fields, with platform 2 and the loopback address.
        Assert.Equal({"WebAPI", "Web API", "Account", "2", "127.0.0.1"}, row.ItemArray.Select(Function(v) v.ToString()).ToArray())

        ' A call that does not fail passes the handler unchanged.
        Dim name = MakeList()
        Dim ok = Api.Send("GET", "api/passwordlists", headers:=KeyHeader())
        Assert.Equal(HttpStatusCode.OK, ok.StatusCode)
        ' A successful reply passes through unchanged: a plain JSON array of lists.
        Assert.StartsWith("[{""PasswordListID"":", Api.Body(ok))
        Assert.Contains(name, Api.Body(ok))
    End Sub

    <Fact>
    Public Sub FormatQueryString_ChoosesJsonOrXml()
        Dim name = MakeList()
        ' format=xml switches the reply to text/xml, with the list name as an element.
        Dim xml = Api.Send("GET", "api/passwordlists?format=xml", headers:=KeyHeader())
        Assert.Equal("text/xml", xml.Content.Headers.ContentType.MediaType)
        Assert.Contains("<PasswordList>" & name & "</PasswordList>", Api.Body(xml))
        Dim json = Api.Send("GET", "api/passwordlists?format=json", headers:=KeyHeader())
        Assert.Equal("application/json", json.Content.Headers.ContentType.MediaType)
        Assert.Contains("""PasswordList"":""" & name & """", Api.Body(json))
        ' The XML media types are cleared, so an Accept header alone still gets JSON.
        Dim accept = Api.Send("GET", "api/passwordlists", headers:=KeyHeader("Accept", "application/xml"))
        Assert.Equal("application/json", accept.Content.Headers.ContentType.MediaType)
    End Sub

    <Fact>
    Public Sub PassiveNode_SendsAuditRowsToTheSQLiteStore()
        ' PassiveNode is read at start only, so the test switches it in Web.config and starts the
        ' program again, then switches it back.
        Dim webRoot = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src"))
        Dim webConfig = Path.Combine(webRoot, "Web.config")
        Dim store = Path.Combine(webRoot, "App_Data", "HighAvailability.db")
        Dim original = File.ReadAllText(webConfig)
        Dim controller As String = Nothing
        Try
            ' The replace matches only this exact element text for PassiveNode.
            File.WriteAllText(webConfig, original.Replace("<add key=""PassiveNode"" value=""False"" />", "<add key=""PassiveNode"" value=""True"" />"))
            Api.Restart()
            ' Polls up to 120 times, one second apart (about two minutes), while the restarted
            ' program comes up. Each try uses a fresh controller name, so an earlier attempt
            ' cannot be counted by mistake.
            For attempt = 1 To 120
                controller = "gatepassive" & Guid.NewGuid().ToString("N")
                Api.Send("GET", "api/" & controller)
                If StoreCount(store, controller) = 1 Then Exit For
                Threading.Thread.Sleep(1000)
            Next
            Assert.Equal(1, StoreCount(store, controller))
            ' In passive mode the failed call lands in the SQLite store and writes nothing to the
            ' main audit table.
            Assert.Equal(0, AuditCount("%" & controller & "%"))
        Finally
            ' Web.config is put back and the program restarted even on failure, so later tests run
            ' in active mode.
            File.WriteAllText(webConfig, original)
            Api.Restart()
        End Try
        ' After switching back, the same polling shows rows going to the main audit table again,
        ' and none to the SQLite store.
        For attempt = 1 To 120
            controller = "gateactive" & Guid.NewGuid().ToString("N")
            Api.Send("GET", "api/" & controller)
            If AuditCount("%" & controller & "%") = 1 Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.Equal(1, AuditCount("%" & controller & "%"))
        Assert.Equal(0, StoreCount(store, controller))
    End Sub

    Private Shared Function StoreCount(store As String, marker As String) As Integer
        ' The store file is opened anew for each count, so every poll sees the latest rows.
        Using connection As New SQLiteConnection("data source=" & store)
            connection.Open()
            ' The filters match the row a failed call writes: the fixed activity, the loopback
            ' address and the unique controller name.
            Using command As New SQLiteCommand("SELECT COUNT(*) FROM Auditing WHERE Activity = 'Failed API Call' AND IPAddress = '127.0.0.1' AND Description LIKE @d", connection)
                command.Parameters.AddWithValue("@d", "%" & marker & "%")
                Return CInt(command.ExecuteScalar())
            End Using
        End Using
    End Function
End Class
