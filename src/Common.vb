' Shared helpers for the Web API controllers: they load the system settings row from SQL Server
' into the shared SystemSettings fields, block API calls during maintenance mode, turn messages
' into thrown HTTP responses, and write audit records. QuerySystemSettings reads the FIPS flag on
' its own first, so the matching secret-joining routine runs before any encrypted column is passed
' to AES_Decrypt. CheckMaintenanceMode reloads most of the same settings, throws a 403 response
' when a maintenance user is set, and then records the result of the IP address check for the
' caller. Both ShowHttpResponseMessage overloads always end by throwing HttpResponseException, so
' code after a call to them never runs; the three-argument form can first write an audit row
' through AddAuditing. AddAuditing writes to the SQL Server Auditing table, or to a local SQLite
' database on a passive node, while AddAuditingGlobalException writes only when the node is not
' passive.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Data.SQLite
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.IO.Compression
Imports Moserware.SecretSplitter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Security.Cryptography

Partial Public Class Common
    Inherits ApiController

    ''' <summary>
    ''' Chooses where audit rows go: False sends AddAuditing rows to SQL Server, True sends them to
    ''' the local SQLite HighAvailability.db and makes AddAuditingGlobalException write nothing.
    ''' Being Shared, one value holds for every request in the process.
    ''' </summary>
    Public Shared PassiveNode As Boolean = False

    ''' <summary>
    ''' Builds an error payload from a fixed phrase for the status plus the caller's message,
    ''' optionally audits it first, and throws. Example: NotFound with message "x" gives
    ''' [{"errors":[{"message":"Not Found"},{"phrase":"x"}]}], which is used as both the body and
    ''' the reason phrase.
    ''' </summary>
    Public Shared Sub ShowHttpResponseMessage(ByVal HttpStatus As HttpStatusCode, ByVal ResponseMessage As String, ByVal AddAuditing As Boolean)
        Dim Response As String = ""

        If AddAuditing = True Then
            ' The audit row carries fixed identity values (user WebAPI, name "Web API" "Account"),
            ' no password list, password or host, and platform 2; AddAuditing cuts the description
            ' to 1000 characters.
            Common.AddAuditing("Failed API Call", "Failed API Call: " & ResponseMessage, 0, 0, 2, "", "WebAPI", "Web API", "Account")
        End If

        Select Case HttpStatus
            Case HttpStatusCode.OK
                Response = "Success"
            Case HttpStatusCode.BadRequest
                Response = "Invalid Request"
            Case HttpStatusCode.Unauthorized
                Response = "No Authorization"
            Case HttpStatusCode.Forbidden
                Response = "Forbidden"
            Case HttpStatusCode.NotFound
                Response = "Not Found"
            Case HttpStatusCode.InternalServerError
                Response = "Server Error"
            Case Else
                ' Any other status uses its enum name, e.g. HttpStatusCode.Conflict gives
                ' "Conflict".
                Response = HttpStatus.ToString
        End Select

        Dim str As String = "[{""errors"":[{""message"":""" & Response & """},{""phrase"":""" & ResponseMessage & """}]}]"

        ' Web API turns an HttpResponseException into this exact response instead of a generic
        ' server error, and the throw also unwinds whatever the caller was doing.
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatus) With {.Content = New StringContent(str), .ReasonPhrase = str})
    End Sub

    ''' <summary>
    ''' Shorter form with no auditing and a flat body, e.g. message "msg" gives {"error":"msg"};
    ''' like the other overload it always throws.
    ''' </summary>
    Public Shared Sub ShowHttpResponseMessage(ByVal HttpStatus As HttpStatusCode, ByVal ResponseMessage As String)
        Dim str As String = "{""error"":""" & ResponseMessage & """}"
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatus) With {.Content = New StringContent(str), .ReasonPhrase = str})
    End Sub

    ''' <summary>
    ''' Loads every setting the API uses into the shared SystemSettings fields. The FIPS flag is
    ''' read first because it picks which secret-joining routine runs, and that routine runs before
    ''' any AES_Decrypt call in this method.
    ''' </summary>
    Public Shared Sub QuerySystemSettings()
        Dim strSQL As String = ""

        QueryFIPSMode()

        If SystemSettings.FIPSMode = True Then
            Passwordstate.Crypto.JoinSplitSecrets_FIPS()
        Else
            Passwordstate.Crypto.JoinSplitSecrets()
        End If

        ' Each query uses its own connection built from the configured connection string, disposed
        ' when the Using block ends.
        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            strSQL = "SELECT MailServer, Version, BuildNo, CultureInfo, BadPasswordStrengthIndicator, UseRegExMatchingBadPasswords, ValidateADPasswordsInSync, PasswordGenComplianceRetries, BrowserBuildNo, MB_DomainName, MB_UserName, MB_Password, ProxyUserName, ProxyPassword, DelayPasswordResetTasks, SyncLinkedPasswordDeleteStatus, PasswordGeneratorAPIKey, ForceSSL, "
            strSQL = strSQL & "HostsAPIKey, BaseColor, MobileAccessPermissionsDefault, FIPSMode, PreventAPIKeyQS, AttemptBrowserFormFill, AllowPreventAuditing, ProxyServer, MailServerPort, MailTLS, MB_SendViaMB, MB_SMTPAddress, SiteURL, VirtualMachineType, AgentBuildNo, DelayPasswordResetTasks, AnonAPIAllowed, WinAPIAllowed, XForwardedAddresses, SelfDestructAPIKey, "
            strSQL = strSQL & "AllowSelfDestructViaAPI, SelfDestructURL, AllowSelfDestructViaAPI, SecurityGroupsAPIKey, AgentUpgradeBuildNo FROM [SystemSettings]"

            Dim Command As New SqlCommand(strSQL, Connection)
            Dim Reader As SqlDataReader = Command.ExecuteReader()

            ' The loop copies every row in turn, so with several rows the last one wins; with no
            ' rows the shared fields keep whatever they held before.
            If Reader.HasRows = True Then
                Do While Reader.Read()
                    SystemSettings.MailServer = Reader("MailServer").ToString
                    SystemSettings.Version = Reader("Version").ToString
                    SystemSettings.BuildNo = Reader("BuildNo").ToString
                    SystemSettings.CultureInfo = Reader("CultureInfo").ToString
                    ' CType on a raw column value throws InvalidCastException when the column is
                    ' NULL, while the ToString reads turn NULL into an empty string.
                    SystemSettings.BadPasswordStrengthIndicator = CType(Reader.Item("BadPasswordStrengthIndicator"), Int16)
                    SystemSettings.UseRegExMatchingBadPasswords = CType(Reader.Item("UseRegExMatchingBadPasswords"), Boolean)
                    SystemSettings.ValidateADPasswordsInSync = CType(Reader("ValidateADPasswordsInSync"), Boolean)
                    SystemSettings.PasswordGenComplianceRetries = CType(Reader("PasswordGenComplianceRetries"), Int16)
                    SystemSettings.BrowserBuildNo = Reader("BrowserBuildNo").ToString
                    SystemSettings.MB_DomainName = Reader("MB_DomainName").ToString
                    SystemSettings.MB_UserName = Reader("MB_UserName").ToString
                    ' Encrypted columns are read as raw values, passed through CheckNullByte and
                    ' then decrypted, so the shared fields hold plain text.
                    SystemSettings.MB_Password = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("MB_Password")))
                    SystemSettings.ProxyServer = Reader("ProxyServer").ToString
                    SystemSettings.ProxyUserName = Reader("ProxyUserName").ToString
                    SystemSettings.ProxyPassword = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("ProxyPassword")))
                    SystemSettings.DelayPasswordResetTasks = CType(Reader.Item("DelayPasswordResetTasks"), Int16)
                    SystemSettings.SyncLinkedPasswordDeleteStatus = CType(Reader("SyncLinkedPasswordDeleteStatus"), Boolean)
                    SystemSettings.PasswordGeneratorAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("PasswordGeneratorAPIKey")))
                    SystemSettings.HostsAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("HostsAPIKey")))
                    SystemSettings.BaseColor = Reader("BaseColor").ToString
                    SystemSettings.MobileAccessPermissionsDefault = Reader("MobileAccessPermissionsDefault").ToString
                    ' The same row's flag is written again here, replacing the value QueryFIPSMode
                    ' set a moment ago.
                    SystemSettings.FIPSMode = CType(Reader.Item("FIPSMode"), Boolean)
                    SystemSettings.PreventAPIKeyQS = CType(Reader.Item("PreventAPIKeyQS"), Boolean)
                    SystemSettings.AttemptBrowserFormFill = CType(Reader("AttemptBrowserFormFill"), Boolean)
                    SystemSettings.AllowPreventAuditing = CType(Reader("AllowPreventAuditing"), Boolean)
                    SystemSettings.MailServerPort = CType(Reader.Item("MailServerPort"), Int32)
                    SystemSettings.MailTLS = CType(Reader.Item("MailTLS"), Boolean)
                    SystemSettings.MB_SendViaMB = CType(Reader.Item("MB_SendViaMB"), Boolean)
                    SystemSettings.MB_SMTPAddress = CType(Reader.Item("MB_SMTPAddress"), String)
                    SystemSettings.SiteURL = Reader("SiteURL").ToString
                    SystemSettings.VirtualMachineType = Reader("VirtualMachineType").ToString
                    SystemSettings.AgentBuildNo = Reader("AgentBuildNo").ToString
                    SystemSettings.DelayPasswordResetTasks = CType(Reader.Item("DelayPasswordResetTasks").ToString, Int16)
                    SystemSettings.AnonAPIAllowed = CType(Reader("AnonAPIAllowed"), Boolean)
                    SystemSettings.WinAPIAllowed = CType(Reader("WinAPIAllowed"), Boolean)
                    SystemSettings.ForceSSL = CType(Reader("ForceSSL"), Boolean)
                    SystemSettings.XForwardedAddresses = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("XForwardedAddresses")))
                    SystemSettings.SelfDestructAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("SelfDestructAPIKey")))
                    SystemSettings.AgentUpgradeBuildNo = Reader("AgentUpgradeBuildNo").ToString

                    ' An empty or NULL SelfDestructURL falls back to SiteURL and marks the
                    ' site as embedded. Either URL is stored HTML-encoded, e.g. "a&b" becomes
                    ' "a&amp;b".
                    If Reader("SelfDestructURL").ToString = "" Then
                        SystemSettings.SelfDestructURL = System.Web.HttpUtility.HtmlEncode(Reader("SiteURL").ToString)
                        SystemSettings.SelfDestructSiteEmbedded = "True"
                    Else
                        SystemSettings.SelfDestructURL = System.Web.HttpUtility.HtmlEncode(Reader("SelfDestructURL").ToString)
                        SystemSettings.SelfDestructSiteEmbedded = "False"
                    End If
                    ' Kept as the column's text rather than a Boolean, e.g. a bit column yields
                    ' "True" or "False".
                    SystemSettings.AllowSelfDestructViaAPI = Reader("AllowSelfDestructViaAPI").ToString
                    SystemSettings.SecurityGroupsAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("SecurityGroupsAPIKey")))
                Loop
            End If
            Reader.Dispose()
        End Using

        ' A second connection reads the portal API key from PR_SystemSettings; as above, the last
        ' row wins and an empty table leaves PortalAPIKey unchanged.
        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            strSQL = "SELECT APIKey FROM [PR_SystemSettings]"

            Dim Command As New SqlCommand(strSQL, Connection)
            Dim Reader As SqlDataReader = Command.ExecuteReader()

            If Reader.HasRows = True Then
                Do While Reader.Read()
                    SystemSettings.PortalAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("APIKey")))
                Loop
            End If
            Reader.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Reads only the FIPS flag so QuerySystemSettings can pick the secret-joining routine before
    ''' loading the rest. A NULL value throws on the Boolean conversion, and an empty table leaves
    ''' the flag as it was.
    ''' </summary>
    Public Shared Sub QueryFIPSMode()
        Dim strSQL As String = ""

        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            strSQL = "SELECT FIPSMode FROM [SystemSettings]"

            Dim Command As New SqlCommand(strSQL, Connection)
            Dim Reader As SqlDataReader = Command.ExecuteReader()

            If Reader.HasRows = True Then
                Do While Reader.Read()
                    SystemSettings.FIPSMode = CType(Reader.Item("FIPSMode"), Boolean)
                Loop
            End If
            Reader.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes the shared settings for an incoming API call and rejects the call with 403
    ''' Forbidden when MaintenanceModeUserID is not empty. Unlike QuerySystemSettings it also reads
    ''' APIAllowedIPRanges and MaintenanceModeUserID, and it neither reads the portal key nor
    ''' repeats the FIPS and secret-joining steps.
    ''' </summary>
    Public Shared Sub CheckMaintenanceMode()
        Dim strSQL As String = ""

        Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            strSQL = "SELECT MailServer, Version, BuildNo, CultureInfo, BadPasswordStrengthIndicator, UseRegExMatchingBadPasswords, ValidateADPasswordsInSync, PasswordGenComplianceRetries, BrowserBuildNo, MB_DomainName, MB_UserName, MB_Password, ProxyUserName, ProxyPassword, DelayPasswordResetTasks, SyncLinkedPasswordDeleteStatus, PasswordGeneratorAPIKey, "
            strSQL = strSQL & "HostsAPIKey, BaseColor, MobileAccessPermissionsDefault, FIPSMode, PreventAPIKeyQS, AttemptBrowserFormFill, AllowPreventAuditing, ProxyServer, MailServerPort, MailTLS, MB_SendViaMB, MB_SMTPAddress, SiteURL, VirtualMachineType, AgentBuildNo, DelayPasswordResetTasks, AnonAPIAllowed, WinAPIAllowed, MaintenanceModeUserID, ForceSSL, "
            strSQL = strSQL & "XForwardedAddresses, SelfDestructAPIKey, APIAllowedIPRanges, SelfDestructURL, AllowSelfDestructViaAPI, SecurityGroupsAPIKey, AgentUpgradeBuildNo FROM [SystemSettings]"

            Dim Command As New SqlCommand(strSQL, Connection)
            Dim Reader As SqlDataReader = Command.ExecuteReader()

            ' Same row handling as QuerySystemSettings: the last row wins, and no rows leaves the
            ' earlier values in place.
            If Reader.HasRows = True Then
                Do While Reader.Read()
                    SystemSettings.MailServer = Reader("MailServer").ToString
                    SystemSettings.Version = Reader("Version").ToString
                    SystemSettings.BuildNo = Reader("BuildNo").ToString
                    SystemSettings.CultureInfo = Reader("CultureInfo").ToString
                    SystemSettings.BadPasswordStrengthIndicator = CType(Reader.Item("BadPasswordStrengthIndicator"), Int16)
                    SystemSettings.UseRegExMatchingBadPasswords = CType(Reader.Item("UseRegExMatchingBadPasswords"), Boolean)
                    SystemSettings.ValidateADPasswordsInSync = CType(Reader("ValidateADPasswordsInSync"), Boolean)
                    SystemSettings.PasswordGenComplianceRetries = CType(Reader("PasswordGenComplianceRetries"), Int16)
                    SystemSettings.BrowserBuildNo = Reader("BrowserBuildNo").ToString
                    SystemSettings.MB_DomainName = Reader("MB_DomainName").ToString
                    SystemSettings.MB_UserName = Reader("MB_UserName").ToString
                    SystemSettings.MB_Password = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("MB_Password")))
                    SystemSettings.ProxyServer = Reader("ProxyServer").ToString
                    SystemSettings.ProxyUserName = Reader("ProxyUserName").ToString
                    SystemSettings.ProxyPassword = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("ProxyPassword")))
                    SystemSettings.DelayPasswordResetTasks = CType(Reader.Item("DelayPasswordResetTasks"), Int16)
                    SystemSettings.SyncLinkedPasswordDeleteStatus = CType(Reader("SyncLinkedPasswordDeleteStatus"), Boolean)
                    SystemSettings.PasswordGeneratorAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("PasswordGeneratorAPIKey")))
                    SystemSettings.HostsAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("HostsAPIKey")))
                    SystemSettings.BaseColor = Reader("BaseColor").ToString
                    SystemSettings.MobileAccessPermissionsDefault = Reader("MobileAccessPermissionsDefault").ToString
                    SystemSettings.FIPSMode = CType(Reader.Item("FIPSMode"), Boolean)
                    SystemSettings.PreventAPIKeyQS = CType(Reader.Item("PreventAPIKeyQS"), Boolean)
                    SystemSettings.AttemptBrowserFormFill = CType(Reader("AttemptBrowserFormFill"), Boolean)
                    SystemSettings.AllowPreventAuditing = CType(Reader("AllowPreventAuditing"), Boolean)
                    SystemSettings.MailServerPort = CType(Reader.Item("MailServerPort"), Int32)
                    SystemSettings.MailTLS = CType(Reader.Item("MailTLS"), Boolean)
                    SystemSettings.MB_SendViaMB = CType(Reader.Item("MB_SendViaMB"), Boolean)
                    SystemSettings.MB_SMTPAddress = CType(Reader.Item("MB_SMTPAddress"), String)
                    SystemSettings.SiteURL = Reader("SiteURL").ToString
                    SystemSettings.VirtualMachineType = Reader("VirtualMachineType").ToString
                    SystemSettings.AgentBuildNo = Reader("AgentBuildNo").ToString
                    SystemSettings.DelayPasswordResetTasks = CType(Reader.Item("DelayPasswordResetTasks").ToString, Int16)
                    SystemSettings.AnonAPIAllowed = CType(Reader("AnonAPIAllowed"), Boolean)
                    SystemSettings.WinAPIAllowed = CType(Reader("WinAPIAllowed"), Boolean)
                    SystemSettings.ForceSSL = CType(Reader("ForceSSL"), Boolean)
                    ' The allowed ranges are decrypted into the shared field before the address
                    ' check further down runs.
                    SystemSettings.APIAllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("APIAllowedIPRanges")))
                    SystemSettings.AgentUpgradeBuildNo = Reader("AgentUpgradeBuildNo").ToString

                    ' NULL or empty means no maintenance. Otherwise the throw leaves the method at
                    ' once, so XForwardedAddresses, the self-destruct fields,
                    ' SecurityGroupsAPIKey, ValidIPAddress and serverIPAddress keep their earlier
                    ' values.
                    If Reader("MaintenanceModeUserID").ToString <> "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Passwordstate Is currently in Maintenance Mode, preventing access to the API."))
                    End If

                    SystemSettings.XForwardedAddresses = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("XForwardedAddresses")))
                    SystemSettings.SelfDestructAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("SelfDestructAPIKey")))

                    ' Keep this block in step with its twin in QuerySystemSettings, so both
                    ' loaders give the same URL and embedded flag.
                    If Reader("SelfDestructURL").ToString = "" Then
                        SystemSettings.SelfDestructURL = System.Web.HttpUtility.HtmlEncode(Reader("SiteURL").ToString)
                        SystemSettings.SelfDestructSiteEmbedded = "True"
                    Else
                        SystemSettings.SelfDestructURL = System.Web.HttpUtility.HtmlEncode(Reader("SelfDestructURL").ToString)
                        SystemSettings.SelfDestructSiteEmbedded = "False"
                    End If
                    SystemSettings.AllowSelfDestructViaAPI = Reader("AllowSelfDestructViaAPI").ToString
                    SystemSettings.SecurityGroupsAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(Reader("SecurityGroupsAPIKey")))
                Loop
            End If

            ' The result is only recorded in ValidIPAddress; nothing in this method rejects the
            ' call because of it. The address from GetIPAddress is trimmed before the check.
            If AuthorizeIPAddressAttribute.IsIpAddressValid(GetIPAddress.Trim) = False Then
                SystemSettings.ValidIPAddress = False
            Else
                SystemSettings.ValidIPAddress = True
            End If

            ' Takes the first IPv4 (InterNetwork) address listed for the local host name, skipping
            ' any IPv6 entries that come before it.
            SystemSettings.serverIPAddress = Dns.GetHostEntry(Dns.GetHostName()).AddressList.FirstOrDefault(Function(ip) ip.AddressFamily = Sockets.AddressFamily.InterNetwork).ToString
            Reader.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Writes one audit row. A zero password list or password ID and an empty HostID are stored as
    ''' NULL; Activity is cut to 50 characters and Description to 1000, e.g. a 1200-character
    ''' description keeps its first 1000. The address comes from GetIPAddress and the time from
    ''' GetCurrentDateTime.
    ''' </summary>
    Public Shared Sub AddAuditing(strActivity As String, strDescription As String, intPasswordListID As Integer, intPasswordID As Integer, Platform As Integer, HostID As String, UserID As String, FirstName As String, Surname As String)

        Dim PasswordListID, PasswordID As Object
        Dim strIPAddress As String = GetIPAddress()

        ' On an active node the row goes to SQL Server, with parameters matched by name to the @
        ' placeholders.
        If PassiveNode = False Then
            Dim Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim ins As String = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID) "
            ins = ins + "VALUES (@AuditDate, @UserID, @FirstName, @Surname, @Activity, @Description, @IPAddress, @PasswordListID, @PasswordID, @Platform, @HostID) "
            Dim Command As New SqlCommand(ins, Connection)

            Command.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
            Command.Parameters.AddWithValue("UserID", UserID)
            Command.Parameters.AddWithValue("FirstName", FirstName)
            Command.Parameters.AddWithValue("Surname", Surname)
            ' Left returns the whole string when it is shorter than the limit, so short values
            ' pass through unchanged.
            Command.Parameters.AddWithValue("Activity", Left(strActivity, 50))

            Command.Parameters.AddWithValue("Description", Left(strDescription, 1000))
            Command.Parameters.AddWithValue("IPAddress", strIPAddress)

            ' Zero means no linked item, so NULL is stored instead of 0; the Object variables let
            ' one parameter carry either an Integer or DBNull.
            If intPasswordListID <> 0 Then PasswordListID = intPasswordListID Else PasswordListID = DBNull.Value
            If intPasswordID <> 0 Then PasswordID = intPasswordID Else PasswordID = DBNull.Value

            Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Command.Parameters.AddWithValue("PasswordID", PasswordID)
            Command.Parameters.AddWithValue("Platform", Platform)

            ' An empty HostID becomes NULL rather than an empty string.
            If HostID = "" Then
                Command.Parameters.AddWithValue("HostID", DBNull.Value)
            Else
                Command.Parameters.AddWithValue("HostID", HostID)
            End If

            ' The connection is opened only after all parameters are set, and it is closed and
            ' disposed right after the insert; an exception from ExecuteNonQuery passes to the
            ' caller.
            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        Else
            ' The lower-cased application root is passed through TrimStringEnd with "api", and
            ' App_Data\HighAvailability.db is appended to the result. MapPath goes through
            ' HttpContext.Current, so this branch needs a live request.
            Dim PWTransactionLogDB As String = TrimStringEnd(HttpContext.Current.Server.MapPath("~").ToString.ToLower, "api") & "App_Data\HighAvailability.db"
            Dim cSQLite As New SQLiteConnection("data source=" & PWTransactionLogDB)
            Dim ins As String = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID) "
            ' The ? placeholders are filled in the order the parameters are added, so that order
            ' has to match the column list.
            ins = ins + "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            Dim command As New SQLiteCommand(cSQLite)
            command.CommandText = ins

            ' Same values and the same NULL rules as the SQL Server branch, so rows from either
            ' store have the same shape.
            command.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
            command.Parameters.AddWithValue("UserID", UserID)
            command.Parameters.AddWithValue("FirstName", FirstName)
            command.Parameters.AddWithValue("Surname", Surname)
            command.Parameters.AddWithValue("Activity", Left(strActivity, 50))

            command.Parameters.AddWithValue("Description", Left(strDescription, 1000))
            command.Parameters.AddWithValue("IPAddress", strIPAddress)

            If intPasswordListID <> 0 Then PasswordListID = intPasswordListID Else PasswordListID = DBNull.Value
            If intPasswordID <> 0 Then PasswordID = intPasswordID Else PasswordID = DBNull.Value

            command.Parameters.AddWithValue("PasswordListID", PasswordListID)
            command.Parameters.AddWithValue("PasswordID", PasswordID)
            command.Parameters.AddWithValue("Platform", Platform)

            If HostID = "" Then
                command.Parameters.AddWithValue("HostID", DBNull.Value)
            Else
                command.Parameters.AddWithValue("HostID", HostID)
            End If

            cSQLite.Open()
            ' ExecuteScalar runs the insert, and its return value is ignored.
            command.ExecuteScalar()
            cSQLite.Close()
            command.Dispose()
            cSQLite.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Same row layout and NULL rules as AddAuditing, but the caller passes the IP address instead
    ''' of GetIPAddress being called. On a passive node it returns without writing anything.
    ''' </summary>
    Public Shared Sub AddAuditingGlobalException(ByVal strActivity As String, ByVal strDescription As String, ByVal intPasswordListID As Integer, ByVal intPasswordID As Integer, ByVal Platform As Integer, ByVal HostID As String, ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String, ByVal IPAddress As String)
        Dim PasswordListID, PasswordID As Object

        If PassiveNode = False Then
            Dim Connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim ins As String = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID) "
            ins = ins + "VALUES (@AuditDate, @UserID, @FirstName, @Surname, @Activity, @Description, @IPAddress, @PasswordListID, @PasswordID, @Platform, @HostID) "
            Dim Command As New SqlCommand(ins, Connection)

            Command.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
            Command.Parameters.AddWithValue("UserID", UserID)
            Command.Parameters.AddWithValue("FirstName", FirstName)
            Command.Parameters.AddWithValue("Surname", Surname)
            Command.Parameters.AddWithValue("Activity", Left(strActivity, 50))

            Command.Parameters.AddWithValue("Description", Left(strDescription, 1000))
            ' The supplied address is stored as given, with no lookup of the current request.
            Command.Parameters.AddWithValue("IPAddress", IPAddress)

            If intPasswordListID <> 0 Then PasswordListID = intPasswordListID Else PasswordListID = DBNull.Value
            If intPasswordID <> 0 Then PasswordID = intPasswordID Else PasswordID = DBNull.Value

            Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Command.Parameters.AddWithValue("PasswordID", PasswordID)
            Command.Parameters.AddWithValue("Platform", Platform)

            If HostID = "" Then
                Command.Parameters.AddWithValue("HostID", DBNull.Value)
            Else
                Command.Parameters.AddWithValue("HostID", HostID)
            End If

            Connection.Open()
            Command.ExecuteNonQuery()
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End If
    End Sub


End Class
