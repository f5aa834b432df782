' Three shared report helpers each build a DataTable and fill it from one SQL Server query. Each
' one defines the table's columns, opens an OleDb connection (the SQLNCLI11 provider plus the
' configured PasswordstateConnectionString entry), builds the SQL by appending clauses chosen by
' its arguments, binds positional ? parameters in the order the placeholders appear, and copies
' each reader row into the table. The three methods are independent: they share no state beyond
' that connection-string name, and none depends on another having run.
Imports System.Data.OleDb
Imports System.Linq
Imports System.Web.Http
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data
Imports System.Configuration
#Disable Warning BC40000
#Disable Warning BC42016
Imports System.Web.Http.Description
#Enable Warning BC42016
#Enable Warning BC40000

Partial Public Class ReportingController
    Inherits System.Web.Http.ApiController

    ' -----------------------------------------------------
    ' HELPER METHODS
    ' -----------------------------------------------------
    Public Shared Function QueryUserPropertiesReport(ReportID As String, Duration As String) As DataTable

        ' Builds the user report for ReportID "5", "8" or "9". The columns and the WHERE clause
        ' both depend on ReportID, and rows are added only for those three IDs, so any other ID
        ' runs the query but returns an empty table with the nine base columns. Duration matters
        ' only for report 5.
        Dim SqlQuery As String = ""
        Dim Location As String = ""
        ' Location and ExpiryType are reused across rows and overwritten on every read, so no
        ' value carries over from the previous user.
        Dim ExpiryType As String = ""

        Dim dt As New DataTable


        ' The nine base columns line up one-to-one with the values passed to Rows.Add for reports
        ' 5 and 8. The typed Date and Boolean columns accept DBNull, so a user with no recorded
        ' login keeps an empty LastLoginDate.
        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")
        dt.Columns.Add("Department")
        dt.Columns.Add("Office")
        dt.Columns.Add("SiteLocation")
        dt.Columns.Add("LastLoginDate").DataType = GetType(Date)
        dt.Columns.Add("Enabled").DataType = GetType(Boolean)
        ' Report 9 gets two extra columns, so its Rows.Add call must pass eleven values in this
        ' order.
        If ReportID = "9" Then
            dt.Columns.Add("ExpiryDate").DataType = GetType(Date)
            dt.Columns.Add("ExpiryType")
        End If


        ' The provider keyword is prepended to the configured string, so that entry must hold only
        ' the remaining OLE DB keywords. The Using block closes the connection even if the query
        ' throws.
        Using SqlConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Open Connection
            SqlConnection.Open()

            ' Query Database
            SqlQuery = "SELECT UserID, FirstName, Surname, EmailAddress, Department, Office, UserAccounts.SiteID, SiteLocations.SiteLocation, LastLoginDate, Enabled, ExpiryDate, ExpiryType "
            SqlQuery &= "FROM [UserAccounts] "
            SqlQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = UserAccounts.SiteID "
            ' The base condition lets every optional filter below start with AND. Each fragment
            ' ends with a space so the next concatenation still forms valid SQL.
            SqlQuery &= "WHERE (UserID <> '') "
            If ReportID = "5" AndAlso Duration <> "" Then
                Dim testVal As Integer
                ' A Duration that is not an integer falls back to 30. A value of 1 means the last
                ' 30 days and larger values mean months, so "6" becomes DATEADD(MONTH, -6, ...).
                ' Zero or a negative value adds no date filter at all.
                If Int32.TryParse(Duration, testVal) Then testVal = CInt(Duration) Else testVal = 30
                If testVal = 1 Then SqlQuery &= "AND (LastLoginDate <  DATEADD(DAY, -30, GETDATE())) OR (LastLoginDate IS NULL) "
                ' The month count goes through the positional ? instead of being concatenated. The
                ' matching parameter is added further down under exactly the same condition.
                If testVal > 1 Then SqlQuery &= "AND (LastLoginDate <  DATEADD(MONTH, -?, GETDATE())) OR (LastLoginDate IS NULL) "
            End If
            If ReportID = "8" Then SqlQuery &= "AND (Enabled = 0) "
            If ReportID = "9" Then SqlQuery &= "AND (ExpiryType <> '' ) "
            SqlQuery &= "ORDER BY FirstName, Surname"

            Dim SqlCmd As New OleDbCommand(SqlQuery, SqlConnection)
            ' A CommandTimeout of 0 lets the command wait without limit instead of failing after
            ' the default 30 seconds.
            SqlCmd.CommandTimeout = 0

            ' Duration is parsed again here with the same rules as above, so the ? placeholder and
            ' its value appear together or not at all. OleDb binds by position, so the name
            ' "LastLoginDate" is only a label.
            If ReportID = "5" AndAlso Duration <> "" Then
                Dim testVal As Integer
                If Int32.TryParse(Duration, testVal) Then testVal = CInt(Duration) Else testVal = 30
                If testVal > 1 Then SqlCmd.Parameters.AddWithValue("LastLoginDate", testVal)
            End If

            Dim SqlReader As OleDbDataReader = SqlCmd.ExecuteReader()
            If SqlReader.HasRows Then
                While SqlReader.Read
                    ' SiteID 0 is reported as "Internal" whatever the join returned. Any other ID
                    ' uses the joined location name, which is empty when the LEFT JOIN found no
                    ' match.
                    If SqlReader("SiteID").ToString = "0" Then Location = "Internal" Else Location = SqlReader("SiteLocation").ToString
                    If ReportID = "5" Then dt.Rows.Add(SqlReader("UserID").ToString, SqlReader("FirstName").ToString, SqlReader("Surname").ToString, SqlReader("EmailAddress").ToString, SqlReader("Department"), SqlReader("Office"), Location, SqlReader("LastLoginDate"), SqlReader("Enabled"))
                    If ReportID = "8" Then dt.Rows.Add(SqlReader("UserID").ToString, SqlReader("FirstName").ToString, SqlReader("Surname").ToString, SqlReader("EmailAddress").ToString, SqlReader("Department"), SqlReader("Office"), Location, SqlReader("LastLoginDate"), SqlReader("Enabled"))
                    If ReportID = "9" Then
                        ' Only the exact text "Disabled" maps to "To Be Disabled". Every other
                        ' ExpiryType is shown as "To Be Deleted"; the SQL already excludes empty
                        ' ones for this report.
                        If SqlReader("ExpiryType").ToString = "Disabled" Then ExpiryType = "To Be Disabled" Else ExpiryType = "To Be Deleted"
                        dt.Rows.Add(SqlReader("UserID").ToString, SqlReader("FirstName").ToString, SqlReader("Surname").ToString, SqlReader("EmailAddress").ToString, SqlReader("Department"), SqlReader("Office"), Location, SqlReader("LastLoginDate"), SqlReader("Enabled"), SqlReader("ExpiryDate"), ExpiryType)
                    End If
                End While
            End If
            ' The reader and command are disposed explicitly because the Using statement covers
            ' only the connection.
            SqlReader.Dispose()
            SqlCmd.Dispose()
        End Using

        Return dt
    End Function

    Public Shared Function QuerySecurityAdminsReport() As DataTable

        ' Builds one row per administrator, with four identity columns followed by 45 role
        ' columns. The role columns take their values from positions in the colon-separated Roles
        ' string.
        Dim SqlQuery As String = ""
        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")
        ' Column order matters here: the column at position 4+n receives segment n of Roles.
        ' Inserting or reordering a heading shifts every later role under the wrong name.
        dt.Columns.Add("Account Discovery")
        dt.Columns.Add("Active Directory Domains")
        dt.Columns.Add("Auditing")
        dt.Columns.Add("Auditing Graphs")
        dt.Columns.Add("Authorized Web Servers")
        dt.Columns.Add("Backups and Upgrades")
        dt.Columns.Add("Bad Passwords")
        dt.Columns.Add("Browser Extension Settings")
        dt.Columns.Add("Email Notification Groups")
        dt.Columns.Add("Email Templates")
        dt.Columns.Add("Emergency Access")
        dt.Columns.Add("Encryption Keys")
        dt.Columns.Add("Error Console")
        dt.Columns.Add("Export All Passwords")
        dt.Columns.Add("Host Types & Operating Systems")
        dt.Columns.Add("Images and Account Types")
        dt.Columns.Add("License Information")
        dt.Columns.Add("Menu Access")
        dt.Columns.Add("Password Folders")
        dt.Columns.Add("Password Generator Policies")
        dt.Columns.Add("Password Lists")
        dt.Columns.Add("Password List Templates")
        dt.Columns.Add("Password Strength Policies")
        dt.Columns.Add("PowerShell Scripts")
        dt.Columns.Add("Privileged Account Credentials")
        dt.Columns.Add("Reporting")
        dt.Columns.Add("Security Administrators")
        dt.Columns.Add("Security Groups")
        dt.Columns.Add("System Settings")
        dt.Columns.Add("User Accounts")
        dt.Columns.Add("User Account Policies")
        dt.Columns.Add("Remote Site Locations")
        dt.Columns.Add("Reset Portal Active Directory Domains")
        dt.Columns.Add("Reset Portal Auditing")
        dt.Columns.Add("Reset Portal Auditing Graphs")
        dt.Columns.Add("Reset Portal Privileged Account Credentials")
        dt.Columns.Add("Reset Portal Reporting")
        dt.Columns.Add("Reset Portal Security Groups")
        dt.Columns.Add("Reset Portal System Settings")
        dt.Columns.Add("Reset Portal User Account Management")
        dt.Columns.Add("Reset Portal Verification Policies")
        dt.Columns.Add("Remote Session Management")
        dt.Columns.Add("Reset Portal Bad Passwords")
        dt.Columns.Add("Reset Portal Password Policies")
        dt.Columns.Add("High Availability Nodes")


        Using SqlConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' Open Connection
        SqlConnection.Open()

        ' Query Database
        SqlQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, SecurityAdmins.Roles "
        SqlQuery &= "FROM [SecurityAdmins] "
        SqlQuery &= "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityAdmins.UserID "
        SqlQuery &= "WHERE (SecurityAdmins.UserID IS NOT NULL) "
        ' The first SELECT finds users assigned as admins directly, and the second finds members
        ' of security groups assigned as admins. UNION drops rows identical in all five columns,
        ' so a user reached both ways with the same Roles appears once, while different Roles
        ' strings give one row each. There is no ORDER BY, so rows come back in whatever order the
        ' server returns.
        SqlQuery &= "UNION "
        SqlQuery &= "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, SecurityAdmins.Roles "
        SqlQuery &= "FROM [SecurityAdmins] "
        SqlQuery &= "INNER JOIN [SecurityGroups] ON SecurityAdmins.SecurityGroupID = SecurityGroups.SecurityGroupID "
        SqlQuery &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        SqlQuery &= "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "

        Dim SqlCmd As New OleDbCommand(SqlQuery, SqlConnection)
        SqlCmd.CommandTimeout = 0
        Dim SqlReader As OleDbDataReader = SqlCmd.ExecuteReader()
        If SqlReader.HasRows Then
            While SqlReader.Read

                ' Roles must split into at least 45 segments, and each segment must be a name or
                ' number that Enum.Parse accepts for BooleanSecurityAdminRoles. A shorter string
                ' makes the array index throw and a bad segment makes Enum.Parse throw; either way
                ' the whole report fails.
                Dim SecurityAdmins() As String = SqlReader("Roles").ToString.Split(":"c)

                ' Only segments 0 to 44 are read, one per role column, so any extra segments at
                ' the end of Roles are ignored.
                dt.Rows.Add(SqlReader("UserID").ToString,
                            SqlReader("FirstName").ToString,
                            SqlReader("Surname").ToString,
                            SqlReader("EmailAddress").ToString,
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(0)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(1)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(2)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(3)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(4)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(5)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(6)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(7)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(8)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(9)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(10)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(11)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(12)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(13)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(14)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(15)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(16)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(17)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(18)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(19)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(20)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(21)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(22)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(23)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(24)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(25)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(26)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(27)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(28)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(29)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(30)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(31)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(32)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(33)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(34)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(35)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(36)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(37)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(38)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(39)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(40)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(41)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(42)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(43)),
                            [Enum].Parse(GetType(BooleanSecurityAdminRoles), SecurityAdmins(44)))

            End While
        End If
        SqlReader.Dispose()
        SqlCmd.Dispose()
        SqlConnection.Dispose()
        End Using

        Return dt
    End Function

    Public Shared Function QueryPasswordsReport(ReportID As String, SiteID As String, PasswordListIDs As String, Duration As String, ExpiringPasswordsPeriod As String, QueryExpiredPasswords As String, ReportUserID As String) As DataTable

        ' Builds the password report. ReportUserID controls visibility, ReportID adds at most one
        ' report-specific filter, and a non-empty SiteID narrows the result to one site.
        Dim SqlQuery As String = ""
        Dim AssignedToDomainOrHost As String = ""
        Dim combinedTreePath As String = ""
        Dim Location As String = ""
        Dim IsSecurityAdmin As Boolean = False

        Dim dt As New DataTable

        ' These fifteen columns match, in order, the fifteen values passed to Rows.Add below.
        dt.Columns.Add("PasswordListID")
        dt.Columns.Add("TreePath")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Description")
        dt.Columns.Add("AccountType")
        dt.Columns.Add("DomainOrHost")
        dt.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dt.Columns.Add("LastUpdated").DataType = GetType(Date)
        dt.Columns.Add("DaysSinceUpdated")
        dt.Columns.Add("ExpiryDate").DataType = GetType(Date)
        dt.Columns.Add("Dependencies").DataType = GetType(Integer)
        dt.Columns.Add("SiteLocation")


        Using SqlConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Open Connection
            SqlConnection.Open()

            ' Query Database
            SqlQuery = "SELECT DISTINCT Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.ScriptID, AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.PasswordListID, Passwords.HeartbeatPoll, Passwords.HeartbeatStatus, SiteLocations.SiteLocation, "
            ' Dependencies is a correlated count of ResetTasks for each password, so a password
            ' with no tasks shows 0 rather than NULL.
            SqlQuery &= "PasswordLists.TreePath, PasswordLists.PasswordList, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies, PasswordLists.SiteID, "
            ' CombinedTreePath exists in SQL for the ORDER BY. Collapsing '\\' handles the root:
            ' TreePath '\' with list 'Web' gives '\\Web' and then '\Web', while '\Ops' gives
            ' '\Ops\Web'. DaysSinceUpdated counts the day boundaries crossed since LastUpdated.
            SqlQuery &= "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, DATEDIFF(DAY, Passwords.LastUpdated, GetDate()) AS DaysSinceUpdated "
            SqlQuery &= "FROM [Passwords] "
            SqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            ' Account types that match no password would produce rows with NULL password columns,
            ' but the Passwords.Deleted = 0 test later rejects them because a NULL comparison is
            ' not true.
            SqlQuery &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            SqlQuery &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            SqlQuery &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            SqlQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "

            ' With no ReportUserID, only non-private, non-folder lists are reported and no ACL
            ' join is made.
            If ReportUserID = "" Then
                SqlQuery &= "WHERE (Passwords.Deleted = 0) AND (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) "
            Else

                ' The admin check must run before the WHERE is appended. It decides both the extra
                ' joins and how many user placeholders the SQL contains: two for non-admins, one
                ' for admins.
                IsSecurityAdmin = Common.QueryIfSecurityAdmin(ReportUserID, "PS Reporting")

                If Not IsSecurityAdmin Then
                    ' A non-admin sees lists whose ACL names them directly or through a security
                    ' group they belong to, including private lists. Joining ACL and membership
                    ' rows can repeat a password many times, and DISTINCT with GROUP BY collapses
                    ' the repeats.
                    SqlQuery &= "INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                    SqlQuery &= "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                    SqlQuery &= "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                    SqlQuery &= "WHERE (Passwords.Deleted = 0) AND (PasswordLists.Folder = 0) AND ((PasswordListsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?)) "
                Else
                    ' An admin sees every shared list plus private lists whose ACL names them.
                    ' Because this is an inner join, a list still needs at least one ACL row to
                    ' appear.
                    SqlQuery &= "INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                    SqlQuery &= "WHERE (Passwords.Deleted = 0) AND (PasswordLists.Folder = 0) AND (((PasswordLists.PrivatePasswordList = 1) AND (PasswordListsACL.UserID = ?)) OR (PasswordLists.PrivatePasswordList = 0)) "
                End If

            End If

            ' Placeholders appear in this order: the user ID or IDs, then SiteID, then the report
            ' 17 day count. The parameters below are added in the same order because OleDb binds
            ' by position.
            If SiteID <> "" Then SqlQuery &= "AND (PasswordLists.SiteID = ?) "
            ' Report 12 keeps heartbeat-enabled passwords with HeartbeatStatus 0 and a poll time.
            ' Report 13 keeps reset-enabled passwords with ResetStatus 0 and a last reset date.
            ' Both also require reset to be enabled on the list.
            If ReportID = "12" Then SqlQuery &= "AND (Passwords.HeartbeatEnabled = 1 AND Passwords.HeartbeatStatus = 0 AND Passwords.HeartbeatPoll IS NOT NULL) AND (PasswordLists.PasswordResetEnabled = 1) "
            If ReportID = "13" Then SqlQuery &= "AND (Passwords.PasswordResetEnabled = 1 AND Passwords.ResetStatus = 0 AND Passwords.LastResetDate IS NOT NULL) AND (PasswordLists.PasswordResetEnabled = 1) "
            ' Report 14 keeps passwords that require check-out, 15 narrows that to ones with a
            ' non-empty CheckOutUserID, and 16 keeps lists that ask for an access reason.
            If ReportID = "14" Then SqlQuery &= "AND (Passwords.RequiresCheckOut = 1) "
            If ReportID = "15" Then SqlQuery &= "AND (Passwords.RequiresCheckOut = 1 AND Passwords.CheckOutUserID <> '') "
            If ReportID = "16" Then SqlQuery &= "AND (PasswordLists.ProvideAccessReason = 1) "


            If ReportID = "17" Then

                If PasswordListIDs <> "" Then
                    Dim SafeListIDs As New List(Of String)
                    ' Each comma-separated ID is trimmed and kept only if it parses as an Integer.
                    ' The parsed value is re-rendered, so only numeric text reaches the
                    ' concatenated IN list; "4, x ,7" becomes IN (4,7).
                    For Each ListID As String In PasswordListIDs.Split(","c)
                        Dim ParsedListID As Integer
                        If Integer.TryParse(ListID.Trim, ParsedListID) Then SafeListIDs.Add(ParsedListID.ToString)
                    Next
                    SqlQuery &= "AND (PasswordLists.PasswordListID IN (" & String.Join(",", SafeListIDs) & ")) "
                End If

                ' Only the exact string "True" selects the wider window, which covers every expiry
                ' up to N days from now, including past ones. Anything else limits the result to
                ' expiries between now and N days ahead. N is the ExpiringPasswordsPeriod
                ' parameter, so 14 means the next 14 days.
                If QueryExpiredPasswords = "True" Then
                    SqlQuery &= "AND (Passwords.ExpiryDate IS NOT NULL) AND (Passwords.ExpiryDate <= DATEADD(day, ?, GetDate())) "
                Else
                    SqlQuery &= "AND (Passwords.ExpiryDate IS NOT NULL) AND ((Passwords.ExpiryDate <= DATEADD(day, ?, GetDate())) AND (Passwords.ExpiryDate >= GetDate())) "
                End If
            End If

            If ReportID = "18" AndAlso Duration <> "" Then
                ' A Duration of 0 keeps updates since midnight on the first of the current month,
                ' 1 keeps the last 30 days, and larger values keep the last N months. CDbl throws
                ' on non-numeric text. "2.5" passes the > 1 test but fails Int32.TryParse, so it
                ' becomes 30 months. Negative values add no filter.
                If CDbl(Duration) = 0 Then SqlQuery &= "AND (Passwords.LastUpdated >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0)) "
                If CDbl(Duration) = 1 Then SqlQuery &= "AND (Passwords.LastUpdated >=  DATEADD(DAY, -30, GETDATE())) "
                If CDbl(Duration) > 1 Then
                    Dim testVal As Integer
                    If Int32.TryParse(Duration, testVal) Then testVal = CInt(Duration) Else testVal = 30
                    ' testVal is an Integer, so concatenating it adds only digits and a sign. This
                    ' report binds no parameter, which leaves the positional parameter list
                    ' unchanged.
                    SqlQuery &= "AND (Passwords.LastUpdated >=  DATEADD(MONTH, -" & testVal.ToString & ", GETDATE())) "
                End If
            End If

            ' Report 21 keeps passwords whose list has reset enabled while the password itself
            ' does not.
            If ReportID = "21" Then SqlQuery &= "AND (PasswordLists.PasswordResetEnabled = 1 AND Passwords.PasswordResetEnabled = 0) "

            ' SQL Server requires every selected non-aggregate column to appear in the GROUP BY. A
            ' column added to the SELECT above must also be added here, or the query fails.
            SqlQuery &= "GROUP BY Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description,  Passwords.ScriptID, AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.PasswordListID, Passwords.HeartbeatPoll, Passwords.HeartbeatStatus, SiteLocations.SiteLocation, PasswordLists.TreePath, PasswordLists.PasswordList, ADDomains.ADDomainNetBIOS, Hosts.HostName, "
            SqlQuery &= "ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, PasswordLists.SiteID "
            SqlQuery &= "ORDER BY CombinedTreePath ASC, Passwords.UserName"


            Dim SqlCmd As New OleDbCommand(SqlQuery, SqlConnection)
            SqlCmd.CommandTimeout = 0
            ' Non-admins get the same UserID twice, once for the direct ACL placeholder and once
            ' for the group-membership placeholder. Admins have a single placeholder.
            If ReportUserID <> "" Then
                If Not IsSecurityAdmin Then
                    SqlCmd.Parameters.AddWithValue("UserID", ReportUserID)
                    SqlCmd.Parameters.AddWithValue("UserID", ReportUserID)
                Else
                    SqlCmd.Parameters.AddWithValue("UserID", ReportUserID)
                End If
            End If
            If SiteID <> "" Then SqlCmd.Parameters.AddWithValue("SiteID", SiteID)
            ' If() turns a Nothing period into an empty string, so a value is always bound when
            ' report 17's ? placeholder exists.
            If ReportID = "17" Then SqlCmd.Parameters.AddWithValue("ExpiringPasswordsPeriod", If(ExpiringPasswordsPeriod, ""))

            Dim SqlReader As OleDbDataReader = SqlCmd.ExecuteReader()
            If SqlReader.HasRows Then
                While SqlReader.Read

                    ' The domain NetBIOS name takes priority over the host name. With neither, the
                    ' column is empty.
                    If SqlReader("ADDomainNetBIOS").ToString <> "" Then
                        AssignedToDomainOrHost = SqlReader("ADDomainNetBIOS").ToString
                    Else
                        If SqlReader("HostName").ToString <> "" Then
                            AssignedToDomainOrHost = SqlReader("HostName").ToString
                        Else
                            AssignedToDomainOrHost = ""
                        End If
                    End If

                    If SqlReader("SiteID").ToString = "0" Then Location = "Internal" Else Location = SqlReader("SiteLocation").ToString

                    ' Only the exact root "\" is special-cased, to avoid a doubled backslash: "\"
                    ' with "Web" gives "\Web" and "\Ops" with "Web" gives "\Ops\Web". For these
                    ' two shapes the displayed path equals the SQL sort key.
                    If SqlReader("TreePath").ToString = "\" Then
                        combinedTreePath = SqlReader("TreePath").ToString & SqlReader("PasswordList").ToString
                    Else
                        combinedTreePath = SqlReader("TreePath").ToString & "\" & SqlReader("PasswordList").ToString
                    End If

                    ' PasswordID and Dependencies go into Integer columns. DaysSinceUpdated is
                    ' stored as text, and DBNull dates stay empty.
                    dt.Rows.Add(SqlReader("PasswordListID").ToString, combinedTreePath, SqlReader("PasswordList"), SqlReader("PasswordID"), SqlReader("Title").ToString, SqlReader("UserName").ToString, SqlReader("Description").ToString, SqlReader("AccountType"), AssignedToDomainOrHost, SqlReader("ResetStatus"), SqlReader("LastUpdated"), SqlReader("DaysSinceUpdated").ToString, SqlReader("ExpiryDate"), SqlReader("Dependencies"), Location)

                End While
            End If

            ' Disposed explicitly because the Using statement covers only the connection.
            SqlReader.Dispose()
            SqlCmd.Dispose()
        End Using

        Return dt
    End Function

End Class
