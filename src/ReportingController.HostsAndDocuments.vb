' Builds report tables for a reporting API controller. One function turns stored authentication
' option codes into readable labels; five shared functions each query the database and copy the
' rows into a DataTable whose columns they define first. Each query function follows the same
' path: build the column schema, open an OLE DB connection from the configured connection string,
' build SQL with an optional site filter, bind the site value by position, read rows in query
' order, add them by position, and return the table. An empty SiteID means no site filter. Nothing
' is shared between the functions; each one opens and disposes its own connection.
Imports System.DirectoryServices
Imports System.Web.Http
Imports System.Data.OleDb
Imports System.Data
Imports System.Net.Http
Imports System.Web.Http.Description
Imports System.Configuration

	
Partial Public Class ReportingController
	Inherits System.Web.Http.ApiController

	''' <summary>
	''' Chooses a label from two code tables, then refines the SAML2 label with a second-factor
	''' code. Forms-based and non-forms logins reuse the same numbers with different meanings: for
	''' example, 5 gives "Forms and Google Authenticator" in one table and "Google Authenticator" in
	''' the other. A code that matches no Case leaves the empty string.
	''' </summary>
	Public Shared Function GetAuthenticationDescription(FormsBasedAuthenticaiton As Boolean, AuthenticationOption As String, PostSAMLAuthentication As String) As String

		' Stays empty when no Case matches. Callers therefore get "" rather than an error for
		' codes the tables do not list.
		Dim AuthenticationType As String = ""

		If FormsBasedAuthenticaiton = True Then

			' The String test expression is compared with Integer case values. This relies on late
			' numeric conversion, so text such as "5" matches Case 5, and text that is not a
			' number fails the conversion.
			Select Case AuthenticationOption
				' The forms-based table lists only some codes. Codes 1 to 4, 8, 9, 11, 13, 15, 17,
				' 20 and 22 fall through and leave the label empty.
				Case 0 : AuthenticationType = "Only Forms Based Authentication"
				Case 5 : AuthenticationType = "Forms and Google Authenticator"
				Case 6 : AuthenticationType = "Forms and RSA SecurID Authentication"
				Case 7 : AuthenticationType = "Forms and ScramblePad Authentication"
				Case 10 : AuthenticationType = "Forms and Email Temporary Pin Code"
				Case 12 : AuthenticationType = "Forms and AuthAnvil Authentication"
				Case 14 : AuthenticationType = "Forms and Duo Authentication"
				Case 16 : AuthenticationType = "Forms and SafeNet Authentication"
				Case 18 : AuthenticationType = "Forms and One-Time Password"
				' Code 19 gives the same label in both tables. The SAML2 refinement below
				' therefore applies whether or not forms-based authentication is set.
				Case 19 : AuthenticationType = "SAML2 Authentication"
				Case 21 : AuthenticationType = "Forms and RADIUS Authentication"
				Case 23 : AuthenticationType = "Forms and YubiKey Authentication"
			End Select

		Else

			Select Case AuthenticationOption
				Case 0 : AuthenticationType = "Passthrough AD Authentication"
				Case 1 : AuthenticationType = "Manual AD Authentication"
				Case 2 : AuthenticationType = "Manual AD and Google Authenticator"
				Case 3 : AuthenticationType = "Manual AD and RSA SecurID Authentication"
				Case 4 : AuthenticationType = "Manual AD and ScramblePad Authentication"
				Case 5 : AuthenticationType = "Google Authenticator"
				Case 6 : AuthenticationType = "RSA SecurID Authentication"
				Case 7 : AuthenticationType = "ScramblePad Authentication"
				Case 8 : AuthenticationType = "Separate Password"
				Case 9 : AuthenticationType = "Manual AD and Email Temporary Pin Code"
				Case 10 : AuthenticationType = "Email Temporary Pin Code"
				Case 11 : AuthenticationType = "Manual AD and AuthAnvil Authentication"
				Case 12 : AuthenticationType = "AuthAnvil Authentication"
				Case 13 : AuthenticationType = "Manual AD and Duo Authentication"
				Case 14 : AuthenticationType = "Duo Authentication"
				Case 15 : AuthenticationType = "Manual AD and SafeNet Authentication"
				Case 16 : AuthenticationType = "SafeNet Authentication"
				Case 17 : AuthenticationType = "Manual AD and One-Time Password"
				Case 18 : AuthenticationType = "One-Time Password"
				Case 19 : AuthenticationType = "SAML2 Authentication"
				Case 20 : AuthenticationType = "Manual AD and RADIUS Authentication"
				Case 21 : AuthenticationType = "RADIUS Authentication"
				Case 22 : AuthenticationType = "Manual AD and YubiKey Authentication"
				Case 23 : AuthenticationType = "YubiKey Authentication"
			End Select

		End If

		' Runs only when the first step produced exactly this SAML2 text and a second factor is
		' set. For example, options "19" and "2" turn "SAML2 Authentication" into "SAML2 and Duo
		' Authentication". "0", or an unlisted post-SAML code, keeps the plain SAML2 label.
		If AuthenticationType = "SAML2 Authentication" And PostSAMLAuthentication <> "0" Then

			' The same String-to-number comparison applies here. The "0" check above is a string
			' comparison, so "00" would still enter this block, and with no matching Case it
			' leaves the label unchanged.
			Select Case PostSAMLAuthentication
				Case 1 : AuthenticationType = "SAML2 and AuthAnvil Authentication"
				Case 2 : AuthenticationType = "SAML2 and Duo Authentication"
				Case 3 : AuthenticationType = "SAML2 and Email Temporary Pin Code"
				Case 4 : AuthenticationType = "SAML2 and Google Authenticator"
				Case 5 : AuthenticationType = "SAML2 and One-Time Password"
				Case 6 : AuthenticationType = "SAML2 and RADIUS Authentication"
				Case 7 : AuthenticationType = "SAML2 and RSA SecurID Authentication"
				Case 8 : AuthenticationType = "SAML2 and SafeNet Authentication"
				Case 9 : AuthenticationType = "SAML2 and ScramblePad Authentication"
				Case 10 : AuthenticationType = "SAML2 and YubiKey Authentication"
			End Select

		End If

		Return AuthenticationType

	End Function


	''' <summary>
	''' Lists non-folder host entries, optionally for one site, sorted by host name, with the site
	''' name resolved and the unmanaged flag inverted into a Managed column.
	''' </summary>
	Public Shared Function HostsReport(SiteID As String) As DataTable

		Dim sql As String = ""
		Dim _SiteLocation As String = ""
		Dim _Managed As Boolean = False

		' The columns are added in the same order as the values passed to Rows.Add below. Rows.Add
		' assigns values by position, so reordering either list misaligns every row. The typed
		' columns convert the values they receive.
		Dim _DatatableResults As New DataTable
		_DatatableResults.Columns.Add("HostID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("HostName")
		_DatatableResults.Columns.Add("HostType")
		_DatatableResults.Columns.Add("OperatingSystem")
		_DatatableResults.Columns.Add("SQLInstanceName")
		_DatatableResults.Columns.Add("DatabasePortNumber")
		_DatatableResults.Columns.Add("RemoteConnectionType")
		_DatatableResults.Columns.Add("RemoteConnectionPortNumber")
		_DatatableResults.Columns.Add("RemoteConnectionParameters")
		_DatatableResults.Columns.Add("Managed").DataType = GetType(Boolean)
		_DatatableResults.Columns.Add("Tag")
		_DatatableResults.Columns.Add("HeartbeatHour")
		_DatatableResults.Columns.Add("HeartbeatMinute")
		_DatatableResults.Columns.Add("HeartbeatStatus").DataType = GetType(Boolean)
		_DatatableResults.Columns.Add("HeartbeatSuccess").DataType = GetType(DateTime)
		_DatatableResults.Columns.Add("SiteLocation")
		_DatatableResults.Columns.Add("InternalIP")
		_DatatableResults.Columns.Add("ExternalIP")
		_DatatableResults.Columns.Add("MACAddress")
		_DatatableResults.Columns.Add("VirtualMachine").DataType = GetType(Boolean)
		_DatatableResults.Columns.Add("VirtualMachineType")
		_DatatableResults.Columns.Add("Notes")
		_DatatableResults.Columns.Add("Title")
		_DatatableResults.Columns.Add("DatabaseServerType")
		_DatatableResults.Columns.Add("SessionRecording").DataType = GetType(Boolean)

		' The provider prefix is joined to the configured connection string. The Using block
		' closes and disposes the connection on exit, even after an exception.
		Using _Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

			_Connection.Open()

			sql = "SELECT Hosts.*, SiteLocations.SiteLocation "
			sql += "FROM [Hosts] "
			' The outer join keeps hosts that have no matching site record. For those hosts
			' SiteLocation comes back as DBNull.
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
			' Folder = 0 selects only actual hosts and leaves out folder entries in the same
			' table.
			sql += "WHERE (Hosts.Folder = 0)  "

			' The ? marker is positional. OLE DB ignores parameter names, so the value added below
			' binds only by its order.
			If SiteID <> "" Then sql += "AND (Hosts.SiteID = ?) "

			sql += "ORDER BY Hosts.HostName"

			Dim _Command As New OleDbCommand(sql, _Connection)
			' A timeout of 0 lets the command wait with no time limit, so large reports are not
			' cut off.
			_Command.CommandTimeout = 0

			If SiteID <> "" Then _Command.Parameters.AddWithValue("SiteID", SiteID)

			Dim _Reader As OleDbDataReader = _Command.ExecuteReader

			If _Reader.HasRows Then

				Do While _Reader.Read

					' Site ID "0" is reported as "Internal". Any other ID takes the joined site
					' name; when no site record matched, DBNull.ToString gives an empty string.
					If _Reader("SiteID").ToString = "0" Then _SiteLocation = "Internal" Else _SiteLocation = _Reader("SiteLocation").ToString

					' The stored flag means unmanaged, so it is inverted. Only the text "False"
					' counts as managed; a null flag gives "" and so reports the host as
					' unmanaged.
					If _Reader("Unmanaged").ToString = "False" Then _Managed = True Else _Managed = False

					_DatatableResults.Rows.Add(_Reader("HostID"), _
																		 _Reader("HostName").ToString, _
																		 _Reader("HostType").ToString, _
																		 _Reader("OperatingSystem"), _
																		 _Reader("SQLInstanceName").ToString, _
																		 _Reader("DatabasePortNumber").ToString, _
																		 _Reader("RemoteConnectionType").ToString, _
																		 _Reader("RemoteConnectionPortNumber").ToString, _
																		 _Reader("RemoteConnectionParameters").ToString, _
																		 _Managed, _
																		 _Reader("Tag").ToString, _
																		 _Reader("HeartbeatHour"), _
																		 _Reader("HeartbeatMinute"), _
																		 _Reader("HeartbeatStatus"), _
																		 _Reader("HeartbeatSuccess"), _
																		 _SiteLocation, _
																		 _Reader("InternalIP").ToString, _
																		 _Reader("ExternalIP").ToString, _
																		 _Reader("MACAddress").ToString, _
																	   _Reader("VirtualMachine"), _
																		 _Reader("VirtualMachineType").ToString, _
																		 _Reader("Notes").ToString, _
																		 _Reader("Title").ToString, _
																		 _Reader("DatabaseServerType").ToString, _
																		 _Reader("SessionRecording").ToString)
				Loop

			End If

			' The reader is disposed before its command, and the connection is left to the Using
			' block. Each function's connection is therefore free again before the next report
			' runs.
			_Reader.Dispose()
			_Command.Dispose()

		End Using


		Return _DatatableResults

	End Function


	''' <summary>
	''' Lists the users who hold permissions on host folders. Each permission is expanded into one
	''' row per user, whether granted directly, through a security group, or to everyone, optionally
	''' for one site.
	''' </summary>
	Public Shared Function HostFolderPermissionsReport(SiteID As String) As DataTable

		Dim sql As String = ""
		Dim _SiteLocation As String = ""

		Dim _DatatableResults As New DataTable
		' The FolderID and FolderName columns receive HostID and HostName below, because host
		' folders are rows in the Hosts table marked with Folder = 1.
		_DatatableResults.Columns.Add("FolderID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("TreePath")
		_DatatableResults.Columns.Add("FolderName")
		_DatatableResults.Columns.Add("HostType")
		_DatatableResults.Columns.Add("PropagatePermissions").DataType = GetType(Boolean)
		_DatatableResults.Columns.Add("OperatingSystem")
		_DatatableResults.Columns.Add("DatabaseServerType")
		_DatatableResults.Columns.Add("HostNameMatch")
		_DatatableResults.Columns.Add("TagMatch")
		_DatatableResults.Columns.Add("UserID")
		_DatatableResults.Columns.Add("UserWithPermissions")
		_DatatableResults.Columns.Add("SecurityGroupName")
		_DatatableResults.Columns.Add("SiteLocation")

		Using _Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

			_Connection.Open()

			' The REPLACE collapses the double backslash that appears when the stored path already
			' ends in one. For example, TreePath "\" and name "Servers" give "\\Servers", which
			' becomes "\Servers".
			sql = "SELECT Hosts.HostID, Hosts.HostName, REPLACE(Hosts.TreePath + '\' + Hosts.HostName, '\\', '\') AS CombinedTreePath, Hosts.HostType, Hosts.PropagatePermissions, Hosts.OperatingSystem, Hosts.DatabaseServerType, Hosts.HostNameMatch, Hosts.TagMatch, "
			' The first part covers direct user grants. It returns an empty group name so that its
			' columns line up with the two parts that follow.
			sql += "UserAccounts.UserID, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, '' AS SecurityGroupName, Hosts.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [HostsACL] "
			sql += "INNER JOIN [UserAccounts] ON HostsACL.UserID = UserAccounts.UserID "
			sql += "INNER JOIN [Hosts] ON Hosts.HostID = HostsACL.HostID "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
			sql += "WHERE (Hosts.Folder = 1) "
			If SiteID <> "" Then sql += "AND (Hosts.SiteID = ?) "
			' UNION also removes duplicate rows, so a user granted the same folder the same way
			' twice appears once. Rows that differ only in group name are all kept.
			sql += "UNION "
			sql += "SELECT Hosts.HostID, Hosts.HostName, REPLACE(Hosts.TreePath + '\' + Hosts.HostName, '\\', '\') AS CombinedTreePath, Hosts.HostType, Hosts.PropagatePermissions, Hosts.OperatingSystem, Hosts.DatabaseServerType, Hosts.HostNameMatch, Hosts.TagMatch, "
			sql += "UserAccounts.UserID, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, SecurityGroups.SecurityGroupName, Hosts.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [HostsACL] "
			' The second part expands group grants: each member of the granted group becomes its
			' own row, carrying the group's name.
			sql += "INNER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = HostsACL.SecurityGroupID "
			sql += "INNER JOIN [Hosts] ON Hosts.HostID = HostsACL.HostID "
			sql += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
			sql += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
			sql += "WHERE (Hosts.Folder = 1) "
			If SiteID <> "" Then sql += "AND (Hosts.SiteID = ?) "
			sql += "UNION "
			sql += "SELECT Hosts.HostID, Hosts.HostName, REPLACE(Hosts.TreePath + '\' + Hosts.HostName, '\\', '\') AS CombinedTreePath, Hosts.HostType, Hosts.PropagatePermissions, Hosts.OperatingSystem, Hosts.DatabaseServerType, Hosts.HostNameMatch, Hosts.TagMatch, "
			sql += "UserAccounts.UserID, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, 'All Users and Security Groups' AS SecurityGroupName, Hosts.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [HostsACL] "
			sql += "INNER JOIN [Hosts] ON Hosts.HostID = HostsACL.HostID "
			' This join has no real key. Every user account with a non-empty ID is paired with
			' each grant made to "everyone", so the report lists every user under that grant.
			sql += "LEFT OUTER JOIN [UserAccounts] ON UserAccounts.UserID <> '' "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
			' Grants where both the user and the group are '0' stand for all users and security
			' groups. That is why this part needs no user or group join.
			sql += "WHERE (Hosts.Folder = 1) AND (HostsACL.UserID = '0') AND (HostsACL.SecurityGroupID = '0') "
			If SiteID <> "" Then sql += "AND (Hosts.SiteID = ?) "
			' The single ORDER BY sorts the combined UNION result, so rows from all three parts
			' are mixed by path and then by name.
			sql += "ORDER BY CombinedTreePath, Hosts.HostName"

			Dim _Command As New OleDbCommand(sql, _Connection)
			_Command.CommandTimeout = 0

			' Each of the three union parts carries its own ? marker, and markers bind by
			' position. All three values are therefore added, in order, whenever the filter text
			' was appended.
			If SiteID <> "" Then
				_Command.Parameters.AddWithValue("SiteID", SiteID)
				_Command.Parameters.AddWithValue("SiteID2", SiteID)
				_Command.Parameters.AddWithValue("SiteID3", SiteID)
			End If

			Dim _Reader As OleDbDataReader = _Command.ExecuteReader

			If _Reader.HasRows Then

				Do While _Reader.Read

					' Applies the same "Internal" rule for site 0 as the hosts report.
					If _Reader("SiteID").ToString = "0" Then _SiteLocation = "Internal" Else _SiteLocation = _Reader("SiteLocation").ToString

					_DatatableResults.Rows.Add(_Reader("HostID"), _
																		 _Reader("CombinedTreePath").ToString, _
																		 _Reader("HostName").ToString, _
																		 _Reader("HostType").ToString, _
																		 _Reader("PropagatePermissions"), _
																		 _Reader("OperatingSystem"), _
																		 _Reader("DatabaseServerType").ToString, _
																		 _Reader("HostNameMatch").ToString, _
																		 _Reader("TagMatch").ToString, _
																		 _Reader("UserID").ToString, _
																		 _Reader("UserWithPermissions").ToString, _
																		 _Reader("SecurityGroupName").ToString, _
																		 _SiteLocation)
				Loop

			End If

			_Reader.Dispose()
			_Command.Dispose()

		End Using

		Return _DatatableResults

	End Function


	''' <summary>
	''' Lists the documents attached to password folders, excluding private lists, sorted by folder
	''' path and then document name. The raw file size is passed through Common.ConvertFileSize
	''' before it is stored.
	''' </summary>
	Public Shared Function PasswordFolderDocumentsReport(SiteID As String) As DataTable

		Dim sql As String = ""
		Dim _SiteLocation As String = ""

		Dim _DatatableResults As New DataTable
		_DatatableResults.Columns.Add("FolderID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("TreePath")
		_DatatableResults.Columns.Add("FolderName")
		_DatatableResults.Columns.Add("DocumentID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("DocumentName")
		_DatatableResults.Columns.Add("DocumentDescription")
		_DatatableResults.Columns.Add("Modified").DataType = GetType(DateTime)
		_DatatableResults.Columns.Add("ModifiedBy")
		_DatatableResults.Columns.Add("FileSize")

		Using _Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

			_Connection.Open()

			' Folders are stored in the PasswordLists table, so the list ID is aliased to
			' FolderID. The same REPLACE path rule as for host folders builds the full path.
			sql = "SELECT PasswordListDocuments.DocumentID, PasswordLists.PasswordListID AS FolderID, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, PasswordLists.PasswordList, PasswordListDocuments.DocumentName, PasswordListDocuments.DocumentDescription, "
			sql += "PasswordListDocuments.Modified, PasswordListDocuments.ModifiedBy, PasswordListDocuments.FileSize, PasswordLists.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [PasswordListDocuments] "
			sql += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListDocuments.PasswordListID "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
			' Folder = 1 restricts this report to folder entries; PrivatePasswordList = 0 leaves
			' out private lists.
			sql += "WHERE (PasswordLists.Folder = 1) AND (PasswordLists.PrivatePasswordList = 0) "

			If SiteID <> "" Then sql += "AND (PasswordLists.SiteID = ?) "

			sql += "ORDER BY CombinedTreePath, PasswordListDocuments.DocumentName"

			Dim _Command As New OleDbCommand(sql, _Connection)
			_Command.CommandTimeout = 0

			If SiteID <> "" Then _Command.Parameters.AddWithValue("SiteID", SiteID)

			Dim _Reader As OleDbDataReader = _Command.ExecuteReader

			If _Reader.HasRows Then

				Do While _Reader.Read

					If _Reader("SiteID").ToString <> "0" Then _SiteLocation = _Reader("SiteLocation").ToString

					' The row values follow the nine column definitions above in order. The site
					' columns read by the query are not part of this table's schema.
					_DatatableResults.Rows.Add(_Reader("FolderID"), _
																		 _Reader("CombinedTreePath").ToString, _
																		 _Reader("PasswordList").ToString, _
																		 _Reader("DocumentID"), _
																		 _Reader("DocumentName").ToString, _
																		 _Reader("DocumentDescription"), _
																		 _Reader("Modified"), _
																		 _Reader("ModifiedBy").ToString, _
																		 Common.ConvertFileSize(_Reader("FileSize").ToString))
				Loop

			End If

			_Reader.Dispose()
			_Command.Dispose()

		End Using

		Return _DatatableResults

	End Function


	''' <summary>
	''' Same shape as the folder documents report, but for documents attached to password lists
	''' themselves, selected with Folder = 0.
	''' </summary>
	Public Shared Function PasswordListDocumentsReport(SiteID As String) As DataTable

		Dim sql As String = ""
		Dim _SiteLocation As String = ""

		Dim _DatatableResults As New DataTable
		_DatatableResults.Columns.Add("PasswordListID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("TreePath")
		_DatatableResults.Columns.Add("PasswordList")
		_DatatableResults.Columns.Add("DocumentID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("DocumentName")
		_DatatableResults.Columns.Add("DocumentDescription")
		_DatatableResults.Columns.Add("Modified").DataType = GetType(DateTime)
		_DatatableResults.Columns.Add("ModifiedBy")
		_DatatableResults.Columns.Add("FileSize")

		Using _Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

			_Connection.Open()

			sql = "SELECT PasswordListDocuments.DocumentID, PasswordLists.PasswordListID, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, PasswordLists.PasswordList, PasswordListDocuments.DocumentName, PasswordListDocuments.DocumentDescription, "
			sql += "PasswordListDocuments.Modified, PasswordListDocuments.ModifiedBy, PasswordListDocuments.FileSize, PasswordLists.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [PasswordListDocuments] "
			sql += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListDocuments.PasswordListID "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
			' Folder = 0 picks list entries rather than folders. Together with the folder report,
			' this splits documents between the two kinds of PasswordLists row.
			sql += "WHERE (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) "

			If SiteID <> "" Then sql += "AND (PasswordLists.SiteID = ?) "

			sql += "ORDER BY CombinedTreePath, PasswordListDocuments.DocumentName"

			Dim _Command As New OleDbCommand(sql, _Connection)
			_Command.CommandTimeout = 0

			If SiteID <> "" Then _Command.Parameters.AddWithValue("SiteID", SiteID)

			Dim _Reader As OleDbDataReader = _Command.ExecuteReader

			If _Reader.HasRows Then

				Do While _Reader.Read

					If _Reader("SiteID").ToString <> "0" Then _SiteLocation = _Reader("SiteLocation").ToString

					_DatatableResults.Rows.Add(_Reader("PasswordListID"), _
																		 _Reader("CombinedTreePath").ToString, _
																		 _Reader("PasswordList").ToString, _
																		 _Reader("DocumentID"), _
																		 _Reader("DocumentName").ToString, _
																		 _Reader("DocumentDescription"), _
																		 _Reader("Modified"), _
																		 _Reader("ModifiedBy").ToString, _
																		 Common.ConvertFileSize(_Reader("FileSize").ToString))
				Loop

			End If

			_Reader.Dispose()
			_Command.Dispose()

		End Using

		Return _DatatableResults

	End Function


	''' <summary>
	''' Lists the documents attached to individual password records. Each row carries the record's
	''' list, title, user name and account type, and the file size is converted through
	''' Common.ConvertFileSize.
	''' </summary>
	Public Shared Function PasswordRecordDocumentsReport(SiteID As String) As DataTable

		Dim sql As String = ""
		Dim _SiteLocation As String = ""

		Dim _DatatableResults As New DataTable
		_DatatableResults.Columns.Add("PasswordListID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("TreePath")
		_DatatableResults.Columns.Add("PasswordList")
		_DatatableResults.Columns.Add("PasswordID")
		_DatatableResults.Columns.Add("Title")
		_DatatableResults.Columns.Add("UserName")
		_DatatableResults.Columns.Add("AccountType")
		_DatatableResults.Columns.Add("DocumentID").DataType = GetType(Integer)
		_DatatableResults.Columns.Add("DocumentName")
		_DatatableResults.Columns.Add("DocumentDescription")
		_DatatableResults.Columns.Add("Modified").DataType = GetType(DateTime)
		_DatatableResults.Columns.Add("ModifiedBy")
		_DatatableResults.Columns.Add("FileSize")

		Using _Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

			_Connection.Open()

			sql = "SELECT PasswordDocuments.DocumentID, PasswordLists.PasswordListID, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, PasswordLists.PasswordList, Passwords.PasswordID, Passwords.Title, Passwords.UserName, AccountTypes.AccountType, "
			sql += "PasswordDocuments.DocumentName, PasswordDocuments.DocumentDescription, PasswordDocuments.Modified, PasswordDocuments.ModifiedBy, PasswordDocuments.FileSize, PasswordLists.SiteID, SiteLocations.SiteLocation "
			sql += "FROM [PasswordDocuments] "
			' Inner joins drop any document whose password record or list no longer exists. The
			' outer join on account types keeps records that have no type, which then show an
			' empty AccountType.
			sql += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordDocuments.PasswordID "
			sql += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
			sql += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
			sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
			' No Folder filter is applied here, because documents belong to password records
			' rather than to a list or folder entry. Only private lists are excluded.
			sql += "WHERE (PasswordLists.PrivatePasswordList = 0) "

			If SiteID <> "" Then sql += "AND (PasswordLists.SiteID = ?) "

			sql += "ORDER BY CombinedTreePath, PasswordDocuments.DocumentName"

			Dim _Command As New OleDbCommand(sql, _Connection)
			_Command.CommandTimeout = 0

			If SiteID <> "" Then _Command.Parameters.AddWithValue("SiteID", SiteID)

			Dim _Reader As OleDbDataReader = _Command.ExecuteReader

			If _Reader.HasRows Then

				Do While _Reader.Read

					If _Reader("SiteID").ToString <> "0" Then _SiteLocation = _Reader("SiteLocation").ToString

					' The thirteen values must stay in the same order as the thirteen columns
					' defined above. PasswordID is passed as text to match its untyped column.
					_DatatableResults.Rows.Add(_Reader("PasswordListID"), _
																		 _Reader("CombinedTreePath").ToString, _
																		_Reader("PasswordList").ToString, _
																		_Reader("PasswordID").ToString, _
																		_Reader("Title").ToString, _
																		_Reader("UserName").ToString, _
																		_Reader("AccountType").ToString, _
																		_Reader("DocumentID"), _
																		_Reader("DocumentName").ToString, _
																		_Reader("DocumentDescription"), _
																		_Reader("Modified"), _
																		_Reader("ModifiedBy").ToString, _
																		Common.ConvertFileSize(_Reader("FileSize").ToString))

				Loop

			End If

			_Reader.Dispose()
			_Command.Dispose()

		End Using

		Return _DatatableResults

	End Function


End Class
