' Builds two reports from the password database: who holds which permissions on passwords for a
' given user, and which passwords that user has viewed, copied or otherwise used since they were
' last updated. GetUsersPermissionsReport runs one four-part UNION query through a SqlDataSource
' and flattens each row into display columns. The last-accessed report works in two steps.
' GetPasswordsForLastAccessedVSUpdatedReport loads every password the user can reach, optionally
' filtered by site. QueryLastAccessedVSUpdated then matches those rows against the user's audit
' entries over an OleDb connection. All three methods are Shared and read the same configured
' connection string.
Imports System.Web.Http
Imports System.Net.Http
Imports System.DirectoryServices
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports Moserware.Security
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web.UI

Partial Public Class ReportingController
    Inherits ApiController


#Region "Reporting Functions"
    ''' <summary>
    ''' Returns one row per permission grant that gives UserID access to a password. A grant can sit
    ''' on a password list or on a single password, and it can be held directly or through a
    ''' security group. Each grant's single-letter permission code becomes a "Yes" in exactly one of
    ''' the View, Modify or Admin columns.
    ''' </summary>
    Public Shared Function GetUsersPermissionsReport(ByVal UserID As String) As DataTable

        Dim Sql As String = ""
        Dim View As String = ""
        ' These flags are declared outside the loop, so they keep their values from one row to the
        ' next. They are cleared at the bottom of each iteration.
        Dim Modify As String = ""
        Dim Admin As String = ""
        Dim MobileAccess As String = ""
        Dim HostOrDomainString As String = ""
        Dim OrigDataTable As New DataTable

        ' Passing Nothing means no sort expression, so the query's own ORDER BY decides the row
        ' order.
        Dim args As New DataSourceSelectArguments(Nothing)
        Dim dv As DataView = Nothing

        Dim SQLDataSourceV3 As New SqlDataSource
        ' The same named connection string is also used by the OleDb methods below, which put a
        ' provider prefix in front of it.
        SQLDataSourceV3.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString

        ' First branch: grants on a whole password list made directly to the user.
        ' SecurityGroupName is an empty literal here, so direct grants show no group.
        Sql = "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID, "
        Sql &= "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, '' AS SecurityGroupName "
        Sql &= "FROM [PasswordListsACL] "
        Sql &= "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
        Sql &= "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        Sql &= "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        ' Each branch keeps only non-folder, non-private lists and undeleted passwords, and drops
        ' grants whose permission code is 'G'.
        Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        Sql &= "AND (PasswordListsACL.UserID = @UserID) "
        Sql &= "UNION "
        ' Second branch: list grants made to a security group. The group is expanded through
        ' SecurityGroupsMembership, so the member's UserID and name are reported rather than the
        ' group's.
        Sql &= "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID, "
        Sql &= "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, SecurityGroups.SecurityGroupName "
        Sql &= "FROM [PasswordListsACL] "
        Sql &= "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        Sql &= "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        Sql &= "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        Sql &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        Sql &= "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        Sql &= "AND (SecurityGroupsMembership.UserID = @UserID) "
        Sql &= "UNION "
        ' Third branch: grants on a single password, from PasswordsACL. That table supplies
        ' AccessExpiresOnPasswordChange, so MobileAccess is an empty literal here. The list-level
        ' branches do the reverse.
        Sql &= "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID, "
        Sql &= "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, '' AS SecurityGroupName "
        Sql &= "FROM [PasswordsACL] "
        Sql &= "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
        Sql &= "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        Sql &= "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        Sql &= "AND (PasswordsACL.UserID = @UserID) "
        Sql &= "UNION "
        ' Fourth branch: single-password grants made to a group the user belongs to. UNION merges
        ' all four branches and removes rows that are identical in every column.
        Sql &= "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID, "
        Sql &= "ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabaseServerType, SecurityGroups.SecurityGroupName "
        Sql &= "FROM [PasswordsACL] "
        Sql &= "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        Sql &= "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        Sql &= "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        Sql &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        Sql &= "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        Sql &= "AND (SecurityGroupsMembership.UserID = @UserID) "
        ' This ORDER BY applies to the whole UNION. It uses the output column names, so sorting is
        ' by list name, then password title, then user ID.
        Sql &= "ORDER BY PasswordList, Title, UserID"
        SQLDataSourceV3.SelectCommand = Sql
        ' One named parameter is enough, because SqlDataSource binds @UserID by name in all four
        ' branches.
        SQLDataSourceV3.SelectParameters.Add("UserID", UserID)

        ' SqlDataSource runs the query when Select is called and returns the rows as a DataView.
        dv = SQLDataSourceV3.Select(args)

        ' Every output column is a string except "Expires At". Values are converted with ToString,
        ' so database nulls become empty strings.
        OrigDataTable.Columns.Add("PasswordID")
        OrigDataTable.Columns.Add("PasswordList")
        OrigDataTable.Columns.Add("TreePath")
        OrigDataTable.Columns.Add("Title")
        OrigDataTable.Columns.Add("Domain or Host")
        OrigDataTable.Columns.Add("UserName")
        OrigDataTable.Columns.Add("Description")
        OrigDataTable.Columns.Add("UserID")
        OrigDataTable.Columns.Add("SecurityGroupName")
        OrigDataTable.Columns.Add("User")
        OrigDataTable.Columns.Add("View")
        OrigDataTable.Columns.Add("Modify")
        OrigDataTable.Columns.Add("Admin")
        OrigDataTable.Columns.Add("Mobile Access")
        ' Typing this column as DateTime lets the raw AccessExpiresAt value, including DBNull, go
        ' in unconverted and sort as a date.
        OrigDataTable.Columns.Add("Expires At").DataType = GetType(DateTime)
        OrigDataTable.Columns.Add("Expires On Password Change")
        OrigDataTable.Columns.Add("AccessNotes")

        For Each drv As DataRowView In dv

            ' An AD domain name takes priority; a host name is used only when no domain is linked.
            ' If neither is linked, the column is left blank.
            If drv("ADDomainNetBIOS").ToString <> "" Then
                HostOrDomainString = drv("ADDomainNetBIOS").ToString
            ElseIf drv("HostName").ToString <> "" Then
                ' The instance name is appended only when both it and DatabaseServerType are
                ' non-empty. For example, HostName "HostA" with instance "INST1" gives "HostA
                ' (INST1)".
                If drv("SQLInstanceName").ToString <> "" And drv("DatabaseServerType").ToString <> "" Then
                    HostOrDomainString = drv("HostName").ToString & " (" & drv("SQLInstanceName").ToString & ")"
                Else
                    HostOrDomainString = drv("HostName").ToString
                End If
            Else
                HostOrDomainString = ""
            End If

            ' Only "V", "M" and "A" are recognised. Any other code leaves all three columns blank
            ' for that row.
            Select Case drv("Permissions").ToString
                Case "V"
                    View = "Yes"
                Case "M"
                    Modify = "Yes"
                Case "A"
                    Admin = "Yes"
            End Select

            ' The list-level branches return the database value of MobileAccess. The
            ' password-level branches return an empty string, which never equals "True", so those
            ' rows always show blank.
            If drv("MobileAccess") = "True" Then
                MobileAccess = "Yes"
            Else
                MobileAccess = ""
            End If

            Dim AccessExpiresOnPasswordChange As String = ""
            ' Only the literal text "True" produces "Yes". Empty literals from list-level rows and
            ' any other value stay blank.
            If drv("AccessExpiresOnPasswordChange").ToString = "True" Then
                AccessExpiresOnPasswordChange = "Yes"
            End If

            ' The values are passed in the same order as the columns were added at the top of the
            ' method. Inserting a column means updating both places.
            OrigDataTable.Rows.Add(drv("PasswordID"), _
                                                drv("PasswordList").ToString, _
                                                drv("TreePath").ToString, _
                                                drv("Title").ToString, _
                                                HostOrDomainString, _
                                                drv("UserName").ToString, _
                                                drv("Description").ToString, _
                                                drv("UserID").ToString, _
                                                drv("SecurityGroupName").ToString, _
                                                drv("UserWithPermissions").ToString, _
                                                View, _
                                                Modify, _
                                                Admin, _
                                                MobileAccess, _
                                                drv("AccessExpiresAt"), _
                                                AccessExpiresOnPasswordChange, _
                                                drv("AccessNotes").ToString)


            ' Clearing the flags here stops a "Yes" from one grant showing up on the next row.
            ' MobileAccess and HostOrDomainString need no reset, because every branch above
            ' assigns them.
            View = ""
            Modify = ""
            Admin = ""
            AccessExpiresOnPasswordChange = ""

        Next

        Return OrigDataTable

    End Function
    'V4.0
    Public Shared Function QueryLastAccessedVSUpdated(ByVal UserID As String, ByVal SiteID As String) As DataTable


        ' Returns the user's passwords whose most recent qualifying audit entry is dated on or
        ' after the password's LastUpdated value. Each returned row also carries that entry's
        ' Activity text. Passwords with no matching audit entry never appear in the result.
        Dim Sql As String = ""

        Dim OrigDataTable As New DataTable
        OrigDataTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        OrigDataTable.Columns.Add("Title")
        OrigDataTable.Columns.Add("UserName")
        OrigDataTable.Columns.Add("Description")
        OrigDataTable.Columns.Add("AccountType")
        OrigDataTable.Columns.Add("ImageFileName")
        OrigDataTable.Columns.Add("PasswordListID")
        OrigDataTable.Columns.Add("TreePath")
        OrigDataTable.Columns.Add("PasswordList")
        OrigDataTable.Columns.Add("DomainOrHost")
        OrigDataTable.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        OrigDataTable.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        OrigDataTable.Columns.Add("Dependencies").DataType = GetType(Integer)
        OrigDataTable.Columns.Add("SiteLocation")

        ' This holds the user's audit rows in the query's order: by PasswordID, then by AuditID
        ' from highest to lowest. The matching loop below depends on that order.
        Dim AuditedPasswords As New DataTable
        AuditedPasswords.Columns.Add("AuditID").DataType = GetType(Integer)
        AuditedPasswords.Columns.Add("PasswordID").DataType = GetType(Integer)
        AuditedPasswords.Columns.Add("AuditDate").DataType = GetType(DateTime)
        AuditedPasswords.Columns.Add("Activity")

        ' Same columns as the password table, plus Activity copied from the audit row that decided
        ' the match.
        Dim FinalDataTable As New DataTable
        FinalDataTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        FinalDataTable.Columns.Add("Title")
        FinalDataTable.Columns.Add("UserName")
        FinalDataTable.Columns.Add("Description")
        FinalDataTable.Columns.Add("AccountType")
        FinalDataTable.Columns.Add("ImageFileName")
        FinalDataTable.Columns.Add("PasswordListID")
        FinalDataTable.Columns.Add("TreePath")
        FinalDataTable.Columns.Add("PasswordList")
        FinalDataTable.Columns.Add("DomainOrHost")
        FinalDataTable.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        FinalDataTable.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        FinalDataTable.Columns.Add("Dependencies").DataType = GetType(Integer)
        FinalDataTable.Columns.Add("SiteLocation")
        FinalDataTable.Columns.Add("Activity")
        'Needed to add SiteID here

        OrigDataTable = GetPasswordsForLastAccessedVSUpdatedReport(UserID, SiteID)


        ' OleDb needs an explicit provider, so the SQL Server Native Client provider is prepended
        ' to the shared connection string.
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            Connection.Open()

            'Get all incidents passwords have been accessed or updated
            Sql = "SELECT Auditing.*  "
            Sql &= "FROM [Auditing] "
            ' Only audit rows for this user are read, and only for the seven listed password
            ' activities. Each row's PasswordID is later compared with the password table.
            Sql &= "WHERE (Auditing.UserID = ?) AND (Auditing.PasswordID <> '') AND (Auditing.AuditDate <> '') AND (Auditing.Activity = 'Password Updated' OR Auditing.Activity = 'Password Viewed' OR Auditing.Activity = 'Password Copied to Clipboard' OR Auditing.Activity = 'Password History Exported' OR Auditing.Activity = 'Password History Retrieved' OR Auditing.Activity = 'Password Retrieved' OR Auditing.Activity = 'Password Added') "
            ' Descending AuditID puts each password's highest-numbered audit entry first. That is
            ' the entry the matching loop ends up using.
            Sql &= "ORDER BY Auditing.PasswordID, Auditing.AuditID DESC"

            Dim Command3 As New OleDbCommand(Sql, Connection)
            ' A CommandTimeout of zero makes the command wait with no time limit. A large audit
            ' table therefore cannot time this query out.
            Command3.CommandTimeout = 0
            ' OleDb parameters are positional. This value fills the single ? in the WHERE clause;
            ' the name is ignored.
            Command3.Parameters.AddWithValue("UserID", UserID)

            Dim Reader3 As OleDbDataReader = Command3.ExecuteReader()
            ' With no rows, AuditedPasswords stays empty, so the loop below adds nothing and an
            ' empty table is returned.
            If (Reader3.HasRows) Then

                While (Reader3.Read())

                    AuditedPasswords.Rows.Add(Reader3("AuditID"),
                                                Reader3("PasswordID"),
                                                Reader3("AuditDate"),
                                                Reader3("Activity").ToString())


                End While

            End If

            Reader3.Dispose()
            Command3.Dispose()

            ' Each password is checked against the audit rows in order. The first row with the
            ' same PasswordID decides the outcome.
            For Each drv1 As DataRow In OrigDataTable.Rows

                Dim AlreadyAdded As Boolean = False

                For Each drv2 As DataRow In AuditedPasswords.Rows

                    ' AlreadyAdded is set on the first match, even when that match fails the date
                    ' test, so later audit rows for the same password are skipped. Example:
                    ' password 12 has audit rows 90 (Viewed) and 75 (Updated). Only row 90 is
                    ' compared, and row 75 is never considered.
                    If AlreadyAdded = False Then

                        If drv1("PasswordID") = drv2("PasswordID") Then

                            AlreadyAdded = True

                            ' An empty LastUpdated means there is no update date to compare
                            ' against, so any audit entry qualifies.
                            If drv1("LastUpdated").ToString <> "" Then

                                ' Both dates pass through Common.ConvertCurrentDateTime before
                                ' comparison. A viewing on the same instant as the update counts
                                ' as accessed since the update, because the test is greater than
                                ' or equal.
                                If Common.ConvertCurrentDateTime(drv2("AuditDate")) >= Common.ConvertCurrentDateTime(drv1("LastUpdated")) Then

                                    FinalDataTable.Rows.Add(drv1("PasswordID"),
                                                                    drv1("Title").ToString(),
                                                                    drv1("UserName").ToString(),
                                                                    drv1("Description").ToString(),
                                                                    drv1("AccountType").ToString(),
                                                                    drv1("ImageFileName").ToString(),
                                                                    drv1("PasswordListID").ToString(),
                                                                    drv1("TreePath").ToString(),
                                                                    drv1("PasswordList").ToString(),
                                                                    drv1("DomainOrHost").ToString(),
                                                                    drv1("ResetStatus"),
                                                                    drv1("LastUpdated"),
                                                                    drv1("Dependencies"),
                                                                    drv1("SiteLocation").ToString(),
                                                                    drv2("Activity").ToString())

                                End If


                            Else

                                ' Passwords without a LastUpdated value are always included once
                                ' they have any qualifying audit row.
                                FinalDataTable.Rows.Add(drv1("PasswordID"),
                                                                        drv1("Title").ToString(),
                                                                        drv1("UserName").ToString(),
                                                                        drv1("Description").ToString(),
                                                                        drv1("AccountType").ToString(),
                                                                        drv1("ImageFileName").ToString(),
                                                                        drv1("PasswordListID").ToString(),
                                                                        drv1("TreePath").ToString(),
                                                                        drv1("PasswordList").ToString(),
                                                                        drv1("DomainOrHost").ToString(),
                                                                        drv1("ResetStatus"),
                                                                        drv1("LastUpdated"),
                                                                        drv1("Dependencies"),
                                                                        drv1("SiteLocation").ToString(),
                                                                        drv2("Activity").ToString())

                            End If

                        End If

                    End If

                Next

            Next


        End Using

        ' FinalDataTable holds copies of the values, so the two intermediate tables can be
        ' disposed before it is returned.
        AuditedPasswords.Dispose()
        OrigDataTable.Dispose()

        Return FinalDataTable

    End Function
    'V4.0
    Public Shared Function GetPasswordsForLastAccessedVSUpdatedReport(ByVal UserID As String, ByVal SiteID As String) As DataTable

        ' Returns every password the user can reach through list or password grants, held directly
        ' or through groups. When SiteID is not empty, only lists on that site are included.
        ' TreePath is returned with the list name joined on, and Location holds a display name for
        ' the site.
        Dim Sql As String = ""

        Dim OrigDataTable As New DataTable
        OrigDataTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        OrigDataTable.Columns.Add("Title")
        OrigDataTable.Columns.Add("UserName")
        OrigDataTable.Columns.Add("Description")
        OrigDataTable.Columns.Add("AccountType")
        OrigDataTable.Columns.Add("ImageFileName")
        OrigDataTable.Columns.Add("PasswordListID")
        OrigDataTable.Columns.Add("TreePath")
        OrigDataTable.Columns.Add("PasswordList")
        OrigDataTable.Columns.Add("DomainOrHost")
        OrigDataTable.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        OrigDataTable.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        OrigDataTable.Columns.Add("Dependencies").DataType = GetType(Integer)
        OrigDataTable.Columns.Add("SiteLocation")

        ' OleDb is used here so the optional site filter can add ? placeholders, which are bound
        ' by position.
        Using Connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            Connection.Open()


            ' Dependencies is a count of ResetTasks rows for the password, worked out per row by a
            ' correlated subquery. SiteID is selected so the reader can map site "0" to a display
            ' name.
            Sql = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.Description, Passwords.UserName, AccountTypes.AccountType, AccountTypes.ImageFileName, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastUpdated, PasswordLists.SiteID, SiteLocations.SiteLocation, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies "
            Sql &= "FROM [PasswordListsACL] "
            Sql &= "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
            Sql &= "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            Sql &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            Sql &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) AND (PasswordListsACL.UserID = ?) "
            ' The site condition is added to each of the four branches separately. Each added ?
            ' then needs its own parameter, in the same position.
            If SiteID <> "" Then
                Sql &= "AND (PasswordLists.SiteID = ?) "
            End If
            Sql &= "UNION "
            Sql &= "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.Description, Passwords.UserName, AccountTypes.AccountType, AccountTypes.ImageFileName, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastUpdated, PasswordLists.SiteID, SiteLocations.SiteLocation, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies "
            Sql &= "FROM [PasswordListsACL] "
            Sql &= "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
            Sql &= "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            Sql &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            Sql &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            Sql &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            Sql &= "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) AND (SecurityGroupsMembership.UserID = ?) "
            If SiteID <> "" Then
                Sql &= "AND (PasswordLists.SiteID = ?) "
            End If
            Sql &= "UNION "
            Sql &= "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.Description, Passwords.UserName, AccountTypes.AccountType, AccountTypes.ImageFileName, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastUpdated, PasswordLists.SiteID, SiteLocations.SiteLocation, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies "
            Sql &= "FROM [PasswordsACL] "
            Sql &= "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
            Sql &= "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
            Sql &= "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            Sql &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) AND (PasswordsACL.UserID = ?) "
            If SiteID <> "" Then
                Sql &= "AND (PasswordLists.SiteID = ?) "
            End If
            Sql &= "UNION "
            Sql &= "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.Description, Passwords.UserName, AccountTypes.AccountType, AccountTypes.ImageFileName, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastUpdated, PasswordLists.SiteID, SiteLocations.SiteLocation, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies "
            Sql &= "FROM [PasswordsACL] "
            Sql &= "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
            Sql &= "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
            Sql &= "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            Sql &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            Sql &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            Sql &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            Sql &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            Sql &= "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            Sql &= "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) AND (SecurityGroupsMembership.UserID = ?) "
            If SiteID <> "" Then
                Sql &= "AND (PasswordLists.SiteID = ?) "
            End If
            ' This GROUP BY follows the fourth SELECT. The ORDER BY after it sorts the merged
            ' UNION result by folder path, list name and title.
            Sql &= "GROUP BY PasswordLists.PasswordListID, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.PasswordListID, PasswordLists.SiteID, SiteLocations.SiteLocation, PasswordLists.TreePath, PasswordLists.PasswordList, ADDomains.ADDomainNetBIOS, Hosts.HostName, "
            Sql &= "ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastUpdated "
            Sql &= "ORDER BY PasswordLists.TreePath, PasswordLists.PasswordList, Passwords.Title"

            Dim command As New OleDbCommand(Sql, Connection)
            command.CommandTimeout = 0
            ' Parameters must be added in the same order as the ? marks appear. With a SiteID of
            ' "3", the sequence is UserID, "3", repeated four times, giving eight values. With an
            ' empty SiteID, only the four UserID values are added.
            command.Parameters.AddWithValue("UserID", UserID)
            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If
            command.Parameters.AddWithValue("UserID", UserID)
            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If
            command.Parameters.AddWithValue("UserID", UserID)
            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If
            command.Parameters.AddWithValue("UserID", UserID)
            If SiteID <> "" Then
                command.Parameters.AddWithValue("SiteID", SiteID)
            End If

            Dim reader As OleDbDataReader = command.ExecuteReader()
            If (reader.HasRows) Then

                While (reader.Read())

                    'This is used as a workaround for not displaying the top level folder of \ as the first character which causes the client-side treeview to crash
                    Dim TreePath As String = ""
                    Dim DomainOrHost As String = ""
                    Dim Location As String = ""

                    ' Unlike the permissions report, the host name is used on its own, with no SQL
                    ' instance added.
                    If reader("ADDomainNetBIOS").ToString <> "" Then
                        DomainOrHost = reader("ADDomainNetBIOS").ToString
                    ElseIf reader("HostName").ToString <> "" Then
                        DomainOrHost = reader("HostName").ToString
                    Else
                        DomainOrHost = ""
                    End If

                    ' Lists on site "0" are labelled "Internal". Any other site shows its
                    ' SiteLocation name, which is empty when no SiteLocations row matches.
                    If reader("SiteID").ToString = "0" Then
                        Location = "Internal"
                    Else
                        Location = reader("SiteLocation").ToString
                    End If

                    ' A root path of "\" gets the list name added directly, giving "\Servers". A
                    ' deeper path gets a separator first, so "\IT" becomes "\IT\Servers".
                    If reader("TreePath").ToString = "\" Then
                        TreePath = reader("TreePath").ToString & reader("PasswordList").ToString
                    Else
                        TreePath = reader("TreePath").ToString & "\" & reader("PasswordList").ToString
                    End If

                    ' The combined TreePath, DomainOrHost and Location replace the raw columns.
                    ' QueryLastAccessedVSUpdated copies these values unchanged into its result.
                    OrigDataTable.Rows.Add(reader("PasswordID"),
                                                                        reader("Title").ToString(),
                                                                        reader("UserName").ToString(),
                                                                        reader("Description").ToString(),
                                                                        reader("AccountType"),
                                                                        reader("ImageFileName"),
                                                                        reader("PasswordListID").ToString(),
                                                                        TreePath,
                                                                        reader("PasswordList"),
                                                                        DomainOrHost,
                                                                        reader("ResetStatus"),
                                                                        reader("LastUpdated"),
                                                                        reader("Dependencies"),
                                                                        Location)

                End While

            End If

            ' The reader and command are disposed before the Using block closes the connection
            ' they depend on.
            reader.Dispose()
            command.Dispose()


        End Using

        Return OrigDataTable

    End Function
#End Region


End Class
