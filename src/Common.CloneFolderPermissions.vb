' Loads password-list settings and tree data from the Passwordstate SQL database, and copies the
' access entries of one folder onto a destination list or folder. CloneFolderPermissions drives
' the copy. CFP_GetPermissions reads the source's ACL rows and tags each with a member type.
' CFP_QueryNestedNodesToProcess resolves the destination into nodes. CFP_ProcessAdds then pairs
' every permission with every node and calls CFP_GrantFolderAccess for folders or
' CFP_GrantListAccess for lists. Each query opens its own connection from the
' "PasswordstateConnectionString" setting, and results pass between steps as DataTables whose
' column names the next step reads by name.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Web.HttpContext
Imports System.Configuration
Imports PasswordstateAPI.Passwordstate
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.ServiceModel.Description
Imports System.Drawing
Imports System.Web.HttpRuntime
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.DirectoryServices.Protocols
Imports System.Web.UI.WebControls.WebControl
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Script.Serialization

Partial Public Class Common
   Inherits System.Web.Http.ApiController


#Region " QueryPasswordListByPasswordID "

''' <summary>
''' Finds the password list that owns PasswordID by joining Passwords to PasswordLists, and returns
''' that list's settings as a table. The table is empty if the ID matches no password. Three stored
''' secret columns are decrypted with Crypto.AES_Decrypt and then passed to ExtractPasswordValue
''' together with the table name, key column, row key and column name.
''' </summary>
Public Shared Function QueryPasswordListByPasswordID(ByVal PasswordID As Integer) As DataTable

	Dim sSQL As String = ""
	Dim myDataSourceSelectArguments As DataSourceSelectArguments = New DataSourceSelectArguments(Nothing)
	Dim myDataView As DataView = Nothing

	Dim mySqlDataSource As SqlDataSource = New SqlDataSource
	mySqlDataSource.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
	Dim dt As DataTable = New DataTable

	' Three lists must stay in step: this select list, the GROUP BY list and the DataTable columns
	' below. Grouping by every selected column together with DISTINCT collapses the one row per
	' matching password into one row per list.
	sSQL = "SELECT DISTINCT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.TimeBasedAccessRequired, PasswordLists.Folder, PasswordLists.PrivatePasswordList, PasswordLists.PasswordStrengthPolicyID, "
	sSQL &= "PasswordLists.PasswordGeneratorID, PasswordLists.CodePage, PasswordLists.PreventPasswordReuse, PasswordLists.AuthenticationType, PasswordLists.AuthenticationPassword, PasswordLists.AuthenticationPerSession, PasswordLists.PreventExpiryDateModification, PasswordLists.ResetExpiryDate, PasswordLists.PreventDragDrop, PasswordLists.PreventBadPasswordUse, PasswordLists.ProvideAccessReason, "
	sSQL &= "PasswordLists.ManualFolderPermissions, PasswordLists.SetExpiryDate, PasswordLists.ShowActiveDirectoryActions, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordResetEnabled, PasswordLists.ForcePasswordGenerator, "
	sSQL &= "PasswordLists.HidePasswords, PasswordLists.ShowGuide, PasswordLists.APIKey, PasswordLists.AuthorisedAPICalls, PasswordLists.OneTimePasswords, PasswordLists.NoApprovers, PasswordLists.DisableNotifications "
	sSQL &= "FROM [PasswordLists] "
	sSQL &= "INNER JOIN [Passwords] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
	sSQL &= "WHERE (Passwords.PasswordID = @PasswordID) "
	sSQL &= "GROUP BY PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.TimeBasedAccessRequired, PasswordLists.Folder, PasswordLists.PrivatePasswordList, PasswordLists.PasswordStrengthPolicyID, PasswordLists.PasswordGeneratorID, "
	sSQL &= "PasswordLists.CodePage, PasswordLists.PreventPasswordReuse, PasswordLists.AuthenticationType, PasswordLists.AuthenticationPassword, PasswordLists.AuthenticationPerSession, PasswordLists.PreventExpiryDateModification, PasswordLists.ResetExpiryDate, PasswordLists.PreventDragDrop, PasswordLists.PreventBadPasswordUse, PasswordLists.ProvideAccessReason, PasswordLists.ManualFolderPermissions, "
	sSQL &= "PasswordLists.SetExpiryDate, PasswordLists.ShowActiveDirectoryActions, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordResetEnabled, PasswordLists.ForcePasswordGenerator, PasswordLists.HidePasswords, "
	sSQL &= "PasswordLists.ShowGuide, PasswordLists.APIKey, PasswordLists.AuthorisedAPICalls, PasswordLists.OneTimePasswords, PasswordLists.NoApprovers, PasswordLists.DisableNotifications"

	mySqlDataSource.SelectCommand = sSQL
	' SqlDataSource binds the value to the @PasswordID placeholder rather than splicing it into
	' the SQL text.
	mySqlDataSource.SelectParameters.Add("PasswordID", PasswordID)
	' Select returns a DataView because the data source is left in its default DataSet mode; the
	' cast would fail if DataSourceMode were switched to DataReader.
	myDataView = CType(mySqlDataSource.Select(myDataSourceSelectArguments), DataView)

	' Rows.Add fills columns by position, so the columns are declared in the same order as the
	' values array in the loop. Columns without a DataType are strings, and the typed ones convert
	' the incoming values on insertion.
	dt = New DataTable
	dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
	dt.Columns.Add("PasswordList")
	dt.Columns.Add("Description")
	dt.Columns.Add("ImageFileName")
	dt.Columns.Add("Guide")
	dt.Columns.Add("AllowExport").DataType = GetType(Boolean)
	dt.Columns.Add("TimeBasedAccessRequired").DataType = GetType(Boolean)
	dt.Columns.Add("Folder").DataType = GetType(Boolean)
	dt.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
	dt.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Short)
	dt.Columns.Add("PasswordGeneratorID").DataType = GetType(Short)
	dt.Columns.Add("CodePage")
	dt.Columns.Add("PreventPasswordReuse").DataType = GetType(Short)
	dt.Columns.Add("AuthenticationType").DataType = GetType(Short)
	dt.Columns.Add("AuthenticationPassword")
	dt.Columns.Add("AuthenticationPerSession").DataType = GetType(Boolean)
	dt.Columns.Add("PreventExpiryDateModification").DataType = GetType(Boolean)
	dt.Columns.Add("ResetExpiryDate").DataType = GetType(Short)
	dt.Columns.Add("PreventDragDrop").DataType = GetType(Boolean)
	dt.Columns.Add("PreventBadPasswordUse").DataType = GetType(Boolean)
	dt.Columns.Add("ProvideAccessReason").DataType = GetType(Boolean)
	dt.Columns.Add("ManualFolderPermissions").DataType = GetType(Boolean)
	dt.Columns.Add("SetExpiryDate")
	dt.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(Boolean)
	dt.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(Boolean)
	dt.Columns.Add("PasswordResetSchedule")
	dt.Columns.Add("AddDaysToExpiryDate")
	dt.Columns.Add("PasswordResetEnabled").DataType = GetType(Boolean)
	dt.Columns.Add("ForcePasswordGenerator").DataType = GetType(Boolean)
	dt.Columns.Add("HidePasswords").DataType = GetType(Boolean)
	dt.Columns.Add("ShowGuide").DataType = GetType(Boolean)
	dt.Columns.Add("APIKey")
	dt.Columns.Add("AuthorisedAPICalls")
	dt.Columns.Add("OneTimePasswords").DataType = GetType(Boolean)
	dt.Columns.Add("NoApprovers")
	dt.Columns.Add("DisableNotifications").DataType = GetType(Boolean)

	For Each row As DataRowView In myDataView
		' The 15th, 32nd and 33rd values are replaced by their decrypted and extracted form. Each
		' of those raw columns goes through CheckNullByte, then AES_Decrypt, then
		' ExtractPasswordValue; all other values are copied as read.
		dt.Rows.Add(New Object() {row("PasswordListID"), row("PasswordList"), row("Description"), row("ImageFileName"), row("Guide"), row("AllowExport"), row("TimeBasedAccessRequired"), row("Folder"), row("PrivatePasswordList"),
							row("PasswordStrengthPolicyID"), row("PasswordGeneratorID"), row("CodePage"), row("PreventPasswordReuse"), row("AuthenticationType"), ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "AuthenticationPassword", Crypto.AES_Decrypt(common.CheckNullByte(row("AuthenticationPassword")))), row("AuthenticationPerSession"),
							row("PreventExpiryDateModification"), row("ResetExpiryDate"), row("PreventDragDrop"), row("PreventBadPasswordUse"), row("ProvideAccessReason"), row("ManualFolderPermissions"), row("SetExpiryDate"), row("ShowActiveDirectoryActions"),
							row("EnablePasswordResetSchedule"), row("PasswordResetSchedule"), row("AddDaysToExpiryDate"), row("PasswordResetEnabled"), row("ForcePasswordGenerator"), row("HidePasswords"), row("ShowGuide"), ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "APIKey", Crypto.AES_Decrypt(CheckNullByte(row("APIKey")))), ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "AuthorisedAPICalls", Crypto.AES_Decrypt(CheckNullByte(row("AuthorisedAPICalls")))), row("OneTimePasswords"), row("NoApprovers"), row("DisableNotifications")})
	Next

	myDataView.Dispose()
	mySqlDataSource.Dispose()

	Return dt

End Function

#End Region

#Region " GetCurrentDateTime "

''' <summary>
''' Returns the local current time with the fractional second dropped, keeping Kind. For example,
''' 14:05:09.873 becomes 14:05:09.000.
''' </summary>
Public Shared Function GetCurrentDateTime() As DateTime

	Dim tmpDateTime As DateTime = DateTime.Now
	Return New DateTime(tmpDateTime.Year, tmpDateTime.Month, tmpDateTime.Day, tmpDateTime.Hour, tmpDateTime.Minute, tmpDateTime.Second, tmpDateTime.Kind)

End Function

#End Region

#Region " ConvertCurrentDateTime() "

''' <summary>
''' Applies the same whole-second truncation to a supplied value; 08:30:15.250 comes back as
''' 08:30:15 with the same Kind.
''' </summary>
Public Shared Function ConvertCurrentDateTime(ByVal MyDateTime As DateTime) As DateTime
	Return New DateTime(MyDateTime.Year, MyDateTime.Month, MyDateTime.Day, MyDateTime.Hour, MyDateTime.Minute, MyDateTime.Second, MyDateTime.Kind)
End Function

#End Region

#Region " QueryTopFolderPropagatingPermissions() "

''' <summary>
''' Climbs the TreeViewState hierarchy from PasswordListID to the top of its branch. It returns the
''' ancestor whose ParentListID is 0, with its name and PropagatePermissions flag. If the start node
''' has no TreeViewState row, the table is empty.
''' </summary>
Public Shared Function QueryTopFolderPropagatingPermissions(ByVal PasswordListID As Integer) As DataTable

	Dim sSQL As String = ""
	Dim dt As New DataTable

	dt = New DataTable
	dt.Columns.Add("PasswordListID")
	dt.Columns.Add("ParentListID")
	dt.Columns.Add("PasswordList")
	dt.Columns.Add("PropagatePermissions").DataType = GetType(Boolean)

	' OleDb with the SQL Server Native Client provider binds positional ? placeholders, so
	' parameter order, not parameter name, decides the binding.
	Dim myConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
	myConnection.Open()

	' The anchor selects the starting node. The recursive member joins each found node's
	' ParentListID back to TreeViewState, climbing one level per step. A list three levels deep
	' yields four CTE rows, and only the row with ParentListID = 0 is returned. MAXRECURSION 0
	' removes SQL Server's default limit of 100 levels.
	sSQL = ";WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, PropagatePermissions) AS ( SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.PropagatePermissions FROM [TreeViewState] INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID WHERE (PasswordLists.PasswordListID = ?) UNION ALL SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.PropagatePermissions FROM [TreeViewState] AS a INNER JOIN [cteTreeViewState] AS T ON a.PasswordListID = T.ParentListID INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID ) SELECT DISTINCT PasswordListID, ParentListID, PasswordList, PropagatePermissions FROM [cteTreeViewState]WHERE ParentListID = 0 OPTION (MAXRECURSION 0);"

	Dim myCommand1 As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, myConnection)
	' A CommandTimeout of 0 makes the command wait without limit.
	myCommand1.CommandTimeout = 0
	myCommand1.Parameters.AddWithValue("PasswordListID", PasswordListID)
	Dim myReader1 As OleDb.OleDbDataReader
	myReader1 = myCommand1.ExecuteReader()

	Dim myPasswordList As List(Of PasswordListPath) = New List(Of PasswordListPath)

	If myReader1.HasRows Then
		While myReader1.Read()
			' ParentListID and PasswordList are stored as text, because those columns were
			' declared without a DataType.
			dt.Rows.Add(New Object() {myReader1("PasswordListID"), myReader1("ParentListID").ToString, myReader1("PasswordList").ToString, myReader1("PropagatePermissions")})
		End While

	End If

	myReader1.Dispose()
	myCommand1.Dispose()
	myConnection.Dispose()

	Return dt

End Function

#End Region

#Region " QueryParentFolderPropagatingPermissions() "

''' <summary>
''' Returns a node's parent folder. With IDIsFromParent True, the ID is taken as the parent and read
''' directly. Otherwise the parent ID is first looked up in TreeViewState. A missing tree row or
''' missing list gives an empty table.
''' </summary>
Public Shared Function QueryParentFolderPropagatingPermissions(ByVal PasswordListID As Integer, ByVal IDIsFromParent As Boolean) As DataTable

	Dim sSQL As String = ""
	Dim dt As New DataTable

	dt = New DataTable
	dt.Columns.Add("PasswordListID")
	dt.Columns.Add("PasswordList")
	dt.Columns.Add("PropagatePermissions").DataType = GetType(Boolean)
	dt.Columns.Add("SiteID")

	Dim myConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
	myConnection.Open()

	If IDIsFromParent = True Then
		sSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.PropagatePermissions, PasswordLists.SiteID "
		sSQL &= "FROM [PasswordLists] "
		sSQL &= "WHERE PasswordListID = ?"
	Else
		sSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.PropagatePermissions, PasswordLists.SiteID "
		sSQL &= "FROM [PasswordLists] "
		' The subquery is compared with =, so SQL Server raises an error if TreeViewState holds
		' more than one row for the same PasswordListID.
		sSQL &= "WHERE PasswordListID = (SELECT ParentListID FROM [TreeViewState] WHERE PasswordListID = ?)"
	End If

	Dim myCommand1 As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, myConnection)
	myCommand1.CommandTimeout = 0
	myCommand1.Parameters.AddWithValue("@PasswordListID", PasswordListID)
	Dim myReader1 As OleDb.OleDbDataReader = Nothing
	' The Finally block releases the reader, command and connection even when ExecuteReader or a
	' row conversion throws.
	Try
		myReader1 = myCommand1.ExecuteReader()

		If myReader1.HasRows Then
			While myReader1.Read()
				dt.Rows.Add(New Object() {myReader1("PasswordListID"), myReader1("PasswordList").ToString(), myReader1("PropagatePermissions"), myReader1("SiteID")})
			End While
		End If

	Finally
		If myReader1 IsNot Nothing Then myReader1.Dispose()
		myCommand1.Dispose()
		myConnection.Dispose()
	End Try

	Return dt

End Function

#End Region

#Region " SetPasswordListInheritPermissions() "

''' <summary>
''' Sets PropagatePermissions to 1 for one list; an unknown ID updates no rows. The Using block
''' disposes the connection after the single ExecuteNonQuery.
''' </summary>
Public Shared Sub SetPasswordListInheritPermissions(ByVal PasswordListID As Integer)

	Dim sSQL As String = ""
	Dim myConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

	' PasswordLists
	sSQL = "UPDATE [PasswordLists] SET PropagatePermissions = 1 WHERE (PasswordListID = ?)"
	Dim myCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, myConnection)
	myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

	Using myConnection
		myConnection.Open()
		myCommand.ExecuteNonQuery()
	End Using

End Sub

#End Region

#Region " CloneFolderPermissions() "

''' <summary>
''' Copies the source folder's ACL entries onto the destination. The folder argument is passed as
''' "", so CFP_QueryNestedNodesToProcess returns only the destination row itself, and nodes below
''' the destination are not visited. MyReason reaches list grants only.
''' </summary>
Public Shared Sub CloneFolderPermissions(ByVal FolderID As Integer, ByVal FolderName As String, ByVal DestestinationPasswordListID As String, ByVal MyReason As String)

	Dim NestedNodesToProcess As DataTable = New DataTable
	Dim FolderPermissions As DataTable = New DataTable

	FolderPermissions = CFP_GetPermissions(FolderID)
	NestedNodesToProcess = CFP_QueryNestedNodesToProcess("", DestestinationPasswordListID)
	CFP_ProcessAdds(FolderPermissions, NestedNodesToProcess, MyReason)

	NestedNodesToProcess.Dispose()
	FolderPermissions.Dispose()

End Sub

#Region " CFP_GetPermissions() - return all permissions for FolderID being cloned from "

''' <summary>
''' Reads every ACL entry of one list except those with Permissions 'G', using two branches. User
''' entries join UserAccounts: the name is built from first name and surname, and ADSecurityGroup is
''' fixed at 0. Group entries join SecurityGroups, which supplies the name and AD flag. The inner
''' joins drop any entry whose user, group or list row is missing.
''' </summary>
Public Shared Function CFP_GetPermissions(ByVal PasswordListID As String) As DataTable

	Dim ReturnDT As DataTable
	Dim sSQL As String = ""
	Dim dt As New DataTable

	dt = New DataTable
	dt.Columns.Add("PasswordListACLID")
	dt.Columns.Add("Permissions")
	dt.Columns.Add("SecurityGroupID")
	dt.Columns.Add("UserID")
	dt.Columns.Add("PasswordListID")
	dt.Columns.Add("PasswordList")
	dt.Columns.Add("UserSecurityGroup")
	dt.Columns.Add("ADSecurityGroup")
	dt.Columns.Add("MemberType")

	Using myConnection As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
		myConnection.Open()

		sSQL &= "SELECT PasswordListsACL.*, PasswordLists.PasswordList, COALESCE(UserAccounts.FirstName, '''') + '' +  COALESCE(UserAccounts.Surname, '''') AS UserSecurityGroup, 0 AS ADSecurityGroup "
		sSQL &= "FROM [PasswordListsACL] "
		sSQL &= "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
		sSQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
		sSQL &= "WHERE (PasswordListsACL.PasswordListID = @PasswordListID) AND (PasswordListsACL.Permissions <> 'G') "
		sSQL &= "UNION ALL "
		sSQL &= "SELECT PasswordListsACL.*, PasswordLists.PasswordList, SecurityGroups.SecurityGroupName AS UserSecurityGroup, ADSecurityGroup "
		sSQL &= "FROM [PasswordListsACL] "
		sSQL &= "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
		sSQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
		sSQL &= "WHERE (PasswordListsACL.PasswordListID = @PasswordListID) AND (PasswordListsACL.Permissions <> 'G')"

		Dim myCommand3 As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, myConnection)
		myCommand3.Parameters.AddWithValue("@PasswordListID", PasswordListID)
		Dim myReader3 As SqlClient.SqlDataReader
		myReader3 = myCommand3.ExecuteReader()

		If myReader3.HasRows Then
			While myReader3.Read()
				' A non-empty UserID makes the row a "User Account". Otherwise the group's
				' ADSecurityGroup bit, rendered by ToString as "True" or "False", decides. A group
				' row has a DBNull UserID, which ToString turns into "", so it falls through to
				' the AD test.
				Dim MemberType As String = ""
				If myReader3("UserID").ToString() <> "" Then
					MemberType = "User Account"
				Else
					If myReader3("ADSecurityGroup").ToString() = "True" Then
						MemberType = "Active Directory Security Group"
					Else
						MemberType = "Local Security Group"
					End If
				End If
				' Values map by position onto the nine columns declared above. PasswordListsACL.*
				' must expose PasswordListACLID, Permissions, SecurityGroupID, UserID and
				' PasswordListID, or reading them by name throws.
				dt.Rows.Add(New Object() {myReader3("PasswordListACLID"), myReader3("Permissions"), myReader3("SecurityGroupID"), myReader3("UserID"), myReader3("PasswordListID"), myReader3("PasswordList"), myReader3("UserSecurityGroup"), myReader3("ADSecurityGroup"), MemberType})
			End While
		End If

		myReader3.Dispose()

	End Using

	ReturnDT = dt

	Return ReturnDT

End Function

#End Region

#Region " CFP_QueryNestedNodesToProcess() - return all nested nodes if passed in FolderID, or return the PasswordListID which was passed in "

''' <summary>
''' With a non-empty FolderID, returns that node and all its descendants. Otherwise it returns the
''' single list PasswordListID, or an empty table if that list does not exist. Both branches yield
''' the same three columns for CFP_ProcessAdds.
''' </summary>
Public Shared Function CFP_QueryNestedNodesToProcess(ByVal FolderID As String, ByVal PasswordListID As String) As DataTable

	Dim ReturnDT As DataTable
	Dim sSQL As String = ""
	Dim dt As New DataTable

	dt = New DataTable
	dt.Columns.Add("PasswordListID")
	dt.Columns.Add("PasswordList")
	dt.Columns.Add("Folder").DataType = GetType(Boolean)

	If FolderID <> "" Then
		Using myConnection As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
			myConnection.Open()

			' The recursive CTE walks downward: each step finds rows whose ParentListID equals an
			' already found PasswordListID. For example, folder 5 with children 6 and 7, where 7
			' has child 9, yields 5, 6, 7 and 9.
			sSQL &= ";WITH cteTreeViewState(PasswordListID, ParentListID) AS "
			sSQL &= "( "
			sSQL &= "SELECT PasswordListID, ParentListID "
			sSQL &= "FROM [TreeViewState] "
			sSQL &= "WHERE (TreeViewState.PasswordListID = @PasswordListID) "
			sSQL &= "UNION ALL "
			sSQL &= "SELECT n.PasswordListID, n.ParentListID "
			sSQL &= "FROM [TreeViewState] AS n "
			sSQL &= "INNER JOIN cteTreeViewState AS a ON n.ParentListID = a.PasswordListID  "
			sSQL &= ") "
			sSQL &= "SELECT DISTINCT cteTreeViewState.PasswordListID, cteTreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder "
			sSQL &= "FROM [cteTreeViewState]"
			sSQL &= "LEFT OUTER JOIN [PasswordLists] ON cteTreeViewState.PasswordListID = PasswordLists.PasswordListID "
			' Filtering on a PasswordLists column in WHERE makes the outer join behave as an inner
			' join. Private lists and tree nodes with no PasswordLists row are both excluded, and
			' that includes the starting folder itself if it is private.
			sSQL &= "WHERE (PasswordLists.PrivatePasswordList = 0) "
			sSQL &= "OPTION (MAXRECURSION 0);"

			Dim myCommand3 As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, myConnection)
			myCommand3.Parameters.AddWithValue("@PasswordListID", FolderID)
			Dim myReader3 As SqlClient.SqlDataReader
			myReader3 = myCommand3.ExecuteReader()

			If myReader3.HasRows Then
				While myReader3.Read()
					dt.Rows.Add(New Object() {myReader3("PasswordListID"), myReader3("PasswordList"), myReader3("Folder")})
				End While
			End If

			myReader3.Dispose()

		End Using

	Else

		Using myConnection As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
			myConnection.Open()

			' This single-node branch does not check PrivatePasswordList, so a private destination
			' list is still returned.
			sSQL &= "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
			sSQL &= "FROM [PasswordLists] "
			sSQL &= "WHERE (PasswordLists.PasswordListID = @PasswordListID)"

			Dim myCommand3 As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSQL, myConnection)
			myCommand3.Parameters.AddWithValue("@PasswordListID", PasswordListID)
			Dim myReader3 As SqlClient.SqlDataReader
			myReader3 = myCommand3.ExecuteReader()

			If myReader3.HasRows Then
				While myReader3.Read()
					dt.Rows.Add(New Object() {myReader3("PasswordListID"), myReader3("PasswordList"), myReader3("Folder")})
				End While
			End If

			myReader3.Dispose()

		End Using

	End If

	ReturnDT = dt

	Return ReturnDT

End Function

#End Region

#Region " CFP_ProcessAdds() "

''' <summary>
''' Forms the cross product of source permissions and destination nodes, so 4 permissions on 2 nodes
''' make up to 8 grant calls. Folder nodes go to CFP_GrantFolderAccess without a reason or mobile
''' setting. List nodes go to CFP_GrantListAccess with the system default mobile access and
''' MyReason. Expiry and notes are passed empty in every call.
''' </summary>
Public Shared Sub CFP_ProcessAdds(ByVal FolderPermissions As DataTable, ByVal NestedNodesToProcess As DataTable, ByVal MyReason As String)

	For Each FP_Row As DataRow In FolderPermissions.Rows

		For Each NN_Row As DataRow In NestedNodesToProcess.Rows

			' This test mirrors how CFP_GetPermissions set MemberType, so in this branch only
			' "User Account" can match. Any row whose MemberType matches no Case is skipped
			' without a call.
			If FP_Row("UserID").ToString() <> "" Then
				' Folder is a Boolean column, so ToString yields "True" or "False". A DBNull value
				' gives "" and the node is treated as a list.
				If NN_Row("Folder").ToString() = "True" Then
					Select Case FP_Row("MemberType").ToString()
						Case "User Account"
							CFP_GrantFolderAccess( _
								"User Account", _
								FP_Row("UserID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								"", _
								FP_Row("Permissions").ToString(), _
								"", _
								"")
					End Select
				Else
					Select Case FP_Row("MemberType").ToString()
						Case "User Account"
							CFP_GrantListAccess( _
								"User Account", _
								FP_Row("UserID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								"", _
								FP_Row("Permissions").ToString(), _
								"", _
								"", _
								SystemSettings.MobileAccessPermissionsDefault, _
								MyReason)
					End Select
				End If
			Else
				' In the group branches, the group ID is passed as IDValue and the group's display
				' name as the security group name.
				If NN_Row("Folder").ToString() = "True" Then
					Select Case FP_Row("MemberType").ToString()
						Case "Active Directory Security Group"
							CFP_GrantFolderAccess( _
								"Active Directory Security Group", _
								FP_Row("SecurityGroupID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								FP_Row("UserSecurityGroup").ToString(), _
								FP_Row("Permissions").ToString(), _
								"", _
								"")
						Case "Local Security Group"
							CFP_GrantFolderAccess( _
								"Local Security Group", _
								FP_Row("SecurityGroupID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								FP_Row("UserSecurityGroup").ToString(), _
								FP_Row("Permissions").ToString(), _
								"", _
								"")
					End Select
				Else
					Select Case FP_Row("MemberType").ToString()
						Case "Active Directory Security Group"
							CFP_GrantListAccess( _
								"Active Directory Security Group", _
								FP_Row("SecurityGroupID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								FP_Row("UserSecurityGroup").ToString(), _
								FP_Row("Permissions").ToString(), _
								"", _
								"", _
								SystemSettings.MobileAccessPermissionsDefault, _
								MyReason)
						Case "Local Security Group"
							CFP_GrantListAccess( _
								"Local Security Group", _
								FP_Row("SecurityGroupID").ToString(), _
								NN_Row("PasswordListID"), _
								NN_Row("PasswordList"), _
								FP_Row("UserSecurityGroup").ToString(), _
								FP_Row("Permissions").ToString(), _
								"", _
								"", _
								SystemSettings.MobileAccessPermissionsDefault, _
								MyReason)
					End Select
				End If

			End If
		Next

		FolderPermissions.Dispose()
	Next

End Sub

#End Region

#Region " CFP_GrantFolderAccess() "

' Grants folder access, either for a user account, active directory security group or local security group
Public Shared Sub CFP_GrantFolderAccess(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal Permission As String, ByVal AccessExpiresAt As String, ByVal AccessNotes As String)

	' ReadOnlyAccess stays False and is used only as part of the hash input below.
	Dim ReadOnlyAccess As Boolean = False

	Dim sSQL As String = ""
	Dim ExpiryDate As Object = DBNull.Value
	Dim MySecurityGroupID As Object = DBNull.Value
	Dim MyUserID As Object = DBNull.Value

	' An empty AccessExpiresAt stores NULL. A non-empty one must convert to Date under the current
	' culture, or CType throws before any database work.
	If AccessExpiresAt <> "" Then
		ExpiryDate = CType(AccessExpiresAt, Date)
	End If

	Dim myConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
	Dim myCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, myConnection)

	' Both branches insert the same columns. They differ in which of UserID and SecurityGroupID
	' receives IDValue, with the other set to NULL, and in the user ID being lowercased.
	If MemberType = "User Account" Then

		sSQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
		sSQL &= "VALUES (?, ?, ?, ?, ?, ?, ?)"
		myCommand = New OleDb.OleDbCommand(sSQL, myConnection)
		' These AddWithValue calls bind by position, so they must follow the column order of the
		' INSERT.
		myCommand.Parameters.AddWithValue("Permissions", Permission)
		myCommand.Parameters.AddWithValue("SecurityGroupID", MySecurityGroupID)
		myCommand.Parameters.AddWithValue("UserID", LCase(IDValue))
		myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
		myCommand.Parameters.AddWithValue("AccessExpiresAt", ExpiryDate)
		' GUID is an HMAC over the concatenated grant fields. For example, user "AbC" on list 42
		' with permission P hashes "abc" & "42" & P & "False" & the mobile default.
		myCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(LCase(IDValue) & CStr(PasswordListID) & Permission & CStr(ReadOnlyAccess) & SystemSettings.MobileAccessPermissionsDefault))
		myCommand.Parameters.AddWithValue("MobileAccess", SystemSettings.MobileAccessPermissionsDefault)

	Else

		sSQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
		sSQL &= "VALUES (?, ?, ?, ?, ?, ?, ?)"
		myCommand = New OleDb.OleDbCommand(sSQL, myConnection)
		myCommand.Parameters.AddWithValue("Permissions", Permission)
		myCommand.Parameters.AddWithValue("SecurityGroupID", IDValue)
		myCommand.Parameters.AddWithValue("UserID", MyUserID)
		myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
		myCommand.Parameters.AddWithValue("AccessExpiresAt", ExpiryDate)
		' Groups use the same hash input, except that IDValue is used as given without
		' lowercasing.
		myCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(IDValue & CStr(PasswordListID) & Permission & CStr(ReadOnlyAccess) & SystemSettings.MobileAccessPermissionsDefault))
		myCommand.Parameters.AddWithValue("MobileAccess", SystemSettings.MobileAccessPermissionsDefault)

	End If

	' The Finally block disposes the command and connection even if Open or the insert fails. The
	' exception still propagates to CFP_ProcessAdds and ends the remaining grants.
	Try
		myConnection.Open()
		myCommand.ExecuteNonQuery()
		myConnection.Close()

	Finally
		myCommand.Dispose()
		myConnection.Dispose()
	End Try

End Sub

#End Region

#End Region

End Class
