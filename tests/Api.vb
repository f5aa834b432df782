Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text

<Assembly: Api.JoinKeys>

''' <summary>
''' Reaches the program that tests/run.sh started: HTTP calls to its API, and SQL through the SQL
''' Server stand-in on the program's own connection string. Init joins the encryption keys as the
''' program does at start and gives SystemSettings a system-wide API key; JoinKeys calls it before
''' each test, and a constructor, which runs before that, calls it itself.
''' </summary>
Public Module Api
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("PASSWORDSTATE_URL"), "http://127.0.0.1:8080/")
    Public Const SystemKey As String = "systemwidekey123"
    Private ReadOnly Client As New HttpClient() With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(5)}
    Private Ready As Boolean

    Public Sub Init()
        If Ready Then Return
        ' The program joins its keys from Web.config's and SystemSettings' shares at start
        ' (Crypto.JoinSplitSecrets, which needs a hosted web configuration); the tests join the same shares.
        Dim shares = Query("SELECT Secret3, Secret4 FROM [SystemSettings]").Rows(0)
        Dim appSettings = ConfigurationManager.AppSettings
        SystemSettings.EncryptionKey = Passwordstate.Crypto.ToHexBytes(Moserware.Security.Cryptography.SecretCombiner.Combine(appSettings("Secret1") & vbCrLf & shares("Secret3")).RecoveredTextString)
        SystemSettings.HMACKey = Passwordstate.Crypto.ToHexBytes(Moserware.Security.Cryptography.SecretCombiner.Combine(appSettings("Secret2") & vbCrLf & shares("Secret4")).RecoveredTextString)
        Exec("UPDATE [SystemSettings] SET APIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt("GodMode¿" & SystemKey))
        Ready = True
    End Sub

    ''' <summary>Joins the keys before each test, so that a test's helpers may use them whatever order xunit picks.</summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public Class JoinKeysAttribute
        Inherits Xunit.Sdk.BeforeAfterTestAttribute

        Public Overrides Sub Before(methodUnderTest As Reflection.MethodInfo)
            Init()
        End Sub
    End Class

    Public Function Send(method As String, url As String, Optional json As String = Nothing, Optional headers As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(New HttpMethod(method), url)
        If json IsNot Nothing Then request.Content = New StringContent(json, Encoding.UTF8, "application/json")
        If headers IsNot Nothing Then
            For Each h In headers
                request.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
        End If
        Return Client.SendAsync(request).Result
    End Function

    ''' <summary>
    ''' Settings that the program reads only at start (Common.QuerySystemSettings) take effect when it
    ''' starts again: the test stops the web server's process, which start.sh starts again, and waits
    ''' until the new one answers.
    ''' </summary>
    Public Sub Restart()
        Dim pidFile = IO.Path.Combine(Environment.GetEnvironmentVariable("DATA_DIR"), "fastcgi.pid")
        Dim pid = IO.File.ReadAllText(pidFile).Trim()
        Try
            Process.GetProcessById(CInt(pid)).Kill()
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
            ' It had stopped already; start.sh starts it again all the same.
        End Try
        For attempt = 1 To 120
            Threading.Thread.Sleep(1000)
            If IO.File.ReadAllText(pidFile).Trim() = pid Then Continue For
            Try
                If Client.GetAsync("").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
        Next
    End Sub

    Public Function KeyHeader(key As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"APIKey", key}}
    End Function

    ''' <summary>A name no other test uses, for data that tests share one database with.</summary>
    Public Function Unique(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Public Function Body(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Public Function Connect() As SqlConnection
        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        connection.Open()
        Return connection
    End Function

    ''' <summary>Runs SQL with name/value parameter pairs and returns the first column of the first row.</summary>
    Public Function Exec(sql As String, ParamArray nameValues() As Object) As Object
        Using connection = Connect(), command As New SqlCommand(sql, connection)
            For i = 0 To nameValues.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function Query(sql As String, ParamArray nameValues() As Object) As DataTable
        Using connection = Connect(), command As New SqlCommand(sql, connection)
            For i = 0 To nameValues.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
            Next
            Dim table As New DataTable()
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function
End Module
