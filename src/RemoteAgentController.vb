' Serves a remote agent over Web API. Each action takes a site identifier, authenticates it
' through ValidateAPICall, then reads configuration rows from SQL Server and returns them.
' ValidateAPICall loads the site's stored in-transit key and allowed IP ranges, checks the client
' IP, and checks that the caller holds the key by decrypting the APIChecksum header back to the
' site identifier. The calling action reuses that key to encrypt its JSON-serialized list, which
' is sent as hex text, so the agent needs the same key to read any reply. AgentPoll also records a
' heartbeat, and TableRefreshComplete clears the refresh flag that AgentPoll reports.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Configuration
Imports Moserware.Security
Imports Moserware.Security.Cryptography
Imports System.Net.Mime.MediaTypeNames
Imports Newtonsoft.Json
Imports System.Web.Http.Results
Imports System.Web.Http.Dispatcher

''' <summary>
''' Every action below calls ValidateAPICall with its id argument before any database access. That
''' call supplies the per-site key used to encrypt the reply.
''' </summary>
Public Class RemoteAgentController
  Inherits System.Web.Http.ApiController

  ' Validate API Call
  Function ValidateAPICall(ByVal SiteID As String) As Byte()
    Dim APIChecksum As String = ""
    Dim SQL As String = ""
    Dim AllowedIPRanges As String = ""
    ' Stays Nothing when no SiteLocations row matches SiteID, because only the reader loop below
    ' assigns it.
    Dim InTransitKey() As Byte = Nothing
    Dim IPAddressValidForSiteLocation As Boolean

    ' Check to see if the SiteID argument was passed
    If SiteID = "" Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No SiteID was specified."), True)
    End If

    ' Check for Maintenance Mode
    Common.CheckMaintenanceMode()

    ' Retrieve Remote Site Location details
    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      ' Each call opens its own connection from the configured connection string, and the Using
      ' block closes it once the site row has been read.
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT SiteID, InTransitKey, AllowedIPRanges "
      SQL = SQL & "FROM [SiteLocations] "
      SQL = SQL & "WHERE (SiteID = @SiteID)"

      objCommand = New SqlCommand(SQL, SqlConnection)
      ' SiteID is bound as a parameter rather than joined into the SQL text, so its characters are
      ' never parsed as SQL.
      objCommand.Parameters.AddWithValue("@SiteID", SiteID)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        ' If more than one row shares the SiteID, each row overwrites both values, so the last row
        ' read wins.
        Do While objDataReader.Read()
          ' The stored key passes through Common.CheckNullByte, then AES_Decrypt with the server
          ' key, then ToHexBytes. This gives the raw key bytes that AES_Decrypt_Agent and
          ' AES_Encrypt_Agent take.
          InTransitKey = PasswordstateAPI.Passwordstate.Crypto.ToHexBytes(PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(objDataReader("InTransitKey"))))
          ' The IP range list is decrypted the same way but kept as text for
          ' Common.IsIpAddressValidForSiteLocation.
          AllowedIPRanges = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(objDataReader("AllowedIPRanges")))
        Loop
      End If
    End Using

    ' Check that APIChecksum was passed
    If Not Request.Headers.Contains("APIChecksum") Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No APIChecksum Header was found."), True)
    Else
      ' If the header was repeated, only its first value is used as the checksum.
      APIChecksum = Request.Headers.GetValues("APIChecksum").FirstOrDefault()
    End If

    ' Validate IP Address
    IPAddressValidForSiteLocation = True ' Set the default, if no Allowed IP Ranges have been specified for the API
    ' An empty range list means no restriction: both the default and the Else branch leave the
    ' flag True. Only a non-empty list that the client IP fails sets it to False.
    If AllowedIPRanges <> "" Then
      If Common.IsIpAddressValidForSiteLocation(AllowedIPRanges) Then
        IPAddressValidForSiteLocation = True
      Else
        IPAddressValidForSiteLocation = False
      End If
    Else
      IPAddressValidForSiteLocation = True
    End If

    If Not IPAddressValidForSiteLocation Then
      ' Forbidden rather than Unauthorized separates an IP refusal from the identity and checksum
      ' failures.
      Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address for Remote Site Location was not authorized to access the API (Allowed IP Ranges feature)."), True)
    End If

    ' Validate Checksum
    Dim CheckSumPassPhrase As String = ""
    ' The agent sends its SiteID encrypted with the in-transit key, as hex. The header is
    ' hex-decoded and decrypted with the stored key, and the result must equal SiteID exactly.
    ' Example: an agent for site S sends hex(AES_Encrypt_Agent(S, key)); a different key or an
    ' altered header decrypts to something other than S.
    CheckSumPassPhrase = Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(APIChecksum), InTransitKey)

    If SiteID <> CheckSumPassPhrase Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - Checksum did not match."), True)
    End If

    ' Callers encrypt their replies with these same bytes, so one per-site key covers both the
    ' request checksum and the response.
    Return InTransitKey
  End Function

  ' AgentPoll - Authenticate the request and return the poll details for the Agent
  ' http://localhost/passwordstate/api/remoteagent/AgentPoll?id=XXXXXXXXXXX
  <ActionName("AgentPoll")>
  Public Function GetAgentPoll(id As String) As HttpResponseMessage

    Dim SQL As String = ""
    ' Holds one AgentPoll per matching SiteLocations row. With no row for the site it stays empty,
    ' and the agent receives an encrypted empty JSON array.
    Dim AgentPollList As New List(Of AgentPoll)
    Dim SiteID As String = id

    ' Both flags start False. With no SystemSettings row, maintenance is reported off; with no
    ' license row, or no valid one, the subscription is reported inactive.
    Dim InMaintenanceMode As Boolean = False
    Dim SubscriptionActive As Boolean = False

    Dim OpenTimeout As String = ""
    Dim OperationTimeout As String = ""
    Dim ODPNETFolder As String = ""
    Dim HBPingRequests As String = ""
    Dim PingPacketSize As String = ""
    Dim HBPingTimeout As String = ""
    Dim HBOpenPortTimeout As String = ""

    Dim InTransitKey() As Byte = Nothing
    ' Validation must come first because it yields the key needed at the end to encrypt the poll
    ' data.
    InTransitKey = ValidateAPICall(SiteID)

    ' Retrieve OpenTimeout and OperationTimeout values from SystemSettings, as well as MaintenanceModeUserID
    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()

      ' SystemSettings is read without a filter. Each row read overwrites these variables, so with
      ' several rows the last one wins.
      SQL = "SELECT MaintenanceModeUserID, OpenTimeout, OperationTimeout, ODPNETFolder, HBPingRequests, PingPacketSize, HBPingTimeout, HBOpenPortTimeout FROM [SystemSettings]"

      Dim SqlCommand = New SqlCommand(SQL, SqlConnection)

      Dim UserDataReader = SqlCommand.ExecuteReader()

      If UserDataReader.HasRows Then
        Do While UserDataReader.Read()
          ' ToString turns database nulls into empty strings, so unset settings reach the agent as
          ' empty text rather than failing.
          OpenTimeout = UserDataReader("OpenTimeout").ToString()
          OperationTimeout = UserDataReader("OperationTimeout").ToString()
          ODPNETFolder = UserDataReader("ODPNETFolder").ToString()

          HBPingRequests = UserDataReader("HBPingRequests").ToString()
          PingPacketSize = UserDataReader("PingPacketSize").ToString()
          HBPingTimeout = UserDataReader("HBPingTimeout").ToString()
          HBOpenPortTimeout = UserDataReader("HBOpenPortTimeout").ToString()

          ' Any non-empty MaintenanceModeUserID marks maintenance mode. Once True, the flag is not
          ' reset by later rows.
          If UserDataReader("MaintenanceModeUserID").ToString() <> "" Then
            InMaintenanceMode = True
          End If
        Loop
      End If
      UserDataReader.Dispose()
    End Using

    ' Check License for Remote Site Locations
    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()

      ' Only licenses of this type are read. Each row overwrites SubscriptionActive, so with
      ' several rows the outcome of the last row read decides it.
      SQL = "SELECT * FROM [Licenses] WHERE LicenseType = 'Remote Site Locations'"
      Dim SqlCommand = New SqlCommand(SQL, SqlConnection)
      Dim LicenseDataReader = SqlCommand.ExecuteReader()

      If LicenseDataReader.HasRows Then
        Do While LicenseDataReader.Read()
          If LicenseDataReader("GUID").ToString() = "" Then
            ' A license without a GUID is treated as inactive without any hashing.
            SubscriptionActive = False
          Else
            ' Validate the hash of the license
            If Not Passwordstate.Crypto.ValidateHMACHash(LicenseDataReader("LicenseType").ToString() & LicenseDataReader("RegistrationName").ToString() & LicenseDataReader("NoLicenses").ToString() & LicenseDataReader("SupportExpires").ToString(), LicenseDataReader("GUID")) Then
              ' Reached when the HMAC check fails. GUID must match a hash over LicenseType,
              ' RegistrationName, NoLicenses and SupportExpires, joined in that order with no
              ' separator. Editing any of those columns, or the order here, makes the check fail.
              SubscriptionActive = False
            ElseIf LicenseDataReader("SupportExpires") = "" Then
              ' An empty SupportExpires is caught here, before DateDiff would have to convert it
              ' to a date.
              SubscriptionActive = False
            Else
              ' Check the SupportExpires value, to make sure it's not expired
              If CInt(DateDiff("d", Date.Now.Date, LicenseDataReader("SupportExpires"))) < 0 Then
                ' DateDiff counts whole days from today to SupportExpires and goes negative only
                ' after the expiry day. A date one day past gives -1 and lands here, while an
                ' expiry of today gives 0 and stays active.
                SubscriptionActive = False
              Else
                SubscriptionActive = True
              End If
            End If
          End If
        Loop
      End If
      LicenseDataReader.Dispose()
    End Using

    ' Retrieve poll settings
    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim SqlCommand As New SqlCommand

      ' Retrieve Site Location Poll information
      SQL = "SELECT PollFrequency, RefreshTables, MaintenanceStart, MaintenanceFinish, GatewayURL "
      ' Reads the per-site poll settings. RefreshTables here is the column that
      ' TableRefreshComplete sets back to 0.
      SQL = SQL & "FROM [SiteLocations] "
      SQL = SQL & "WHERE (SiteID = @SiteID) "

      SqlCommand = New SqlCommand(SQL, SqlConnection)
      SqlCommand.Parameters.AddWithValue("@SiteID", SiteID)

      Dim PollDataReader = SqlCommand.ExecuteReader()

      If PollDataReader.HasRows Then
        Do While PollDataReader.Read()
          Dim AgentResponse As New AgentPoll()
          ' BuildNo and AgentUpgradeBuildNo come from SystemSettings members rather than from this
          ' query, so every site gets the same values.
          AgentResponse.BuildNo = SystemSettings.AgentBuildNo
          AgentResponse.PollFrequency = PollDataReader("PollFrequency").ToString()
          AgentResponse.RefreshTables = PollDataReader("RefreshTables").ToString()
          ' The maintenance and license flags computed above are copied into each AgentPoll entry.
          AgentResponse.InMaintenanceMode = InMaintenanceMode
          AgentResponse.SubscriptionActive = SubscriptionActive
          AgentResponse.MaintenanceStart = PollDataReader("MaintenanceStart").ToString()
          AgentResponse.MaintenanceFinish = PollDataReader("MaintenanceFinish").ToString()
          ' The timeout and heartbeat values read from SystemSettings are passed as text, exactly
          ' as ToString produced them.
          AgentResponse.OpenTimeout = OpenTimeout
          AgentResponse.OperationTimeout = OperationTimeout
          AgentResponse.ODPNETFolder = ODPNETFolder

          AgentResponse.HBPingRequests = HBPingRequests
          AgentResponse.PingPacketSize = PingPacketSize
          AgentResponse.HBPingTimeout = HBPingTimeout
          AgentResponse.HBOpenPortTimeout = HBOpenPortTimeout

          ' GatewayURL is per site and comes from the same SiteLocations row as the poll
          ' frequency.
          AgentResponse.GatewayURL = PollDataReader("GatewayURL").ToString()

          AgentResponse.AgentUpgradeBuildNo = SystemSettings.AgentUpgradeBuildNo

          AgentPollList.Add(AgentResponse)
        Loop
      End If
      PollDataReader.Close()
      SqlCommand.Dispose()
    End Using

    ' Update AgentHeartbeatTime and BuildNo of the Agent
    Dim AgentBuildNo As String = "Unknown"
    ' A missing header leaves AgentBuildNo as "Unknown" and InstalledOn empty. For a repeated
    ' header only the first value is used.
    If Request.Headers.Contains("AgentBuildNo") Then
      AgentBuildNo = Request.Headers.GetValues("AgentBuildNo").FirstOrDefault()
    End If

    Dim InstalledOn As String = ""
    If Request.Headers.Contains("InstalledOn") Then
      InstalledOn = Request.Headers.GetValues("InstalledOn").FirstOrDefault()
    End If

    ' The heartbeat update runs after all reads, on its own connection. It stamps the database
    ' server's GetDate(), not the web server's clock.
    Dim SqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

    SQL = "UPDATE [SiteLocations] SET AgentHeartbeatTime = GetDate(), AgentBuildNo = @AgentBuildNo, InstalledOn = @InstalledOn WHERE (SiteID = @SiteID)"
    Dim SqlCommand1 As New SqlCommand(SQL, SqlConnection1)
    SqlCommand1.Parameters.AddWithValue("@AgentBuildNo", AgentBuildNo)
    ' InstalledOn is lowercased and cut by Left to 100 characters. A 150-character header stores
    ' its first 100 lowercase characters; a shorter value is kept whole.
    SqlCommand1.Parameters.AddWithValue("@InstalledOn", Left(InstalledOn.ToString.ToLower, 100))
    SqlCommand1.Parameters.AddWithValue("@SiteID", SiteID)

    Using (SqlConnection1)
      SqlConnection1.Open()
      SqlCommand1.ExecuteNonQuery()
    End Using

    ' Send the AgentPoll data back to the Agent
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(AgentPollList), InTransitKey))

    ' The body is the hex text of the encrypted JSON, sent as plain StringContent with status OK.
    ' The agent must hex-decode it and decrypt it with its in-transit key.
    Return New HttpResponseMessage(HttpStatusCode.OK) With {
      .Content = New StringContent(PreparedJson)
    }


  End Function

  ' API Alive - Simple function just to make sure the API is valid and alive
  ' http://localhost/passwordstate/api/remoteagent/APIAlive?id=XXXXXXXXXXX
  <ActionName("APIAlive")>
  Public Function GetAPIAlive(id As String) As HttpResponseMessage
    Dim SiteID As String = id
    ' Only validation runs here. The returned key is discarded because the OK reply carries no
    ' body to encrypt.
    ValidateAPICall(SiteID)

    Return New HttpResponseMessage(HttpStatusCode.OK)

  End Function

  ' Host details
  ' http://localhost/passwordstate/api/remoteagent/Hosts?id=XXXXXXXXXXX
  <ActionName("Hosts")>
  Public Function GetHosts(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of Host)

    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    ' The key returned here is used only at the end, to encrypt the host list.
    InTransitKey = ValidateAPICall(SiteID)

    ' Retrieve Host Information
    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT Hosts.* "
      SQL = SQL & "FROM [Hosts] "
      ' Folder rows and unmanaged hosts are excluded, and only hosts assigned to this site are
      ' returned.
      SQL = SQL & "WHERE (Hosts.Folder = 0) AND (Hosts.Unmanaged = 0) AND (Hosts.SiteID = @SiteID) "
      ' Sorting by HostName means the serialized list reaches the agent in name order.
      SQL = SQL & "ORDER BY Hosts.HostName"

      objCommand = New SqlCommand(SQL, SqlConnection)
      objCommand.Parameters.AddWithValue("@SiteID", SiteID)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New Host()
          ' HostID is converted to Integer through its text form. The other columns are passed as
          ' text, with NULLs becoming empty strings.
          AgentReturnValue.HostID = CInt(objDataReader("HostID").ToString())
          AgentReturnValue.HostName = objDataReader("HostName").ToString()
          AgentReturnValue.HostType = objDataReader("HostType").ToString()
          AgentReturnValue.OperatingSystem = objDataReader("OperatingSystem").ToString
          AgentReturnValue.DatabaseServerType = objDataReader("DatabaseServerType").ToString()
          AgentReturnValue.SQLInstanceName = objDataReader("SQLInstanceName").ToString()
          AgentReturnValue.DatabasePortNumber = objDataReader("DatabasePortNumber").ToString
          AgentReturnValue.RemoteConnectionType = objDataReader("RemoteConnectionType").ToString
          AgentReturnValue.RemoteConnectionPortNumber = objDataReader("RemoteConnectionPortNumber").ToString
          AgentReturnValue.Tag = objDataReader("Tag").ToString
          ' DiscoveryJobID is carried as text, matching how the DiscoveryOUs action returns the
          ' same column.
          AgentReturnValue.DiscoveryJobID = objDataReader("DiscoveryJobID").ToString
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON and convert to Hex
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    ' The reply has the same shape as AgentPoll's: hex of the AES_Encrypt_Agent output over the
    ' JSON list.
    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Get the list of Custom Scripts in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/Scripts?id=XXXXXXXXXXX
  <ActionName("Scripts")>
  Public Function GetScripts(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of Scripts)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      ' There is no SiteID filter, so every script row goes to any site that passes validation.
      ' The id only authenticates the call and selects the encryption key.
      SQL = "SELECT * "
      SQL = SQL & "FROM [Scripts] "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New Scripts()
          AgentReturnValue.ScriptID = CInt(objDataReader("ScriptID").ToString())
          AgentReturnValue.ScriptName = objDataReader("ScriptName").ToString()
          ' Script bodies are stored AES-encrypted and decrypted here with the server key. They
          ' are then encrypted again with the site's in-transit key below, so the agent receives
          ' them only inside the encrypted reply.
          AgentReturnValue.Script = Passwordstate.Crypto.AES_Decrypt(objDataReader("Script"))
          ' Inbuilt is passed as the text form of the column.
          AgentReturnValue.Inbuilt = objDataReader("Inbuilt").ToString
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Get the list of Password Validation Scripts in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/ValidationScripts?id=XXXXXXXXXXX
  <ActionName("ValidationScripts")>
  Public Function GetValidationScripts(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of ValidationScripts)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT * "
      ' Same shape as the Scripts action but over ValidationScripts: all rows, no site filter.
      SQL = SQL & "FROM [ValidationScripts] "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New ValidationScripts()
          AgentReturnValue.ScriptID = CInt(objDataReader("ScriptID").ToString())
          AgentReturnValue.ScriptName = objDataReader("ScriptName").ToString()
          ' Decrypted with the server key here, and protected again by the in-transit encryption
          ' of the whole list below.
          AgentReturnValue.Script = Passwordstate.Crypto.AES_Decrypt(objDataReader("Script"))
          AgentReturnValue.Inbuilt = objDataReader("Inbuilt").ToString
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Get the list of Password Discovery Scripts in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/DiscoveryScripts?id=XXXXXXXXXXX
  <ActionName("DiscoveryScripts")>
  Public Function GetDiscoveryScripts(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of DiscoveryScripts)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT * "
      ' All discovery scripts are returned regardless of site. Unlike the other script lists, no
      ' Inbuilt value is copied.
      SQL = SQL & "FROM [DiscoveryScripts] "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New DiscoveryScripts()
          AgentReturnValue.ScriptID = CInt(objDataReader("ScriptID").ToString())
          AgentReturnValue.ScriptName = objDataReader("ScriptName").ToString()
          ' Stored encrypted like the other script tables, so it is decrypted before
          ' serialization.
          AgentReturnValue.Script = Passwordstate.Crypto.AES_Decrypt(objDataReader("Script"))
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function

  ' Get the list of Managed Account Types in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/AccountTypes?id=XXXXXXXXXXX
  <ActionName("AccountTypes")>
  Public Function GetAccountTypes(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of AccountType)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT AccountTypeID, AccountType "
      ' Rows whose Managed is not 1 are left out of the list.
      SQL = SQL & "FROM [AccountTypes] WHERE Managed = 1 "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New AccountType()
          ' AccountTypeID is passed as text, whereas the ID columns of the other lists go through
          ' CInt.
          AgentReturnValue.AccountTypeID = objDataReader("AccountTypeID").ToString()
          AgentReturnValue.AccountType = objDataReader("AccountType").ToString()
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function

  ' Get the list of Host Types in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/HostTypes?id=XXXXXXXXXXX
  <ActionName("HostTypes")>
  Public Function GetHostTypes(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of HostType)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT HostTypeID, HostType "
      ' Only rows with Inbuilt = 1 are returned.
      SQL = SQL & "FROM [HostTypes] WHERE Inbuilt = 1 "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New HostType()
          ' HostTypeID goes through CInt, so the column's text form must parse as an integer.
          AgentReturnValue.HostTypeID = CInt(objDataReader("HostTypeID").ToString())
          AgentReturnValue.HostType = objDataReader("HostType").ToString()
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function

  ' Get the list of Operating Systems in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/OperatingSystems?id=XXXXXXXXXXX
  <ActionName("OperatingSystems")>
  Public Function GetOperatingSystems(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of OperatingSystem)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT * "
      ' Only operating systems with Inbuilt = 1 are returned.
      SQL = SQL & "FROM [OperatingSystems] WHERE Inbuilt = 1 "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New OperatingSystem()
          AgentReturnValue.OperatingSystemID = CInt(objDataReader("OperatingSystemID").ToString())
          AgentReturnValue.OperatingSystem = objDataReader("OperatingSystem").ToString()
          ' HostTypeID is converted to Integer like OperatingSystemID, while ADAttribute stays
          ' text.
          AgentReturnValue.HostTypeID = CInt(objDataReader("HostTypeID").ToString())
          AgentReturnValue.ADAttribute = objDataReader("ADAttribute").ToString()
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function

  ' Get a list of ScriptCommands
  ' http://localhost/passwordstate/api/remoteagent/ScriptCommands?id=XXXXXXXXXXX
  <ActionName("ScriptCommands")>
  Public Function GetScriptCommands(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of ScriptCommand)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT * "
      ' All commands for all scripts are returned, with no site filter and no ORDER BY. Rows
      ' arrive in whatever order SQL Server returns them.
      SQL = SQL & "FROM [ScriptCommands] "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New ScriptCommand()
          AgentReturnValue.ScriptCommandID = CInt(objDataReader("ScriptCommandID").ToString())
          AgentReturnValue.Command = objDataReader("Command").ToString()
          AgentReturnValue.WaitForOutput = objDataReader("WaitForOutput").ToString()
          AgentReturnValue.Comment = objDataReader("Comment").ToString()
          AgentReturnValue.ScriptID = CInt(objDataReader("ScriptID").ToString())
          ' ScriptID and OrderIndex travel as integers with each command, so the grouping and
          ' sequence of commands are available to the receiver.
          AgentReturnValue.OrderIndex = CInt(objDataReader("OrderIndex").ToString())
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Get a list of ScriptConditions
  ' http://localhost/passwordstate/api/remoteagent/ScriptConditions?id=XXXXXXXXXXX
  <ActionName("ScriptConditions")>
  Public Function GetScriptConditions(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of ScriptCondition)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT * "
      ' All conditions for all scripts are returned, with no site filter.
      SQL = SQL & "FROM [ScriptConditions] "

      objCommand = New SqlCommand(SQL, SqlConnection)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New ScriptCondition()
          AgentReturnValue.ScriptConditionID = CInt(objDataReader("ScriptConditionID").ToString())
          ' ResultsMatch and ResultsType are passed as the text form of their columns; ScriptID
          ' links each condition to a script ID.
          AgentReturnValue.ResultsMatch = objDataReader("ResultsMatch").ToString()
          AgentReturnValue.ResultsType = objDataReader("ResultsType").ToString()
          AgentReturnValue.ScriptID = CInt(objDataReader("ScriptID").ToString())
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Retrieve recorded sessions that have been marked for deletion
  ' http://localhost/passwordstate/api/remoteagent/RecordedSessions?id=XXXXXXXXXXX
  <ActionName("RecordedSessions")>
  Public Function GetRecordedSessionsToDelete(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of RecordedSession)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT FileName "
      ' Only file names are returned, and only for this site's recordings flagged with
      ' MarkedForDeletion = 1.
      SQL = SQL & "FROM [SessionRecordings] WHERE (MarkedForDeletion = 1) AND (SiteID = @SiteID) "

      objCommand = New SqlCommand(SQL, SqlConnection)
      ' Unlike the script lists, this query is scoped to the calling site.
      objCommand.Parameters.AddWithValue("@SiteID", SiteID)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New RecordedSession With {
              .FileName = objDataReader("FileName").ToString()
              }
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    ' Remove the recorded sessions marked for deletion for this Site Location
    Common.DeleteRecordedSessions(SiteID)

    ' The list is read and encrypted before Common.DeleteRecordedSessions runs for this SiteID.
    ' The reply therefore carries the names as they stood before that call, and the call has
    ' already run by the time OK is returned.
    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function


  ' Get the list of Discovery OUs in Passwordstate
  ' http://localhost/passwordstate/api/remoteagent/DiscoveryOUs?id=XXXXXXXXXXX
  <ActionName("DiscoveryOUs")>
  Public Function GetDiscoveryOUs(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim ReturnValue As New List(Of DiscoveryOU)
    Dim SiteID As String = id

    Dim InTransitKey() As Byte = Nothing
    InTransitKey = ValidateAPICall(SiteID)

    Using SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      SqlConnection.Open()
      Dim objCommand As New SqlCommand

      SQL = "SELECT DiscoveryOUs.* "
      SQL = SQL & "FROM [DiscoveryOUs] "
      SQL = SQL & "INNER JOIN [DiscoveryJobs] ON DiscoveryJobs.DiscoveryJobID = DiscoveryOUs.DiscoveryJobID "
      ' The join keeps only OUs whose discovery job belongs to this site. NOT LIKE '%-%' drops any
      ' DiscoveryJobID that contains a hyphen.
      SQL = SQL & "WHERE (DiscoveryJobs.SiteID = @SiteID) AND (DiscoveryOUs.DiscoveryJobID NOT LIKE '%-%')"

      objCommand = New SqlCommand(SQL, SqlConnection)
      objCommand.Parameters.AddWithValue("@SiteID", SiteID)

      Dim objDataReader = objCommand.ExecuteReader()

      If objDataReader.HasRows Then
        Do While objDataReader.Read()
          Dim AgentReturnValue As New DiscoveryOU()
          AgentReturnValue.OUID = CInt(objDataReader("OUID").ToString())
          AgentReturnValue.ADOU = objDataReader("ADOU").ToString()
          AgentReturnValue.DiscoveryJobID = objDataReader("DiscoveryJobID").ToString()
          ' CBool parses the text form of the column, for example "True" or "False".
          AgentReturnValue.RecurseChildOUs = CBool(objDataReader("RecurseChildOUs").ToString())
          ReturnValue.Add(AgentReturnValue)
        Loop
      End If
      objDataReader.Close()
      objCommand.Dispose()
    End Using

    ' Turn List array into JSON
    Dim PreparedJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(JsonConvert.SerializeObject(ReturnValue), InTransitKey))

    Return New HttpResponseMessage(HttpStatusCode.OK) With {
          .Content = New StringContent(PreparedJson)
        }

  End Function

  ' Use to reset the RefreshTables property for a Remote Agent - from the REST API
  ' http://localhost/passwordstate/api/remoteagent/TableRefreshComplete?id=XXXXXXXXXXX
  <ActionName("TableRefreshComplete")>
  Public Function GettTableRefreshComplete(id As String) As HttpResponseMessage
    Dim SQL As String = ""
    Dim SiteID As String = id

    ' Validation gates the write below. Its key is unused because the reply has no body.
    ValidateAPICall(SiteID)

    ' Reset the RefreshTables database field
    Dim SqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

    ' Clearing the flag means the next AgentPoll for this site reports the cleared RefreshTables
    ' value, until the column is set again.
    SQL = "UPDATE [SiteLocations] SET RefreshTables = 0 WHERE (SiteID = @SiteID)"
    Dim SqlCommand1 As New SqlCommand(SQL, SqlConnection1)
    SqlCommand1.Parameters.AddWithValue("@SiteID", SiteID)

    ' The Using block disposes the connection after the update, including when ExecuteNonQuery
    ' throws.
    Using (SqlConnection1)
      SqlConnection1.Open()
      SqlCommand1.ExecuteNonQuery()
    End Using

    Return New HttpResponseMessage(HttpStatusCode.OK)

  End Function

End Class
