' Builds three report tables from the configured database: documents attached to host folders,
' documents attached to individual host records, and a per-user listing of the permissions held on
' each password. Each shared function opens its own connection from the
' "PasswordstateConnectionString" setting, runs one query and copies the result rows into a
' DataTable with a fixed column layout. The two document reports and the permissions report take a
' SiteID that, when non-empty, limits the results to one site through a positional parameter.
' EnumeratedPasswordsPermissionsReport calls EnumeratedPermissionsReportDetail once per password
' list and appends its rows by column name, so the two column layouts must stay in step. No state
' is kept between calls; each call returns a new table.
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration
Imports System.Data.SqlClient
Imports PasswordstateAPI.PasswordsService
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.Optimization
Imports System.Web
Imports System.Web.Http.Results
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DirectoryServices

Partial Public Class ReportingController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' Returns one row per document stored on a host folder (Hosts.Folder = 1), ordered by the
    ''' folder's full tree path and then by document name. An empty SiteID returns folders from
    ''' every site.
    ''' </summary>
    Public Shared Function HostFolderDocumentsReport(ByVal SiteID As String) As DataTable

        Dim strSQL As String = ""
        Dim datDocuments As New DataTable
        ' FolderID and DocumentID are typed Int32 and Modified is typed DateTime; the other
        ' columns default to String. Rows.Add converts each value to its column's type, so a value
        ' that cannot be converted raises an exception.
        datDocuments.Columns.Add("FolderID").DataType = GetType(Int32)
        datDocuments.Columns.Add("TreePath")
        datDocuments.Columns.Add("FolderName")
        datDocuments.Columns.Add("DocumentID").DataType = GetType(Int32)
        datDocuments.Columns.Add("DocumentName")
        datDocuments.Columns.Add("DocumentDescription")
        datDocuments.Columns.Add("Modified").DataType = GetType(DateTime)
        datDocuments.Columns.Add("ModifiedBy")
        datDocuments.Columns.Add("FileSize")

        ' The OleDb provider keyword is placed in front of the configured connection string. The
        ' Using block closes the connection even if the query throws.
        Using dbConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            dbConnection.Open()

            ' CombinedTreePath joins the tree path and host name with a backslash, then collapses
            ' doubled backslashes. For example, TreePath '\' and HostName 'Web' give '\\Web',
            ' which becomes '\Web'. TreePath '\Servers\' gives '\Servers\Web'.
            strSQL = "SELECT HostFolderDocuments.DocumentID, Hosts.HostID AS FolderID, REPLACE(Hosts.TreePath + '\' + Hosts.HostName, '\\', '\') AS CombinedTreePath, Hosts.HostName, HostFolderDocuments.DocumentName, HostFolderDocuments.DocumentDescription, "
            strSQL += "HostFolderDocuments.Modified, HostFolderDocuments.ModifiedBy, HostFolderDocuments.FileSize, Hosts.SiteID, SiteLocations.SiteLocation "
            strSQL += "FROM [HostFolderDocuments] "
            strSQL += "INNER JOIN [Hosts] ON Hosts.HostID = HostFolderDocuments.HostID "
            strSQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
            strSQL += "WHERE (Hosts.Folder = 1) "
            ' OleDb uses positional '?' markers, so this clause and the AddWithValue call below
            ' are guarded by the same test. If one were changed without the other, the query would
            ' fail.
            If SiteID <> "" Then
                strSQL += "AND (Hosts.SiteID = ?) "
            End If
            strSQL += "ORDER BY CombinedTreePath, HostFolderDocuments.DocumentName"


            Dim command As New OleDbCommand(strSQL, dbConnection)
            ' A CommandTimeout of 0 lets the query run without a time limit.
            command.CommandTimeout = 0

            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If

            Dim reader As OleDbDataReader = command.ExecuteReader()

            ' When nothing matches, the table is still returned with all its columns but no rows.
            If reader.HasRows Then

                Do While reader.Read()

                    Dim strSiteLocation As String = ""
                    If reader("SiteID").ToString <> "0" Then
                        strSiteLocation = reader("SiteLocation").ToString
                    End If

                    ' The values are added by position, so their order must match the columns
                    ' defined above. HostName fills the FolderName column. The FileSize text is
                    ' passed through Common.ConvertFileSize before it is stored.
                    datDocuments.Rows.Add(reader("FolderID"), reader("CombinedTreePath").ToString, reader("HostName").ToString, reader("DocumentID"), reader("DocumentName").ToString, reader("DocumentDescription"), reader("Modified"), reader("ModifiedBy").ToString, Common.ConvertFileSize(reader("FileSize").ToString))

                Loop

            End If

            ' The reader and command are disposed here, before End Using closes the connection.
            reader.Dispose()
            command.Dispose()

        End Using

        Return datDocuments

    End Function


    ''' <summary>
    ''' Returns one row per document attached to an individual host record (Hosts.Folder = 0), with
    ''' the same SiteID filtering as the folder report. Rows are sorted by the host's display name.
    ''' </summary>
    Public Shared Function HostRecordDocumentsReport(ByVal SiteID As String) As DataTable

        Dim strSQL As String = ""
        Dim datDocuments As New DataTable
        datDocuments.Columns.Add("HostID").DataType = GetType(Int32)
        datDocuments.Columns.Add("HostName")
        datDocuments.Columns.Add("DocumentID").DataType = GetType(Int32)
        datDocuments.Columns.Add("DocumentName")
        datDocuments.Columns.Add("DocumentDescription")
        datDocuments.Columns.Add("Modified").DataType = GetType(DateTime)
        datDocuments.Columns.Add("ModifiedBy")
        datDocuments.Columns.Add("FileSize")

        Using dbConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            dbConnection.Open()

            ' SortedHostName uses the Title when it has a value and the HostName otherwise. For
            ' example, host 'srv01' titled 'Mail' sorts under 'Mail', while an untitled 'srv02'
            ' sorts under 'srv02'. This value is used only for ordering and is not copied into the
            ' table.
            strSQL = "SELECT HostDocuments.DocumentID, Hosts.HostID, Hosts.HostName, HostDocuments.DocumentName, HostDocuments.DocumentDescription, (Case When Hosts.Title='' OR Hosts.Title IS NULL Then Hosts.HostName Else Hosts.Title End) AS SortedHostName, "
            strSQL += "HostDocuments.Modified, HostDocuments.ModifiedBy, HostDocuments.FileSize, Hosts.SiteID, SiteLocations.SiteLocation "
            strSQL += "FROM [HostDocuments] "
            strSQL += "INNER JOIN [Hosts] ON Hosts.HostID = HostDocuments.HostID "
            strSQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
            strSQL += "WHERE (Hosts.Folder = 0) "
            If SiteID <> "" Then
                strSQL += "AND (Hosts.SiteID = ?) "
            End If
            strSQL += "ORDER BY SortedHostName ASC"


            Dim command As New OleDbCommand(strSQL, dbConnection)
            command.CommandTimeout = 0

            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If

            Dim reader As OleDbDataReader = command.ExecuteReader()

            If reader.HasRows Then

                Do While reader.Read()

                    Dim strSiteLocation As String = ""
                    If reader("SiteID").ToString <> "0" Then
                        strSiteLocation = reader("SiteLocation").ToString
                    End If

                    ' This report has no tree path column; HostID and HostName lead the row in the
                    ' same order as the columns above.
                    datDocuments.Rows.Add(reader("HostID"), reader("HostName").ToString, reader("DocumentID"), reader("DocumentName").ToString, reader("DocumentDescription"), reader("Modified"), reader("ModifiedBy").ToString, Common.ConvertFileSize(reader("FileSize").ToString))

                Loop

            End If

            reader.Dispose()
            command.Dispose()

        End Using

        Return datDocuments

    End Function


    ''' <summary>
    ''' Lists every shared password list (PrivatePasswordList = 0) that is not a folder, optionally
    ''' limited to one site, in tree-path order. For each list it appends the permission rows from
    ''' EnumeratedPermissionsReportDetail. All columns here are untyped strings, so typed values
    ''' from the detail table are stored as text.
    ''' </summary>
    Public Shared Function EnumeratedPasswordsPermissionsReport(ByVal SiteID As String) As DataTable

        Dim strSQL As String = ""
        Dim datPasswords As New DataTable
        datPasswords.Columns.Add("PasswordID")
        datPasswords.Columns.Add("PasswordList")
        datPasswords.Columns.Add("TreePath")
        datPasswords.Columns.Add("Title")
        datPasswords.Columns.Add("Domain or Host")
        datPasswords.Columns.Add("UserName")
        datPasswords.Columns.Add("Description")
        datPasswords.Columns.Add("UserID")
        datPasswords.Columns.Add("SecurityGroupName")
        datPasswords.Columns.Add("UserWithPermissions")
        datPasswords.Columns.Add("View")
        datPasswords.Columns.Add("Modify")
        datPasswords.Columns.Add("Admin")
        datPasswords.Columns.Add("Mobile Access")
        datPasswords.Columns.Add("Expires At")
        datPasswords.Columns.Add("Expires On Password Change")
        datPasswords.Columns.Add("AccessNotes")


        Using dbConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        dbConnection.Open()

        ' PasswordLists.* is selected so that the reader exposes PasswordListID, PasswordList,
        ' TreePath and PasswordResetEnabled by name in the loop below.
        strSQL = "SELECT PasswordLists.*, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
        strSQL += "FROM [PasswordLists] "
        strSQL += "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) "
        If SiteID <> "" Then
            strSQL += "AND (PasswordLists.SiteID = ?) "
        End If
        strSQL += "ORDER BY CombinedTreePath"


        Dim command As New OleDbCommand(strSQL, dbConnection)
        command.CommandTimeout = 0

        If SiteID <> "" Then
            command.Parameters.AddWithValue("SiteID", SiteID)
        End If

        Dim reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then

            Do While reader.Read()

                Dim PasswordResetEnabled As Boolean = CBool(reader("PasswordResetEnabled").ToString)
                Dim datPermissions As New DataTable
                ' Writes a debug entry with the list's id, name and tree path before that list's
                ' detail query runs.
                Common.AddDebugInfoData("Debug", reader("PasswordListID") & ", " & reader("PasswordList").ToString & ", " & reader("TreePath").ToString, "Information")

                ' The detail query runs through its own SqlDataSource on a separate connection,
                ' while this OleDb reader stays open on the outer connection.
                datPermissions = EnumeratedPermissionsReportDetail(reader("PasswordListID"), reader("PasswordList").ToString, reader("TreePath").ToString)

                For Each objDR As DataRow In datPermissions.Rows
                    ' Values are copied by column name. The detail column "User" fills
                    ' "UserWithPermissions" here. The lookup "Domain Or Host" still finds the
                    ' detail column "Domain or Host" because DataTable column lookup falls back to
                    ' a case-insensitive match when there is no exact match.
                    datPasswords.Rows.Add(objDR("PasswordID"), objDR("PasswordList"), objDR("TreePath"), objDR("Title"), objDR("Domain Or Host"), objDR("UserName"), objDR("Description"), objDR("UserID"), objDR("SecurityGroupName"), objDR("User"), objDR("View"), objDR("Modify"), objDR("Admin"), objDR("Mobile Access"), objDR("Expires At"), objDR("Expires On Password Change"), objDR("AccessNotes"))
                Next

                ' AcceptChanges marks the appended rows as unchanged; it does not alter their
                ' values.
                datPasswords.AcceptChanges()

            Loop


        End If

        reader.Dispose()
        command.Dispose()
        End Using

        Return datPasswords

    End Function


    ''' <summary>
    ''' Returns one row per password, per user and per permission grant for a single password list.
    ''' It combines four UNION branches: list-level grants to a user, list-level grants to a
    ''' security group expanded to each member, password-level grants to a user, and password-level
    ''' grants expanded through a group. Grants with permission code 'G' are excluded, and so are
    ''' deleted passwords. UNION also drops rows that are identical in every selected column.
    ''' </summary>
    Public Shared Function EnumeratedPermissionsReportDetail(ByVal PasswordListID As Int32, ByVal PasswordList As String, ByVal TreePath As String) As DataTable

        Dim strSQL As String = ""
        Dim strMobileAccess As String = ""
        Dim datPasswords As New DataTable
        ' Passing Nothing gives select arguments with no sort expression. With its default DataSet
        ' mode, SqlDataSource.Select returns a DataView, which the DirectCast below relies on.
        Dim _selectArguments As DataSourceSelectArguments = New DataSourceSelectArguments(Nothing)
        Dim view As DataView = Nothing

        Dim _sqlDataSource As SqlDataSource
        _sqlDataSource = New SqlDataSource() With {
            .ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        }


        ' Using a UNION ..... statement to return the listed (single record) permissions on passwords, but also where permissions are on a Security Group the password is a member of

        strSQL = "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID, "
        strSQL += "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, '' AS SecurityGroupName "
        strSQL += "FROM [PasswordListsACL] "
        strSQL += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
        strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        strSQL += "UNION "
        ' In the group branches the UserID comes from the member's UserAccounts row rather than
        ' from the ACL. One group grant therefore produces a row for each member and each
        ' password; for example, a 3-member group on a list of 10 passwords yields 30 rows.
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID, "
        strSQL += "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, SecurityGroups.SecurityGroupName "
        strSQL += "FROM [PasswordListsACL] "
        strSQL += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        strSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        strSQL += "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        strSQL += "UNION "
        ' Password-level branches start from PasswordsACL.PasswordID, so only passwords that have
        ' their own ACL entries appear. PasswordLists is joined afterwards to apply the list and
        ' folder filters.
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID, "
        strSQL += "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, '' AS SecurityGroupName "
        strSQL += "FROM [PasswordsACL] "
        strSQL += "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
        strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        strSQL += "UNION "
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID, "
        strSQL += "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, SecurityGroups.SecurityGroupName "
        strSQL += "FROM [PasswordsACL] "
        strSQL += "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        strSQL += "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        ' This ORDER BY applies to the whole UNION result, and the names resolve against the first
        ' branch's output columns.
        strSQL += "ORDER BY PasswordList, Title, UserID"


        _sqlDataSource.SelectCommand = strSQL
        view = DirectCast(_sqlDataSource.[Select](_selectArguments), DataView)


        datPasswords.Columns.Add("PasswordID")
        datPasswords.Columns.Add("PasswordList")
        datPasswords.Columns.Add("TreePath")
        datPasswords.Columns.Add("Title")
        datPasswords.Columns.Add("Domain or Host")
        datPasswords.Columns.Add("UserName")
        datPasswords.Columns.Add("Description")
        datPasswords.Columns.Add("UserID")
        datPasswords.Columns.Add("SecurityGroupName")
        datPasswords.Columns.Add("User")
        datPasswords.Columns.Add("View")
        datPasswords.Columns.Add("Modify")
        datPasswords.Columns.Add("Admin")
        datPasswords.Columns.Add("Mobile Access")
        ' Expires At is typed DateTime, so AccessExpiresAt must hold a date or DBNull when the row
        ' is added.
        datPasswords.Columns.Add("Expires At").DataType = GetType(DateTime)
        datPasswords.Columns.Add("Expires On Password Change")
        datPasswords.Columns.Add("AccessNotes")

        ' These flags hold "Yes" or "" for the current row only. They are cleared after each row
        ' is added so that values do not carry over to the next grant.
        Dim V As String = ""
        Dim M As String = ""
        Dim A As String = ""
        Dim ExpiresOnPasswordChange As String = ""
        Dim strDomainHost As String = ""

        For Each Row As DataRowView In view


            ' An AD domain NetBIOS name takes priority. Otherwise the host name is used, with the
            ' SQL instance appended in parentheses when both the instance and the server type are
            ' set. For example, db01 with instance PROD gives 'db01 (PROD)', but if the server
            ' type is empty the result is just 'db01'.
            If Row("ADDomainNetBIOS").ToString <> "" Then
                strDomainHost = Row("ADDomainNetBIOS").ToString
            ElseIf Row("HostName").ToString <> "" Then

                If Row("SQLInstanceName").ToString <> "" And Row("DatabaseServerType").ToString <> "" Then
                    strDomainHost = Row("HostName").ToString & " (" & Row("SQLInstanceName").ToString & ")"
                Else
                    strDomainHost = Row("HostName").ToString
                End If
            Else
                strDomainHost = ""
            End If


            ' Each row carries one permission code, so at most one of View, Modify or Admin reads
            ' "Yes". Any other code leaves all three empty.
            Select Case Row("Permissions").ToString

                Case "V"
                    V = "Yes"

                Case "M"
                    M = "Yes"

                Case "A"
                    A = "Yes"

            End Select

            ' Password-level branches supply '' for MobileAccess, so their rows never show "Yes"
            ' here. ExpiresOnPasswordChange is set only here and is cleared after the row is
            ' added.
            If Row("MobileAccess").ToString = "True" Then strMobileAccess = "Yes" Else strMobileAccess = ""
            If Row("AccessExpiresOnPasswordChange").ToString = "True" Then ExpiresOnPasswordChange = "Yes"

            ' The PasswordList argument is used for the list name instead of the row's own column,
            ' while TreePath is taken from the row.
            datPasswords.Rows.Add(Row("PasswordID"), PasswordList, Row("TreePath"), Row("Title"), strDomainHost, Row("UserName"), Row("Description"), Row("UserID"), Row("SecurityGroupName"), Row("UserWithPermissions"), V, M, A, strMobileAccess, Row("AccessExpiresAt"), ExpiresOnPasswordChange, Row("AccessNotes"))

            V = ""
            M = ""
            A = ""
            ExpiresOnPasswordChange = ""

        Next


        ' A list with no matching grants or passwords returns a table with its columns but no
        ' rows.
        Return datPasswords

    End Function


End Class
