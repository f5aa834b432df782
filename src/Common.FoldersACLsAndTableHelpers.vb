Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Text.RegularExpressions

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Command timeout in seconds for the high availability poll of the primary database.
    ''' </summary>
    Public Shared SQLcommandTimeout As Integer = 30

    ''' <summary>
    ''' Removes every tag, so "&lt;b&gt;Web&lt;/b&gt;" gives "Web". Nothing gives "".
    ''' </summary>
    Public Shared Function StripHTML(ByVal HTMLText As String) As String
        Return Regex.Replace(If(HTMLText, ""), "<[^>]*>", "")
    End Function

    ''' <summary>
    ''' Returns a sorted copy of the table. SortOrder is "ASC" or "DESC". A text column whose
    ''' values are all dates (as the home page chart's LastDateMonth) is sorted as dates.
    ''' </summary>
    Public Shared Function SortDataTable(ByVal dt As DataTable, ByVal ColumnName As String, ByVal SortOrder As String) As DataTable
        Dim table As DataTable = dt.Clone()
        If dt.Rows.Count > 0 AndAlso dt.Rows.Cast(Of DataRow).All(Function(r) IsDate(r(ColumnName))) Then table.Columns(ColumnName).DataType = GetType(DateTime)
        For Each Row As DataRow In dt.Rows
            table.ImportRow(Row)
        Next
        Dim dv As DataView = table.DefaultView
        dv.Sort = "[" & ColumnName & "] " & SortOrder
        Return dv.ToTable()
    End Function

    ''' <summary>
    ''' True when any row holds Value in the column, compared as text without regard to case.
    ''' </summary>
    Public Shared Function QueryValueExistsInDataTable(ByVal dt As DataTable, ByVal ColumnName As String, ByVal Value As String) As Boolean
        For Each Row As DataRow In dt.Rows
            If String.Compare(Row(ColumnName).ToString(), Value, True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the text is a comma-separated list of whole numbers, such as "1,22,333", so that
    ''' it can be placed inside an IN (...) clause.
    ''' </summary>
    Public Shared Function ValidateNumericSQLInClause(ByVal Values As String) As Boolean
        Return Regex.IsMatch(Values, "^\s*\d+\s*(,\s*\d+\s*)*$")
    End Function

    ''' <summary>
    ''' True when the user, directly or through a security group, is a security administrator
    ''' holding the named role. The role is a column of ReportingController.QuerySecurityAdminsReport;
    ''' a leading "PS " is dropped, so "PS Reporting" reads the "Reporting" column.
    ''' </summary>
    Public Shared Function QueryIfSecurityAdmin(ByVal UserID As String, ByVal Role As String) As Boolean
        Dim ColumnName As String = Role
        If ColumnName.StartsWith("PS ") Then ColumnName = ColumnName.Substring(3)

        Dim dt As DataTable = ReportingController.QuerySecurityAdminsReport()
        For Each Row As DataRow In dt.Rows
            If Row("UserID").ToString() = UserID AndAlso Row(ColumnName).ToString() = ReportingController.BooleanSecurityAdminRoles.Yes.ToString() Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds a folder as a [PasswordLists] row with Folder = 1 and returns its ID. Like
    ''' AddPasswordList it then stores the GUID hash over ID, PrivatePasswordList (False) and
    ''' AuthenticationType (0), and audits the addition. TreePath and the place in the tree are set
    ''' by the caller (AddTreeViewStateRecord, UpdateTreePath). A folder that propagates its
    ''' permissions has them managed on the folder itself (ManualFolderPermissions).
    ''' </summary>
    Public Shared Function AddFolder(ByVal FolderName As String, ByVal Description As String, ByVal PropagatePermissions As Boolean, ByVal Guide As String, ByVal SiteID As String) As Integer
        Dim FolderID As Integer = 0
        Dim sql As String = ""

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        sql = "SET NOCOUNT ON "
        sql += "INSERT INTO [PasswordLists] (PasswordList, Description, Guide, Folder, PrivatePasswordList, AuthenticationType, PropagatePermissions, ManualFolderPermissions, SiteID) "
        sql += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?) "
        sql += "SELECT @@IDENTITY "
        sql += "SET NOCOUNT OFF"

        Dim objCommand As New OleDbCommand(sql, objConnection)
        objCommand.Parameters.AddWithValue("PasswordList", FolderName)
        objCommand.Parameters.AddWithValue("Description", If(Description, ""))
        objCommand.Parameters.AddWithValue("Guide", Guide)
        objCommand.Parameters.AddWithValue("Folder", True)
        objCommand.Parameters.AddWithValue("PrivatePasswordList", False)
        objCommand.Parameters.AddWithValue("AuthenticationType", 0)
        objCommand.Parameters.AddWithValue("PropagatePermissions", PropagatePermissions)
        objCommand.Parameters.AddWithValue("ManualFolderPermissions", PropagatePermissions)
        objCommand.Parameters.AddWithValue("SiteID", SiteID)
        objConnection.Open()
        FolderID = CInt(objCommand.ExecuteScalar())
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()

        Dim objConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand2 As New OleDbCommand("UPDATE [PasswordLists] SET GUID = ? WHERE (PasswordListID = ?)", objConnection2)
        objCommand2.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(FolderID & False & 0))
        objCommand2.Parameters.AddWithValue("PasswordListID", FolderID)
        objConnection2.Open()
        objCommand2.ExecuteNonQuery()
        objConnection2.Close()
        objCommand2.Dispose()
        objConnection2.Dispose()

        AddAuditing("Folder Added", "Web API Account (WebAPI) added a new Folder called '" & FolderName & "'.", FolderID, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

        Return FolderID
    End Function

    ''' <summary>
    ''' Places a password list or folder in the navigation tree under ParentListID (0 is the root),
    ''' as AddHostTreeViewStateRecord does for hosts.
    ''' </summary>
    Public Shared Sub AddTreeViewStateRecord(ByVal PasswordListID As Integer, ByVal ParentListID As Integer)
        Dim conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        Dim MyCommand As New OleDbCommand("INSERT INTO [TreeViewState] (PasswordListID, ParentListID) VALUES (?, ?)", conn)
        MyCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
        MyCommand.Parameters.AddWithValue("ParentListID", ParentListID)
        conn.Open()
        MyCommand.ExecuteNonQuery()
        conn.Close()
        MyCommand.Dispose()
        conn.Dispose()
    End Sub

    ''' <summary>
    ''' The permissions of a password list or folder, one row per grant, with the columns
    ''' CopyPermissions reads: UserID, SecurityGroupID, Permissions, AccessExpiresAt, AccessNotes,
    ''' MobileAccess, UserSecurityGroup (the group's name) and ADSecurityGroup.
    ''' </summary>
    Public Shared Function QueryPasswordListsACL(ByVal PasswordListID As Integer) As DataTable
        Dim sql As String = "SELECT PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.AccessNotes, PasswordListsACL.MobileAccess, "
        sql &= "SecurityGroups.SecurityGroupName AS UserSecurityGroup, SecurityGroups.ADSecurityGroup "
        sql &= "FROM [PasswordListsACL] "
        sql &= "LEFT OUTER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        sql &= "WHERE (PasswordListsACL.PasswordListID = @PasswordListID)"
        Return QueryACLDataTable(sql, PasswordListID)
    End Function

    ''' <summary>
    ''' The same columns as QueryPasswordListsACL, for a password list template.
    ''' </summary>
    Public Shared Function QueryPasswordListTemplatesACL(ByVal PasswordListTemplateID As Integer) As DataTable
        Dim sql As String = "SELECT PasswordListTemplatesACL.UserID, PasswordListTemplatesACL.SecurityGroupID, PasswordListTemplatesACL.Permissions, PasswordListTemplatesACL.AccessExpiresAt, PasswordListTemplatesACL.AccessNotes, PasswordListTemplatesACL.MobileAccess, "
        sql &= "SecurityGroups.SecurityGroupName AS UserSecurityGroup, SecurityGroups.ADSecurityGroup "
        sql &= "FROM [PasswordListTemplatesACL] "
        sql &= "LEFT OUTER JOIN [SecurityGroups] ON PasswordListTemplatesACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        sql &= "WHERE (PasswordListTemplatesACL.PasswordListTemplateID = @PasswordListID)"
        Return QueryACLDataTable(sql, PasswordListTemplateID)
    End Function

    Private Shared Function QueryACLDataTable(ByVal sql As String, ByVal PasswordListID As Integer) As DataTable
        Dim dt As New DataTable
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            cmd.Dispose()
        End Using
        Return dt
    End Function

End Class
