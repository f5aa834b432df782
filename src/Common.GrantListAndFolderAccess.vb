' Creates, updates and spreads access-control rows in the PasswordListsACL table for user accounts
' and security groups on password lists and folders. CopyPermissions reads an existing ACL, from
' either a list or a template, and replays each row through GrantListAccess. GrantListAccess
' inserts the row. For a list target it then synchronizes folder access, queues notification
' emails and writes an audit entry. GrantFolderAccess and ModifyFolderAccess only write the row.
' The two Propagate methods walk the nodes nested under a folder and send each child to a folder
' handler or a list handler based on its Folder column. Every insert and update stores a GUID
' column computed as an HMAC over the same values it writes, so those values and the hash inputs
' have to stay in step.
Imports System.Web
Imports System.Data.OleDb
Imports System.IO
Imports System.Configuration
Imports Ais.Net.Radius
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Web.Optimization
Imports Newtonsoft.Json
Imports System.Web.Mvc
Imports System.Net.Http
Imports System.Web.Http
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Net.Mail

Partial Public Class Common
    Inherits System.Web.Http.ApiController

	''' <summary>
	''' Copies every ACL row from the source into the target, one GrantListAccess call per row.
	''' Private-list is always passed as False. Each call opens its own connection, so a failure
	''' part-way leaves the earlier rows already inserted.
	''' </summary>
	Public Shared Sub CopyPermissions(FromPasswordListID As Integer, ToPasswordListID As Integer, PasswordList As String, IsFolder As Boolean, CopyFromTemplate As Boolean, MyReason As String)
		Dim objDataTable As New DataTable

		' CopyFromTemplate picks which table the source ACL is read from. FromPasswordListID is
		' then read as a template ID rather than a list ID.
		If Not CopyFromTemplate Then
			objDataTable = QueryPasswordListsACL(FromPasswordListID)
		Else
			objDataTable = QueryPasswordListTemplatesACL(FromPasswordListID)
		End If

		For Each objRow As DataRow In objDataTable.Rows

			' A row with an empty SecurityGroupID is a user grant. A group row whose
			' ADSecurityGroup is True becomes an Active Directory group. Any other group row is
			' treated as a local group. The member-type strings must match the ones
			' GrantListAccess tests for.
			If objRow("SecurityGroupID").ToString = "" Then
				GrantListAccess("User Account", objRow("UserID"), ToPasswordListID, PasswordList, "", objRow("Permissions"), objRow("AccessExpiresAt").ToString, objRow("AccessNotes").ToString, objRow("MobileAccess"), IsFolder, False, MyReason)
			ElseIf objRow("SecurityGroupID").ToString <> "" And objRow("ADSecurityGroup") = True Then
				GrantListAccess("Active Directory Security Group", objRow("SecurityGroupID"), ToPasswordListID, PasswordList, objRow("UserSecurityGroup"), objRow("Permissions"), objRow("AccessExpiresAt").ToString, objRow("AccessNotes").ToString, objRow("MobileAccess"), IsFolder, False, MyReason)
			Else
				GrantListAccess("Local Security Group", objRow("SecurityGroupID"), ToPasswordListID, PasswordList, objRow("UserSecurityGroup"), objRow("Permissions"), objRow("AccessExpiresAt").ToString, objRow("AccessNotes").ToString, objRow("MobileAccess"), IsFolder, False, MyReason)
			End If

		Next
		' Only the table is released here; the per-row work inside GrantListAccess manages its own
		' connections.
		objDataTable.Dispose()

	End Sub

	''' <summary>
	''' Inserts one ACL row. For a list (IsFolder False) it then resyncs folder access, emails the
	''' affected users and audits the grant. MemberType "User Account" selects the user path; any
	''' other string is handled as a security group.
	''' </summary>
	Public Shared Sub GrantListAccess(MemberType As String, IDValue As String, PasswordListID As integer, PasswordList As String, SecurityGroupName As String, Permission As String, AccessExpiresAt As String, AccessNotes As String, MobileAccess As Boolean, IsFolder As Boolean, PrivatePasswordList As Boolean, MyReason As String)

		Dim strQuery As String = ""
		' Both start as database NULL. GroupID is never reassigned, so it fills whichever of
		' UserID or SecurityGroupID the member type does not use.
		Dim AccessExpires As Object = DBNull.Value
		Dim GroupID As Object = DBNull.Value

		' An empty string means no expiry and stays NULL. Any other value is converted with CType.
		' A string that cannot become a Date throws here, before any database work.
		If AccessExpiresAt <> "" Then
			AccessExpires = CType(AccessExpiresAt, Date)
		End If

		'_____________________________________________________________________________________________
		' Ok give the member directly access to the database
		Dim PasswordstateADConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
		' This command has an empty query. Each branch below replaces it with the real INSERT.
		Dim PasswordstateADCmd As New OleDbCommand(strQuery, PasswordstateADConnection)

		If MemberType = "User Account" Then

			' OLE DB binds "?" placeholders by position, not by name. The AddWithValue calls must
			' therefore follow the column order of this INSERT exactly.
			strQuery = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, AccessNotes, MobileAccess) "
			strQuery = strQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", Permission)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", GroupID)
			' User IDs are stored lowercased, and the same lowercased form feeds the hash below.
			PasswordstateADCmd.Parameters.AddWithValue("UserID", LCase(IDValue))
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("AccessExpiresAt", AccessExpires)
			' The hash input is a plain concatenation, with Booleans rendered as True or False.
			' For example, user "JSmith", list 42, permission "V", not private, mobile allowed
			' gives "jsmith42VFalseTrue".
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( LCase(IDValue) & PasswordListID & Permission & PrivatePasswordList & MobileAccess))

			' Non-empty notes get a line break and an API marker appended. The result is cut to
			' 8000 characters, so a very long note loses the end of the marker. Empty notes stay
			' empty.
			If AccessNotes <> "" Then
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes & vbCrLf & " (Added by Web API Account - WebAPI)", 8000))
			Else
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes, 8000))
			End If

			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", MobileAccess)

		Else

			' In the group path the ID goes into SecurityGroupID and UserID is NULL. The hash uses
			' the ID exactly as passed, without lowercasing.
			strQuery = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, AccessNotes, MobileAccess) "
			strQuery = strQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", Permission)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", IDValue)
			PasswordstateADCmd.Parameters.AddWithValue("UserID", GroupID)
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("AccessExpiresAt", AccessExpires)
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( IDValue & PasswordListID & Permission & PrivatePasswordList & MobileAccess))

			If AccessNotes <> "" Then
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes & vbCrLf & " (Added by Web API Account - WebAPI)", 8000))
			Else
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes, 8000))
			End If

			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", MobileAccess)

		End If

		' The Finally disposes the command and connection even if the insert fails. The exception
		' still propagates, so no sync, email or audit follows a failed insert.
		Try
			PasswordstateADConnection.Open()
			PasswordstateADCmd.ExecuteNonQuery()
			PasswordstateADConnection.Close()
		Finally
			PasswordstateADCmd.Dispose()
			PasswordstateADConnection.Dispose()
		End Try

		' Folder targets stop here. Only list targets are synchronized, notified and audited.
		If Not IsFolder Then
			' Runs after the insert has been committed, so the synchronization sees the new row.
			SynchronizeFolderAccess(PasswordListID)

			Dim AuditDetails As String = ""
			Dim PermissionWording As String = ""

			' Maps the one-letter permission code to wording for emails and audit text. Any other
			' code leaves the wording empty.
			Select Case Permission
				Case "G"
					PermissionWording = "Guest Access"
				Case "V"
					PermissionWording = "View Access"
				Case "M"
					PermissionWording = "Modify Access"
				Case "A"
					PermissionWording = "List Administrator Access"
			End Select

			Dim reader As OleDbDataReader

			' The lookup uses IDValue as passed, while the insert stored it lowercased. If no
			' account row is found, the grant stays in place but no email or audit entry is
			' produced.
			If MemberType = "User Account" Then
				PasswordstateADConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
				PasswordstateADConnection.Open()
				strQuery = "SELECT FirstName, Surname, EmailAddress "
				strQuery = strQuery & "FROM [UserAccounts] "
				strQuery = strQuery & "WHERE UserID = ?"
				PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
				PasswordstateADCmd.Parameters.AddWithValue("@UserID", IDValue)
				reader = PasswordstateADCmd.ExecuteReader()
				If reader.HasRows Then

					While reader.Read()

						QueueEmail("Access to Password List Granted", IDValue, reader("EmailAddress").ToString, reader("FirstName").ToString, PasswordList, "", PermissionWording, AccessExpires.ToString, "", "", PasswordListID, "", "Passwordstate", "Web API")

						' One audit entry is built per matching account row, naming the user and
						' the permission wording.
						AuditDetails = "Added by Web API Account (WebAPI) granted " & reader("FirstName").ToString() & " " & reader("Surname").ToString() & " " & PermissionWording & " to the Password List called '" & PasswordList & "'"

						' Keeps the sentence ending in exactly one full stop. Notes "Project work"
						' give "... - Reason: Project work." while "Done." is left as it is.
						If AccessNotes <> "" Then
							AuditDetails = AuditDetails & " - Reason: " & AccessNotes
							If Right(AccessNotes, 1) <> "." Then
								AuditDetails &= "."
							End If
						Else
							AuditDetails &= "."
						End If

						' The caller's reason is appended as a separate sentence after the notes.
						If MyReason <> "" Then
							AuditDetails &= " Reason = " & MyReason & "."
						End If

						AddAuditing("Access Granted", AuditDetails, PasswordListID, 0, SearchTypeEnum.PasswordListID, "", "WebAPI", "Web API", "Account")

					End While

				End If
				reader.Dispose()
				PasswordstateADCmd.Dispose()
				PasswordstateADConnection.Dispose()
			Else

				' Finds the members of the group through the ACL rows for this group on this list.
				' This includes the row just inserted. Each joined row produces one email.
				PasswordstateADConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
				PasswordstateADConnection.Open()
				strQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
				strQuery = strQuery & "FROM [SecurityGroupsMembership] "
				strQuery = strQuery & "INNER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
				strQuery = strQuery & "INNER JOIN PasswordListsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
				strQuery = strQuery & "WHERE (PasswordListsACL.SecurityGroupID = ?) AND (PasswordListsACL.PasswordListID = ?) AND (PasswordListsACL.SecurityGroupID IS NOT NULL)"
				PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
				PasswordstateADCmd.Parameters.AddWithValue("@SecurityGroupID", IDValue)
				PasswordstateADCmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
				reader = PasswordstateADCmd.ExecuteReader()
				If reader.HasRows Then
					While reader.Read()
						QueueEmail("Access to Password List Granted", reader("UserID"), reader("EmailAddress").ToString, reader("FirstName").ToString, PasswordList, "", PermissionWording, AccessExpires.ToString, "", "", PasswordListID, "", "Passwordstate", "Web API")
					End While
				End If

				' A single audit entry covers the whole group, however many members it has. It is
				' written even when the member query returns nothing.
				AuditDetails = "Added by Web API Account (WebAPI) granted " & PermissionWording & " for the Security Group '" & SecurityGroupName & "' to the Password List called '" & PasswordList & "'"

				If AccessNotes <> "" Then
					AuditDetails = AuditDetails & " - Reason: " & AccessNotes
					If Right(AccessNotes, 1) <> "." Then
						AuditDetails &= "."
					End If
				Else
					AuditDetails &= "."
				End If

				If MyReason <> "" Then
					AuditDetails &= " Reason = " & MyReason & "."
				End If

				AddAuditing("Access Granted", AuditDetails, PasswordListID, 0, SearchTypeEnum.PasswordListID, "", "WebAPI", "Web API", "Account")
				' The reader is disposed before its command and connection, matching the order
				' used in the user path.
				reader.Dispose()
				PasswordstateADCmd.Dispose()
				PasswordstateADConnection.Dispose()
			End If

		End If
		'_____________________________________________________________________________________________

	End Sub

	''' <summary>
	''' Inserts one ACL row only: no folder sync, email or audit. Private-list is fixed at False and
	''' mobile access comes from the system default rather than a parameter.
	''' </summary>
	Public Shared Sub GrantFolderAccess(MemberType As String, IDValue As String, PasswordListID As integer, PasswordList As String, SecurityGroupName As String, Permission As String, AccessExpiresAt As String, AccessNotes As String)

		Dim PrivatePasswordList As Boolean = False
		Dim strQuery As String = ""
		Dim AccessExpires As Object = DBNull.Value
		Dim GroupID As Object = DBNull.Value

		' Same expiry rule as GrantListAccess: empty means NULL, anything else must convert to a
		' Date.
		If AccessExpiresAt <> "" Then
			AccessExpires = CType(AccessExpiresAt, Date)
		End If

		'_____________________________________________________________________________________________
		' Ok give the member directly access to the database
		Dim PasswordstateADConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
		Dim PasswordstateADCmd As New OleDbCommand(strQuery, PasswordstateADConnection)

		If MemberType = "User Account" Then

			strQuery = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, AccessNotes, MobileAccess) "
			strQuery = strQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", Permission)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", GroupID)
			PasswordstateADCmd.Parameters.AddWithValue("UserID", LCase(IDValue))
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("AccessExpiresAt", AccessExpires)
			' The hash uses the same system default that is written to MobileAccess below, so the
			' stored GUID matches the stored flag.
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( LCase(IDValue) & PasswordListID & Permission & PrivatePasswordList & SystemSettings.MobileAccessPermissionsDefault))

			' Unlike GrantListAccess, the marker is appended with a space rather than a line
			' break, then cut to 8000 characters.
			If AccessNotes <> "" Then
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes & " (Added by Web API Account - WebAPI)", 8000))
			Else
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes, 8000))
			End If

			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", SystemSettings.MobileAccessPermissionsDefault)

		Else

			strQuery = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, AccessNotes, MobileAccess) "
			strQuery = strQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", Permission)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", IDValue)
			PasswordstateADCmd.Parameters.AddWithValue("UserID", GroupID)
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("AccessExpiresAt", AccessExpires)
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( IDValue & PasswordListID & Permission & PrivatePasswordList & SystemSettings.MobileAccessPermissionsDefault))

			If AccessNotes <> "" Then
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes & " (Added by Web API Account - WebAPI)", 8000))
			Else
				PasswordstateADCmd.Parameters.AddWithValue("AccessNotes", Left(AccessNotes, 8000))
			End If

			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", SystemSettings.MobileAccessPermissionsDefault)

		End If

		Try
			PasswordstateADConnection.Open()
			PasswordstateADCmd.ExecuteNonQuery()
			PasswordstateADConnection.Close()
		Finally
			PasswordstateADCmd.Dispose()
			PasswordstateADConnection.Dispose()
		End Try

	End Sub

	''' <summary>
	''' Rewrites permission, mobile access, member columns, list ID and GUID for the matching row.
	''' ExecuteNonQuery's count is ignored, so a member with no row on this list is silently left
	''' without access.
	''' </summary>
	Public Shared Sub ModifyFolderAccess(strMemberType As String, strIDValue As String, intPasswordListID As Integer, strPasswordList As String, strSecurityGroupName As String, strPermission As String, MobileAccess As Boolean)

		Dim PrivatePasswordList As Boolean = False
		Dim strQuery As String = ""

		'_____________________________________________________________________________________________
		' Ok give the member directly access to the database
		Dim PasswordstateADConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
		Dim PasswordstateADCmd As New OleDbCommand(strQuery, PasswordstateADConnection)

		If strMemberType = "User Account" Then

			' There are eight positional placeholders: six SET values, then the two WHERE values.
			' That is why PasswordListID and UserID are each added twice, in that order.
			strQuery = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (PasswordListID = ?) AND (UserID = ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", strPermission)
			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", MobileAccess)
			' Setting SecurityGroupID to NULL keeps the row a pure user grant even if it held a
			' group before.
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
			PasswordstateADCmd.Parameters.AddWithValue("UserID", LCase(strIDValue))
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
			' The GUID is rebuilt from the new permission and mobile flag, with private-list fixed
			' at False. The new hash therefore matches the new column values.
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( LCase(strIDValue) & intPasswordListID & strPermission & PrivatePasswordList & MobileAccess))
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
			' The WHERE clause uses the ID as passed, while the SET clause writes the lowercased
			' form.
			PasswordstateADCmd.Parameters.AddWithValue("UserID", strIDValue)

		Else

			' The group update mirrors the user one, keyed on SecurityGroupID and forcing UserID
			' to NULL.
			strQuery = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"
			PasswordstateADCmd = New OleDbCommand(strQuery, PasswordstateADConnection)
			PasswordstateADCmd.Parameters.AddWithValue("Permissions", strPermission)
			PasswordstateADCmd.Parameters.AddWithValue("MobileAccess", MobileAccess)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", strIDValue)
			PasswordstateADCmd.Parameters.AddWithValue("UserID", DBNull.Value)
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash( strIDValue & intPasswordListID & strPermission & PrivatePasswordList & MobileAccess))
			PasswordstateADCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
			PasswordstateADCmd.Parameters.AddWithValue("SecurityGroupID", strIDValue)

		End If

		' Same pattern as the inserts: the Finally always disposes, and failures propagate to the
		' caller.
		Try
			PasswordstateADConnection.Open()
			PasswordstateADCmd.ExecuteNonQuery()
			PasswordstateADConnection.Close()
		Finally
			PasswordstateADCmd.Dispose()
			PasswordstateADConnection.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Pushes a changed folder permission down to every nested node except the folder itself. Child
	''' folders go to the folder-propagation modifier; password lists also receive MyReason. A
	''' MemberType other than the three known strings makes the loop do nothing.
	''' </summary>
	Public Shared Sub PropagateFolderModifyPermissions(MemberType As String, PasswordListID As String, IDValue As String, SecurityGroupName As String, NewPermission As String, MobileAccess As String, MyReason As String)
		Dim TheDataTable As New DataTable

		' The empty second argument is passed unchanged. The result is expected to include the
		' starting folder, which the loop then skips.
		TheDataTable = CFP_QueryNestedNodesToProcess(PasswordListID, "")

		For Each row As DataRow In TheDataTable.Rows

			' The comparison is late-bound between the row value and the string ID. Only the
			' starting node is excluded, and every descendant is processed.
			If (row("PasswordListID") <> PasswordListID) Then

				' The Folder column is compared as text, so only a value that renders as "True"
				' counts as a folder.
				If row("Folder").ToString = "True" Then

					Select Case MemberType
						Case "User Account"
							ModifyFolderAccess_FromFolderPropagation("User Account", IDValue, row("PasswordListID"), row("PasswordList"), "", NewPermission, MobileAccess)
						Case "Active Directory Security Group"
							ModifyFolderAccess_FromFolderPropagation("Active Directory Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, NewPermission, MobileAccess)
						Case "Local Security Group"
							ModifyFolderAccess_FromFolderPropagation("Local Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, NewPermission, MobileAccess)
					End Select

				Else

					Select Case MemberType
						Case "User Account"
							ModifyListAccess_FromFolderPropagation("User Account", IDValue, row("PasswordListID"), row("PasswordList"), "", NewPermission, MobileAccess, MyReason)
						Case "Active Directory Security Group"
							ModifyListAccess_FromFolderPropagation("Active Directory Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, NewPermission, MobileAccess, MyReason)
						Case "Local Security Group"
							ModifyListAccess_FromFolderPropagation("Local Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, NewPermission, MobileAccess, MyReason)
					End Select

				End If

			End If

		Next

		' Clears the rows and drops the reference once propagation finishes; nothing is returned
		' to the caller.
		TheDataTable.Clear()
		TheDataTable.Dispose()
		TheDataTable = Nothing

	End Sub

	''' <summary>
	''' Removes a member's access from every node nested under the folder except the folder itself.
	''' It uses the same dispatch as the modify propagation, with no reason passed to folders.
	''' </summary>
	Public Shared Sub PropagateFolderDeletePermissions(MemberType As String, PasswordListID As String, IDValue As String, SecurityGroupName As String, CurrentPermission As String, MyReason As String)
		Dim TheDataTable As New DataTable

		' The same nested-node query as the modify path, so both propagations cover the same set
		' of descendants.
		TheDataTable = CFP_QueryNestedNodesToProcess(PasswordListID, "")

		For Each row As DataRow In TheDataTable.Rows

			If (row("PasswordListID") <> PasswordListID) Then

				If row("Folder").ToString = "True" Then

					Select Case MemberType
						Case "User Account"
							RemoveFolderAccess_FromFolderPropagation("User Account", IDValue, row("PasswordListID"), row("PasswordList"), "", CurrentPermission)
						Case "Active Directory Security Group"
							RemoveFolderAccess_FromFolderPropagation("Active Directory Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, CurrentPermission)
						Case "Local Security Group"
							RemoveFolderAccess_FromFolderPropagation("Local Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, CurrentPermission)
					End Select

				Else

					Select Case MemberType
						Case "User Account"
							RemoveListAccess_FromFolderPropagation("User Account", IDValue, row("PasswordListID"), row("PasswordList"), "", CurrentPermission, MyReason)
						Case "Active Directory Security Group"
							RemoveListAccess_FromFolderPropagation("Active Directory Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, CurrentPermission, MyReason)
						Case "Local Security Group"
							RemoveListAccess_FromFolderPropagation("Local Security Group", IDValue, row("PasswordListID"), row("PasswordList"), SecurityGroupName, CurrentPermission, MyReason)
					End Select

					' Runs for every nested password list, whatever the member type, after that
					' list has had the member removed.
					RecommendPasswordReset(row("PasswordListID"), "", row("PasswordList"), "", "")

				End If

			End If

		Next

		' The same cleanup as the modify propagation; the caller gets no summary of what was
		' removed.
		TheDataTable.Clear()
		TheDataTable.Dispose()
		TheDataTable = Nothing

	End Sub

End Class
