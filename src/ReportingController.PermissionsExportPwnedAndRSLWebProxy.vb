Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Security
Imports System.Security.Policy
Imports System.Security.Cryptography
Imports System.Web.Mvc
Imports System.Web.Http.Description
Imports PasswordstateAPI.Passwordstate
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Linq
Imports System.ServiceModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class ReportingController
	Inherits System.Web.Http.ApiController
	
#Region "Export Permissions Report"
	''' <summary>
	''' Generate a list of Permissions for a Site
	''' </summary>
	''' <param name="SiteID">The ID of a Site Location you wish to export permissions for</param>
	''' <param name="UserID">The ID of a User who's permissions you wish to retrieve</param>
	''' <param name="SecurityGroupName">The name of the Security Group of which you wish to retrieve permissions on</param>
	Public Shared Function ExportPermissionsReport(ByVal SiteID As String, ByVal UserID As String, ByVal SecurityGroupName As String) As DataTable
	
		Dim StoredProcCommand As String = ""
		Dim MobileAccess As String = ""
		Dim SiteLocationText As String = ""
		Dim TreePath As String = ""

		' No sort expression is passed, so rows come back in the order set by the ORDER BY clause
		' built below.
		Dim SqlSelectArgs As New DataSourceSelectArguments(Nothing)
		Dim SqlDV As DataView = Nothing
		' SqlDataSource is used here only to run a text SELECT and get back a DataView; no page or
		' control is bound to it.
		Dim sqlDS As New SqlDataSource With {
			.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
		}
           Dim dt As New DataTable

           ' Passwords directly assigned to Users
           If SecurityGroupName = "" Then
               ' List-level permissions granted directly to users. This block runs only without a
               ' group filter, because a group name can never match a user row. PasswordID and
               ' Title are padded with '' and ADSecurityGroup with 0 so that every UNION ALL block
               ' has the same column count and order.
               StoredProcCommand += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, '' As PasswordID, '' As Title, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, PasswordLists.SiteID, SiteLocations.SiteLocation, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, 0 AS ADSecurityGroup, PasswordListsACL.AccessNotes, "
               ' CombinedTreePath exists only for sorting. REPLACE collapses the doubled separator
               ' when the list sits at the root. For example, TreePath "\" with list "Servers"
               ' gives "\\Servers", which becomes "\Servers".
               StoredProcCommand += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
               StoredProcCommand += "FROM [PasswordListsACL] "
               StoredProcCommand += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
               StoredProcCommand += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
               StoredProcCommand += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
               ' Folders and private lists are excluded in each of the four blocks.
               StoredProcCommand += "WHERE (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) "
               ' The same @SiteID placeholder may appear in several blocks; one named parameter
               ' added after the SQL is built serves all of them.
               If SiteID <> "" Then
                   StoredProcCommand += "AND (PasswordLists.SiteID = @SiteID) "
               End If

               If UserID <> "" Then
                   StoredProcCommand += "AND (PasswordListsACL.UserID = @UserID) "
               End If
               ' Each block ends with UNION ALL so the next block can follow directly; the last
               ' trailing one is trimmed further down.
               StoredProcCommand += "UNION ALL "
           End If

           ' Passwords available Via Security Groups
           If UserID = "" Then
               ' List-level permissions granted through security groups. This block runs only when
               ' no user filter is given. The name column holds the group name, and the row loop
               ' treats rows with an empty UserID as group rows.
               StoredProcCommand += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, '' As PasswordID, '' As Title, SecurityGroups.SecurityGroupName AS UserSecurityGroup, PasswordLists.SiteID, SiteLocations.SiteLocation, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, ADSecurityGroup, PasswordListsACL.AccessNotes, "
               StoredProcCommand += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
               StoredProcCommand += "FROM [PasswordListsACL] "
               StoredProcCommand += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
               StoredProcCommand += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
               StoredProcCommand += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
               StoredProcCommand += "WHERE (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) "
               If SiteID <> "" Then
                   StoredProcCommand += "AND (PasswordLists.SiteID = @SiteID) "
               End If
               If SecurityGroupName <> "" Then
                   StoredProcCommand += "AND (SecurityGroups.SecurityGroupName = @SecurityGroupName) "
               End If
			StoredProcCommand += "UNION ALL "
		End If
		
		' Passwords available via Password Level UserID's directly assigned
		If SecurityGroupName = "" Then
               ' Password-level permissions for users. PasswordID and Title are real values here,
               ' MobileAccess is padded with '', and deleted passwords are also excluded.
               StoredProcCommand += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, PasswordLists.SiteID, SiteLocations.SiteLocation, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, 0 AS ADSecurityGroup, PasswordsACL.AccessNotes, "
               StoredProcCommand += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
               StoredProcCommand += "FROM [PasswordsACL] "
               StoredProcCommand += "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
               StoredProcCommand += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
               StoredProcCommand += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
               StoredProcCommand += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
               StoredProcCommand += "WHERE (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) AND (PasswordLists.PrivatePasswordList = 0) "
               If SiteID <> "" Then
                   StoredProcCommand += "AND (PasswordLists.SiteID = @SiteID) "
               End If
               If UserID <> "" Then
                   StoredProcCommand += "AND (PasswordsACL.UserID = @UserID) "
               End If
               StoredProcCommand += "UNION ALL "
           End If

           ' Passwords available via Password Level Security Groups
           If UserID = "" Then
               ' Password-level permissions through security groups. This is the only block that
               ' adds no trailing UNION ALL.
               StoredProcCommand += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, SecurityGroups.SecurityGroupName AS UserSecurityGroup, PasswordLists.SiteID, SiteLocations.SiteLocation, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, ADSecurityGroup, PasswordsACL.AccessNotes, "
               StoredProcCommand += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
               StoredProcCommand += "FROM [PasswordsACL] "
               StoredProcCommand += "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
               StoredProcCommand += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
               StoredProcCommand += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
               StoredProcCommand += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
               StoredProcCommand += "WHERE (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) AND (PasswordLists.PrivatePasswordList = 0) "
               If SiteID <> "" Then
                   StoredProcCommand += "AND (PasswordLists.SiteID = @SiteID) "
               End If
               If SecurityGroupName <> "" Then
                   StoredProcCommand += "AND (SecurityGroups.SecurityGroupName = @SecurityGroupName) "
               End If
           End If

           ' Remove the trailing UNION from the SQL, if it exists
           If StoredProcCommand.EndsWith("UNION ALL ") Then
			' Ten is the length of "UNION ALL " including its space. For example, with only UserID
			' set, blocks 1 and 3 run and the text ends with "UNION ALL ", which is removed before
			' the ORDER BY is appended.
			StoredProcCommand = StoredProcCommand.Substring(0, StoredProcCommand.Length - 10)
		End If
		
		' The ORDER BY sorts the whole union result, using the column aliases from the first
		' SELECT that ran.
		StoredProcCommand += "ORDER BY CombinedTreePath ASC, Title, UserSecurityGroup"


           sqlDS.SelectCommand = StoredProcCommand

		' Each parameter is added only when its placeholder was emitted, using the same
		' empty-string tests as the SQL building above.
		If SiteID <> "" Then
			sqlDS.SelectParameters.Add("SiteID", SiteID)
		End If

		If UserID <> "" Then
			sqlDS.SelectParameters.Add("UserID", UserID)
		End If

		If SecurityGroupName <> "" Then
			sqlDS.SelectParameters.Add("SecurityGroupName", SecurityGroupName)
		End If

           ' Runs the query; the default data source mode returns the result as a DataView.
           SqlDV = sqlDS.Select(SqlSelectArgs)
		
		dt = New DataTable

		' The column order here must match the argument order of Rows.Add in the loop below. Only
		' "Expires At" is typed; every other column defaults to String.
		dt.Columns.Add("TreePath")
		dt.Columns.Add("PasswordListID")
		dt.Columns.Add("PasswordList")
		dt.Columns.Add("PasswordID")
		dt.Columns.Add("Title")
		dt.Columns.Add("User or Security Group")
		dt.Columns.Add("UserID")
		dt.Columns.Add("Guest")
		dt.Columns.Add("View")
		dt.Columns.Add("Modify")
		dt.Columns.Add("Admin")
		dt.Columns.Add("Mobile Access")
		dt.Columns.Add("Expires At").DataType = GetType(System.DateTime)
		dt.Columns.Add("Expires On Password Change")	
		dt.Columns.Add("AccessNotes")	
		dt.Columns.Add("SiteLocation")

           ' Per-row display values, cleared again at the end of each pass.
           Dim GuestValue As String = ""
           Dim ViewValue As String = ""
           Dim ModifyValue As String = ""
           Dim AdminValue As String = ""
           Dim ExpiresAtValue As String = ""
           Dim SG As String = ""

           For Each drv As DataRowView In SqlDV

               ' The single-letter permission code sets exactly one of the four Yes columns. Any
               ' other value leaves all four blank.
               Select Case drv("Permissions").ToString()
                   Case "G"
                       GuestValue = "Yes"
                   Case "V"
                       ViewValue = "Yes"
                   Case "M"
                       ModifyValue = "Yes"
                   Case "A"
                       AdminValue = "Yes"
               End Select

               ' Password-level rows carry '' for MobileAccess, so they never show Yes here.
               If drv("MobileAccess") = "True" Then
                   MobileAccess = "Yes"
               Else
                   MobileAccess = ""
               End If

               ' An empty UserID marks a group grant, shown with a suffix, for example "Admins
               ' (SG)".
               If drv("UserID").ToString() = "" Then
                   SG = drv("UserSecurityGroup").ToString() + " (SG)"
               Else
                   SG = drv("UserSecurityGroup").ToString()
               End If

               ' This flag feeds the "Expires On Password Change" column, not "Expires At", which
               ' is taken straight from AccessExpiresAt.
               If drv("AccessExpiresOnPasswordChange").ToString() = "True" Then
                   ExpiresAtValue = "Yes"
               End If

               ' Site 0 is labelled "Internal" instead of using the joined site name.
               If drv("SiteID").ToString() = "0" Then
                   SiteLocationText = "Internal"
               Else
                   SiteLocationText = drv("SiteLocation").ToString()
               End If

               ' A root TreePath "\" already ends in a separator. So "\" with "Servers" gives
               ' "\Servers", while "\IT" with "Servers" gives "\IT\Servers".
               If drv("TreePath").ToString = "\" Then
                   TreePath = drv("TreePath").ToString + drv("PasswordList").ToString
               Else
                   TreePath = drv("TreePath").ToString + "\" + drv("PasswordList").ToString
               End If

               Dim PasswordID As String = ""
               ' A PasswordID of "0" is shown blank; list-level rows already carry ''.
               If drv("PasswordID") <> "0" Then
                   PasswordID = drv("PasswordID")
               End If

               dt.Rows.Add(TreePath, drv("PasswordListID"), drv("PasswordList"), PasswordID, drv("Title"), SG, drv("UserID"), GuestValue, ViewValue, ModifyValue, AdminValue, MobileAccess, drv("AccessExpiresAt"), ExpiresAtValue, drv("AccessNotes"), SiteLocationText)

               ' The flags are cleared so one row's permissions or group suffix cannot carry into
               ' the next row; TreePath and SiteLocationText are reassigned on every pass anyway.
               GuestValue = ""
               ViewValue = ""
               ModifyValue = ""
               AdminValue = ""
               MobileAccess = ""
               SG = ""
               ExpiresAtValue = ""
		Next

		SqlDV.Dispose()
		sqlDS.Dispose()

		Return dt

	End Function
#End Region



#Region "Pwned Passwords"

	''' <summary>
	''' Retrieve Passwords that have been reported as being compromised via the Pwned Password API
	''' </summary>
	Public Shared Function GetPwnedPasswordStatus() As DataTable

		Dim StoredProcCommand As String = ""
		Dim HostOrDomain As String = ""
		Dim SiteLocationText As String = ""
		Dim TreePath As String = ""
		Dim dt As New DataTable
		' Set only when a hash match is found, and rows are added only in that case, so every
		' returned row has Pwned = True.
		Dim PasswordPwned As Boolean = False

		' An empty proxy setting means the HTTP client connects directly.
		Dim ProxyServerValue As String = SystemSettings.ProxyServer
		Dim proxy As Object = Nothing

		' The column order must match the Rows.Add call inside the read loop.
		dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
		dt.Columns.Add("TreePath")
		dt.Columns.Add("PasswordList")
		dt.Columns.Add("PasswordID").DataType = GetType(Integer)
		dt.Columns.Add("Title")
		dt.Columns.Add("UserName")
		dt.Columns.Add("Description")
		dt.Columns.Add("AccountType")
		dt.Columns.Add("ImageFileName")
		dt.Columns.Add("DomainOrHost")
		dt.Columns.Add("LastUpdated").DataType = GetType(DateTime)
		dt.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
		dt.Columns.Add("SiteLocation")
		dt.Columns.Add("Pwned").DataType = GetType(Boolean)

		' ServicePointManager.SecurityProtocol is process-wide, so this assignment also applies to
		' other outgoing connections in the same application domain.
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls

		' This direct client is replaced below when a proxy is configured.
		Dim client As HttpClient = New HttpClient()

		' Only create a proxy server settings by default if the proxy server value has been set
		If ProxyServerValue <> "" Then
			' The second argument makes local addresses bypass the proxy. Default credentials are
			' used unless a proxy user name is set, in which case the explicit credentials replace
			' them.
			proxy = New WebProxy(ProxyServerValue, True) With {
				.UseDefaultCredentials = CBool("True")
			}
			If SystemSettings.ProxyUserName <> "" Then
				proxy.Credentials = New Net.NetworkCredential(SystemSettings.ProxyUserName, SystemSettings.ProxyPassword)
			End If
			Dim handler = New HttpClientHandler() With {
				.Proxy = proxy,
				.UseProxy = True
			}
			client = New HttpClient(handler)
		End If

		' Declared outside the loop so that the last response can be disposed after the connection
		' closes.
		Dim response As HttpResponseMessage = Nothing

		Using conn As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString())
			conn.Open()

			' Reads every non-deleted password in non-private, non-folder lists. The Password
			' column holds the encrypted value, which is decrypted per row below.
			StoredProcCommand = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.Password, Passwords.UserName, "
			StoredProcCommand += "AccountTypes.AccountType, AccountTypes.ImageFileName, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, PasswordLists.SiteID, "
			StoredProcCommand += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
			StoredProcCommand += "FROM [Passwords] "
			StoredProcCommand += "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
			StoredProcCommand += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
			StoredProcCommand += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
			StoredProcCommand += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
			StoredProcCommand += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
			StoredProcCommand += "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
			StoredProcCommand += "ORDER BY CombinedTreePath ASC"

			' A timeout of 0 lets the command wait indefinitely. The reader stays open while one
			' HTTP request is made per password.
			Dim command As SqlCommand = New SqlCommand(StoredProcCommand, conn) With {
				.CommandTimeout = 0
			}

			Dim dr As SqlDataReader = command.ExecuteReader

			If dr.HasRows Then
				While dr.Read

					' The stored value is AES-decrypted, passed through the shared extraction
					' helper, and then SHA-1 hashed; the lines below treat the result as a hex
					' digest string.
					Dim Password As String = Passwordstate.Crypto.getSHA1Hash(Common.ExtractPasswordValue("Passwords", "PasswordID", CStr(dr("PasswordID")), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dr("Password")))).ToString())

					' Range lookup: only the first five characters of the hash leave the server.
					' The API returns every known hash suffix that shares that prefix, and the
					' remaining characters (35 for a 40-character SHA-1 hex digest) are matched
					' locally.
					Dim PasswordHashPartial As String = Password.Substring(5, Password.Length - 5)
					Dim PasswordHashStart As String = Password.Substring(0, 5)

					Dim url As String = "https://api.pwnedpasswords.com/range/" + PasswordHashStart
					' .Result blocks until the response arrives, so passwords are checked one at a
					' time in reader order.
					response = client.GetAsync(url).Result

					' A non-OK response skips that password without adding a row.
					If response.StatusCode = HttpStatusCode.OK Then

						' The suffix is uppercased to match the API's uppercase hex. Contains
						' searches the whole response body, which is made of "SUFFIX:COUNT" lines.
						If CBool(response.Content.ReadAsStringAsync.Result.Contains(PasswordHashPartial.ToUpper())) Then

							PasswordPwned = True

							' An AD domain name is preferred over a host name; if neither is
							' present, the column is left empty.
							If dr("ADDomainNetBIOS").ToString() <> "" Then
								HostOrDomain = dr("ADDomainNetBIOS").ToString()
							ElseIf dr("HostName").ToString() <> "" Then
								HostOrDomain = dr("HostName").ToString()
							Else
								HostOrDomain = ""
							End If

							If dr("SiteID").ToString() = "0" Then
								SiteLocationText = "Internal"
							Else
								SiteLocationText = dr("SiteLocation").ToString()
							End If

							If dr("TreePath").ToString = "\" Then
								TreePath = dr("TreePath").ToString + dr("PasswordList").ToString
							Else
								TreePath = dr("TreePath").ToString + "\" + dr("PasswordList").ToString
							End If

							' PasswordID is passed as text and converted by the DataTable into its
							' Integer column.
							dt.Rows.Add(dr("PasswordListID"), TreePath, dr("PasswordList").ToString(), dr("PasswordID").ToString(), dr("Title").ToString(), dr("UserName").ToString(), dr("Description").ToString(), dr("AccountType").ToString(), dr("ImageFileName").ToString(), HostOrDomain, dr("LastUpdated"), dr("ExpiryDate"), SiteLocationText, PasswordPwned)

						End If
					End If
				End While

			End If
			' The reader is disposed before the Using block closes the connection.
			dr.Dispose()
		End Using

		If response IsNot Nothing Then
			response.Dispose()
		End If
		client.Dispose()

		Return dt

	End Function
#End Region


End Class

Partial Public Class ReportingController
	
#Region "Enums"

	''' <summary>
	''' Yes maps to 1 and No to 0, so the members line up with bit-style true/false values.
	''' </summary>
	Public Enum BooleanSecurityAdminRoles
		Yes = 1
		No = 0
	End Enum

#End Region

End Class


   ''' <summary>
   ''' Web API controller with two GetParams actions; routing picks between them by whether a p2
   ''' value is supplied.
   ''' </summary>
   Public Class RSLWebProxyController
       Inherits System.Web.Http.ApiController

       ''' <summary>
       ''' Both arguments arrive as hex text of AES-encrypted values. The decrypted p2 is returned
       ''' only when the decrypted id, read as a date, is at most 10 seconds old.
       ''' </summary>
       Public Function GetParams(id As String, p2 As String) As String

           ' The ID value here is used as a Timestamp
           ' This Timestamp value must be no more than 10 seconds old when being passed into this API method

           Dim ReturnValue As String = ""

           ' ToHexBytes turns the hex text into bytes before decryption, and CDate below parses
           ' the decrypted text as a date.
           Dim Timestamp As String = Passwordstate.Crypto.AES_Decrypt(Passwordstate.Crypto.ToHexBytes(id))
           ' The result is the age of the timestamp in seconds. For example, a timestamp of
           ' 12:00:03 checked at 12:00:15 gives 12, which returns "Bad Timestamp"; checked at
           ' 12:00:08 it gives 5, and the payload is returned.
           Dim seconds As Double = (Common.GetCurrentDateTime() - Common.ConvertCurrentDateTime(CDate(Timestamp))).TotalSeconds

           ' The payload is decrypted before the age check, whichever branch is taken.
           Dim RequestContent As String = Passwordstate.Crypto.AES_Decrypt(Passwordstate.Crypto.ToHexBytes(p2))

           If seconds > 10 Then
               ReturnValue = "Bad Timestamp"
           Else
               ReturnValue = RequestContent
           End If

           Return ReturnValue

       End Function

       ''' <summary>
       ''' The single-argument form closes a session recording and returns an empty string.
       ''' </summary>
       Public Function GetParams(id As String) As String

           EndSessionRecording(id)

           Return ""

       End Function

       ''' <summary>
       ''' Works in two phases. First it reads the matching in-progress recordings into a DataTable
       ''' and closes the SQL connection. Then it updates each buffered row through a separate OLE
       ''' DB connection.
       ''' </summary>
       Public Shared Sub EndSessionRecording(SessionRecordingID As String)

           Dim StoredProcCommand As String = ""
           ' Buffering the rows lets the reader and its connection close before any update runs.
           Dim dtSessionRecordings As New DataTable

           dtSessionRecordings = New DataTable
           dtSessionRecordings.Columns.Add("SessionRecordingID").DataType = GetType(Integer)
           dtSessionRecordings.Columns.Add("StartTime").DataType = GetType(DateTime)

           ' An empty ID leaves every recording unchanged.
           If SessionRecordingID <> "" Then

               Using SqlConnection As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString())

                   SqlConnection.Open()

                   Dim SqlCommand As SqlCommand = New SqlCommand(StoredProcCommand, SqlConnection)
                   Dim SqlDataReader As SqlDataReader

                   StoredProcCommand = "SELECT * "
                   StoredProcCommand += "FROM [SessionRecordings] "
                   ' The InProgress = 1 filter makes a repeated call for an already-ended
                   ' recording a no-op, because the update below clears that flag.
                   StoredProcCommand += "WHERE (SessionRecordingID = @SessionRecordingID) AND (InProgress = 1) "

                   SqlCommand = New SqlCommand(StoredProcCommand, SqlConnection)

                   ' The ID is bound as a string and converted by SQL Server for the comparison.
                   SqlCommand.Parameters.AddWithValue("@SessionRecordingID", SessionRecordingID)

                   SqlDataReader = SqlCommand.ExecuteReader()

                   If SqlDataReader.HasRows Then

                       While SqlDataReader.Read()

                           dtSessionRecordings.Rows.Add(SqlDataReader("SessionRecordingID"), SqlDataReader("StartTime"))

                       End While

                   End If

               End Using

               For Each row As DataRow In dtSessionRecordings.Rows
                   ' The end time is taken separately for each row, just before its duration is
                   ' computed.
                   Dim EndTime As DateTime = Common.GetCurrentDateTime()
                   Dim SessionTime As New TimeSpan
                   Dim SessionTimeFormatted As String = ""

                   SessionTime = EndTime.Subtract(row("StartTime"))

                   ' Format the output to the same as SQL Server Job History Step Duration ("HH:mm:ss")
                   SessionTimeFormatted = CLng(Math.Floor(SessionTime.TotalHours)).ToString().PadLeft(2, "0"c) + ":" + SessionTime.Minutes.ToString().PadLeft(2, "0"c) + ":" + SessionTime.Seconds.ToString().PadLeft(2, "0"c)

                   ' Prefixes the SQL Server Native Client OLE DB provider onto the same
                   ' connection string.
                   Using connection As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                       ' Clearing InProgress means the select above will no longer match this
                       ' recording.
                       StoredProcCommand = "UPDATE [SessionRecordings] SET InProgress = 0, EndTime = ?, TotalSessionTime = ? "
                       StoredProcCommand += "WHERE (SessionRecordingID = ?)"

                       Dim command As OleDbCommand = New OleDbCommand(StoredProcCommand, connection)

                       ' OLE DB binds "?" placeholders by position, not by name, so these three
                       ' Add calls must stay in the same order as the placeholders in the UPDATE
                       ' text.
                       command.Parameters.AddWithValue("EndTime", EndTime)
                       command.Parameters.AddWithValue("TotalSessionTime", SessionTimeFormatted)
                       command.Parameters.AddWithValue("SessionRecordingID", row("SessionRecordingID"))

                       connection.Open()
                       command.ExecuteNonQuery()
                       connection.Close()

                   End Using
               Next

           End If


       End Sub

   End Class
