Imports System.Text
Imports Newtonsoft.Json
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
        Public ID As Integer
        Public Name As String
        Public Key As String
    End Class

    Private Shared Function MakeList(Optional settings As String = "", Optional apiCalls As String = "True:True:True:True:False:False") As TestList
        Api.Init()
        Dim list As New TestList With {.Name = "PW list " & Guid.NewGuid().ToString("N").Substring(0, 8), .Key = Guid.NewGuid().ToString("N")}
        list.ID = CInt(Api.Exec("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath) VALUES (@n, @d, @t); SELECT SCOPE_IDENTITY()",
                                "@n", list.Name, "@d", "made by PasswordsTests", "@t", "\" & list.Name))
        Api.Exec("UPDATE [PasswordLists] SET GUID = @g, AuthorisedAPICalls = @c, APIKey = @k WHERE PasswordListID = @id",
                 "@g", Passwordstate.Crypto.GenerateHMACHash(list.ID & False & 0),
                 "@c", Passwordstate.Crypto.AES_Encrypt(list.ID & "¿" & apiCalls),
                 "@k", Passwordstate.Crypto.AES_Encrypt(list.ID & "¿" & list.Key),
                 "@id", list.ID)
        If settings <> "" Then Api.Exec("UPDATE [PasswordLists] SET " & settings & " WHERE PasswordListID = @id", "@id", list.ID)
        Dim f = "True;False;;;;;;;False"
        Dim g = "False;False;;1;;;;False;False"
        Api.Exec("INSERT INTO [PasswordListColumnSettings] (PasswordListID, UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, " &
                 "GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings) " &
                 "VALUES (@id, @f, @f, @a, @f, @p, @p, @f, @f, @g1, @g, @g, @g, @g, @g, @g, @g, @g, @g)",
                 "@id", list.ID, "@f", f, "@a", "False;False;;;;;;;False", "@p", "True;True;;;;;;;False", "@g1", "True;False;Colour;1;;;;False;False", "@g", g)
        Return list
    End Function

    Private Shared Function Key(list As TestList) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", list.Key}}
    End Function

    Private Shared Function AddPassword(list As TestList, fields As Object) As JObject
        Dim body = JObject.FromObject(fields)
        body("PasswordListID") = list.ID.ToString()
        Dim response = Api.Send("POST", "api/passwords", body.ToString(), Key(list))
        Dim text = Api.Body(response)
        Assert.True(response.StatusCode = Net.HttpStatusCode.Created, text)
        Return JObject.Parse(text)
    End Function

    Private Shared Function StoredPassword(passwordID As Integer) As String
        Dim bytes = DirectCast(Api.Exec("SELECT Password FROM [Passwords] WHERE PasswordID = @id", "@id", passwordID), Byte())
        Return Passwordstate.Crypto.AES_Decrypt(bytes)
    End Function

    <Fact>
    Public Sub AddPassword_StoresEncryptedValueAndHistory()
        Dim list = MakeList()
        Dim first = AddPassword(list, New With {.Title = "Router", .UserName = "admin", .Password = "Blue-Ocean-42", .GenericField1 = "green"})
        Dim second = AddPassword(list, New With {.Title = "Switch", .GeneratePassword = True})
        Dim firstID = CInt(first("PasswordID"))
        Dim secondID = CInt(second("PasswordID"))

        Assert.Equal("Blue-Ocean-42", CStr(first("Password")))
        Assert.Equal("green", CStr(first("GenericField1")))
        Assert.NotEqual("", CStr(second("Password")))
        Assert.Equal(firstID & "¿Blue-Ocean-42", StoredPassword(firstID))
        Assert.Equal(secondID & "¿" & CStr(second("Password")), StoredPassword(secondID))
        Assert.Equal(list.ID, CInt(Api.Exec("SELECT PasswordListID FROM [Passwords] WHERE PasswordID = @id", "@id", firstID)))
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [PasswordHistory] WHERE PasswordID = @id", "@id", secondID)))
        Assert.Equal(1, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Added'", "@id", firstID)))

        ' An empty title is refused.
        Dim refused = Api.Send("POST", "api/passwords", "{""PasswordListID"":""" & list.ID & """,""Password"":""x""}", Key(list))
        Assert.Equal(Net.HttpStatusCode.BadRequest, refused.StatusCode)
        Assert.Contains("Title field is mandatory", Api.Body(refused))
    End Sub

    <Fact>
    Public Sub GetPassword_ReturnsDecryptedValueWithOptions()
        Dim list = MakeList()
        Dim first = CInt(AddPassword(list, New With {.Title = "Mail", .UserName = "ann", .Password = "Sea-Shell-77"})("PasswordID"))
        Dim second = CInt(AddPassword(list, New With {.Title = "Web", .UserName = "bob", .Password = "Red-Kite-19"})("PasswordID"))
        Dim headers = Key(list)
        headers("Reason") = "ticket 4711"

        Dim response = Api.Send("GET", "api/passwords/" & first, Nothing, headers)
        Dim one = JArray.Parse(Api.Body(response))
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("Mail", CStr(one(0)("Title")))
        Assert.Equal("Sea-Shell-77", CStr(one(0)("Password")))
        Assert.Equal("Red-Kite-19", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & second, Nothing, Key(list))))(0)("Password")))
        Assert.Equal("", CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first & "?ExcludePassword=true", Nothing, Key(list))))(0)("Password")))
        Dim sha = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Sea-Shell-77"))).Replace("-", "")
        Assert.Equal(sha, CStr(JArray.Parse(Api.Body(Api.Send("GET", "api/passwords/" & first & "?HashType=SHA256", Nothing, Key(list))))(0)("Password")), ignoreCase:=True)
        Dim audit = CStr(Api.Exec("SELECT Description FROM [Auditing] WHERE PasswordID = @id AND Activity = 'Password Retrieved' ORDER BY AuditID", "@id", first))
        Assert.Contains("Reason = ticket 4711.", audit)

        ' A password that does not exist is refused.
        Dim missing = Api.Send("GET", "api/passwords/999999", Nothing, Key(list))
        Assert.Equal(Net.HttpStatusCode.NotFound, missing.StatusCode)
    End Sub

End Class
