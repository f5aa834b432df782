' Builds three report tables from the configured database as shared functions on the controller.
' Each takes SiteID text; when it is not empty, results are limited to that site through a
' positional OleDb parameter. Every query opens its own connection through the SQLNCLI11 provider,
' reads rows with a data reader and appends them to a DataTable, mapping SiteID 0 to "Internal"
' and any other ID to the joined site name. The authentication report runs in stages: system
' settings first, then users, then policy assignments, and only then does it resolve each user's
' display text through GetAuthenticationDescription.
Imports System.Data.OleDb
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description

Partial Public Class ReportingController
    Inherits System.Web.Http.ApiController

    'Reporting Functions
    Public Shared Function PrivAccountUsage(ByVal SiteID As String) As System.Data.DataTable
        ' Collects one row per place a privileged account is referenced, from three sources in
        ' turn: password records, discovery jobs and AD domains. Each source uses inner joins, so
        ' an account with no references yields no rows, and an account referenced three times
        ' yields three rows. Rows are grouped by source in that order and sorted by Description
        ' and Username only within each source, not across the whole table.
        Dim SQL As String = ""
        ' Shared by all rows of all three queries, but reassigned on every row before use, so no
        ' value carries over from one row to the next.
        Dim SiteLocation As String = ""
        Dim ReportDT As New System.Data.DataTable
        ReportDT.Columns.Add("PrivilegedAccountID")
        ReportDT.Columns.Add("Description")
        ReportDT.Columns.Add("UserName")
        ReportDT.Columns.Add("AccountType")
        ' Holds a fixed label naming the source of the row: Passwords, DiscoveryJobs or ADDomains.
        ReportDT.Columns.Add("Table")
        ReportDT.Columns.Add("UsageDetails")
        ReportDT.Columns.Add("SiteLocation")

        'Get all Privileged Account Passwords
        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            SQL = "SELECT PrivilegedAccounts.PrivilegedAccountID, PrivilegedAccounts.Description, PrivilegedAccounts.Username, PrivilegedAccounts.AccountType, PrivilegedAccounts.SiteID, SiteLocations.SiteLocation, "
            ' Joins the folder path and list name with a backslash, then collapses doubled
            ' backslashes; for example TreePath '\IT\' with list 'Servers' gives '\IT\\Servers',
            ' which becomes '\IT\Servers'.
            SQL += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS TreePath, Passwords.Title, Passwords.Username AS PasswordUsername "
            SQL += "FROM [PrivilegedAccounts] "
            SQL += "INNER JOIN [Passwords] ON Passwords.PrivilegedAccountID = PrivilegedAccounts.PrivilegedAccountID "
            SQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PrivilegedAccounts.SiteID "
            ' Excludes the account with ID 0 from every source query.
            SQL += "WHERE (PrivilegedAccounts.PrivilegedAccountID <> 0) "
            ' An empty SiteID adds no filter, so all sites are reported. Otherwise the ?
            ' placeholder is appended and bound below. OleDb matches placeholders by position, not
            ' by name, and each query here has at most one.
            If SiteID <> "" Then SQL += "AND (PrivilegedAccounts.SiteID = ?) "
            SQL += "ORDER BY PrivilegedAccounts.Description, PrivilegedAccounts.Username"
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            ' A timeout of 0 lets the query run without a time limit.
            Command.CommandTimeout = 0
            If SiteID <> "" Then Command.Parameters.AddWithValue("SiteID", SiteID)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            ' When nothing matches, no rows are added and the next source is still queried.
            If DataReader.HasRows Then
                While DataReader.Read
                    ' SiteID 0 is reported as Internal. Any other ID takes the name from the
                    ' left-joined SiteLocations, which becomes empty text when no site row
                    ' matches, because DBNull converts to an empty string.
                    If DataReader.Item("SiteID").ToString = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = DataReader.Item("SiteLocation").ToString
                    End If
                    ' For example, Title 'Web', username 'admin' and path '\IT\Servers' give:
                    ' Password record of details Title = 'Web', Username = 'admin' located in
                    ' Password List '\IT\Servers'.
                    Dim UsageDetails As String = "Password record of details Title = '" & DataReader.Item("Title").ToString & "', Username = '" & DataReader.Item("PasswordUsername").ToString & "' located in Password List '" & DataReader.Item("TreePath").ToString & "'."
                    ' Values must follow the order of the seven columns added above. AccountType
                    ' is passed as the raw reader value and is stored in the table's string
                    ' column.
                    ReportDT.Rows.Add(DataReader.Item("PrivilegedAccountID").ToString, DataReader.Item("Description").ToString, DataReader.Item("UserName").ToString, DataReader.Item("AccountType"), "Passwords", UsageDetails, SiteLocation)
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        'Get all Privileged Account usage in Discovery Jobs
        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            ' Same shape as the password query, but each discovery job that names the account
            ' gives one row.
            SQL = "SELECT PrivilegedAccounts.PrivilegedAccountID, PrivilegedAccounts.Description, PrivilegedAccounts.Username, PrivilegedAccounts.AccountType, PrivilegedAccounts.SiteID, SiteLocations.SiteLocation, DiscoveryJobs.JobName, DiscoveryJobs.JobDescription "
            SQL += "FROM [PrivilegedAccounts] "
            SQL += "INNER JOIN [DiscoveryJobs] ON DiscoveryJobs.PrivilegedAccountID = PrivilegedAccounts.PrivilegedAccountID "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PrivilegedAccounts.SiteID "
            SQL += "WHERE (PrivilegedAccounts.PrivilegedAccountID <> 0) "
            If SiteID <> "" Then SQL += "AND (PrivilegedAccounts.SiteID = ?) "
            SQL += "ORDER BY PrivilegedAccounts.Description, PrivilegedAccounts.Username"
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Command.CommandTimeout = 0
            If SiteID <> "" Then Command.Parameters.AddWithValue("SiteID", SiteID)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    If DataReader.Item("SiteID").ToString = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = DataReader.Item("SiteLocation").ToString
                    End If
                    Dim UsageDetails As String = "Discovery Job record with Job Name = '" & DataReader.Item("JobName").ToString & "' and Job Description = '" & DataReader.Item("JobDescription").ToString & "'."
                    ReportDT.Rows.Add(DataReader.Item("PrivilegedAccountID").ToString, DataReader.Item("Description").ToString, DataReader.Item("UserName").ToString, DataReader.Item("AccountType"), "DiscoveryJobs", UsageDetails, SiteLocation)
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        'Get all Privileged Account usage in AD Discovery Domains
        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            ' Links an account to a domain through ADDomains.PAReadID, so only domains that
            ' reference the account in that column appear.
            SQL = "SELECT PrivilegedAccounts.PrivilegedAccountID, PrivilegedAccounts.Description, PrivilegedAccounts.Username, PrivilegedAccounts.AccountType, PrivilegedAccounts.SiteID, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, ADDomains.FQDN "
            SQL += "FROM [PrivilegedAccounts] "
            SQL += "INNER JOIN [ADDomains] ON ADDomains.PAReadID = PrivilegedAccounts.PrivilegedAccountID "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PrivilegedAccounts.SiteID "
            SQL += "WHERE (PrivilegedAccounts.PrivilegedAccountID <> 0)"
            If SiteID <> "" Then SQL += "AND (PrivilegedAccounts.SiteID = ?) "
            SQL += "ORDER BY PrivilegedAccounts.Description, PrivilegedAccounts.Username"
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Command.CommandTimeout = 0
            If SiteID <> "" Then Command.Parameters.AddWithValue("SiteID", SiteID)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    If DataReader.Item("SiteID").ToString = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = DataReader.Item("SiteLocation").ToString
                    End If
                    Dim UsageDetails As String = "Active Directory Domain record with Domain NetBIOS = '" & DataReader.Item("ADDomainNetBIOS").ToString & "' and Domain FQDN = '" & DataReader.Item("FQDN").ToString & "'."
                    ReportDT.Rows.Add(DataReader.Item("PrivilegedAccountID").ToString, DataReader.Item("Description").ToString, DataReader.Item("UserName").ToString, DataReader.Item("AccountType"), "ADDomains", UsageDetails, SiteLocation)
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        ' The caller gets rows in source order, not in one overall sort.
        Return ReportDT

    End Function

    ''' <summary>
    ''' Lists security group memberships as one row per group and member pair, with the member's
    ''' name and email address. The inner joins leave out groups without members and memberships
    ''' whose user account does not exist. Rows sort by group name, then by the member's first name
    ''' and surname.
    ''' </summary>
    Public Shared Function EnumeratedSecurityGroups(ByVal SiteID As String) As System.Data.DataTable
        Dim SQL As String = ""
        Dim SiteLocation As String = ""
        Dim ReportDT As New System.Data.DataTable
        ReportDT.Columns.Add("SecurityGroupName")
        ReportDT.Columns.Add("Description")
        ReportDT.Columns.Add("DomainNetBIOS")
        ' ADSecurityGroup is the only typed column here. It is Boolean, so the raw reader value is
        ' stored as a flag rather than as text.
        ReportDT.Columns.Add("ADSecurityGroup").DataType = GetType(System.Boolean)
        ReportDT.Columns.Add("FirstName")
        ReportDT.Columns.Add("Surname")
        ReportDT.Columns.Add("EmailAddress")
        ReportDT.Columns.Add("SiteLocation")

        'Add security groups and users to datatable
        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()

            SQL = "SELECT SecurityGroups.SecurityGroupName, SecurityGroups.Description, SecurityGroups.ADDomainNetBIOS AS DomainNetBIOS, SecurityGroups.ADSecurityGroup, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, SecurityGroups.SiteID, SiteLocations.SiteLocation "
            SQL += "FROM [SecurityGroups] "
            SQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = SecurityGroups.SecurityGroupID "
            SQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = SecurityGroups.SiteID "
            ' The site filter is the only WHERE clause in this query, so it starts with WHERE
            ' rather than AND. It filters on the group's site, not the member's.
            If SiteID <> "" Then SQL += "WHERE (SecurityGroups.SiteID = ?) "
            SQL += "ORDER BY SecurityGroups.SecurityGroupName, UserAccounts.FirstName, UserAccounts.Surname"
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Command.CommandTimeout = 0
            If SiteID <> "" Then Command.Parameters.AddWithValue("SiteID", SiteID)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    'If the SiteID of the Group is 0 then set "Internal" as the SiteLocation
                    If DataReader.Item("SiteID").ToString = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = DataReader.Item("SiteLocation").ToString
                    End If
                    ReportDT.Rows.Add(DataReader.Item("SecurityGroupName").ToString, DataReader.Item("Description").ToString, DataReader.Item("DomainNetBIOS").ToString, DataReader.Item("ADSecurityGroup"), DataReader.Item("FirstName").ToString, DataReader.Item("Surname").ToString, DataReader.Item("EmailAddress").ToString, SiteLocation)
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        Return ReportDT

    End Function


    ''' <summary>
    ''' Reports each user's effective authentication option. It loads system-wide settings, lists
    ''' users with their own stored option, gathers options from enabled user account policies, and
    ''' then turns each chosen value into display text with GetAuthenticationDescription before
    ''' copying the shown columns into the returned table.
    ''' </summary>
    Public Shared Function UserAuthenticationOption(ByVal SiteID As String) As System.Data.DataTable
        Dim SQL As String = ""
        Dim SiteLocation As String = ""
        ' These defaults remain in effect if SystemSettings returns no rows: the forms-based flag
        ' is False and both option texts are empty.
        Dim AuthenticationOptionClient As Boolean = False
        Dim AppAuthenticationOptionGroup As String = ""
        Dim PostSAMLAuthentication As String = ""
        'Get Authentication Option settings from SystemSettings Table
        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            SQL = "SELECT FormsBasedAuthentication, AuthenticationOption, PostSAMLAuthentication FROM [SystemSettings] "
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                ' If SystemSettings returns several rows, each one overwrites the previous values,
                ' so the last row read wins.
                While DataReader.Read
                    AuthenticationOptionClient = DataReader.Item("FormsBasedAuthentication")
                    ' This system-wide option later stands in for the value -1, both on users and
                    ' on policies.
                    AppAuthenticationOptionGroup = DataReader.Item("AuthenticationOption").ToString
                    PostSAMLAuthentication = DataReader.Item("PostSAMLAuthentication").ToString
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        'Add User's to a datatable if AppAuthentication group authentication is being used (taken from SystemSettings table)
        Dim ReportDT As New System.Data.DataTable
        ReportDT.Columns.Add("UserID")
        ReportDT.Columns.Add("FirstName")
        ReportDT.Columns.Add("Surname")
        ReportDT.Columns.Add("EmailAddress")
        ' AuthenticationValue holds the raw option value chosen for the user, while
        ' AuthenticationOption receives the description text computed further down.
        ReportDT.Columns.Add("AuthenticationValue")
        ReportDT.Columns.Add("AuthenticationOption")
        ReportDT.Columns.Add("SiteLocation")
        ReportDT.Columns.Add("Enabled").DataType = GetType(System.Boolean)

        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Connection.Open()
            SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.AuthenticationOption, UserAccounts.Enabled, UserAccounts.SiteID, SiteLocations.SiteLocation "
            SQL += "FROM [UserAccounts] "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = UserAccounts.SiteID "
            ' Only users are filtered by site. The policy query below is not, but only policy rows
            ' whose UserID matches a listed user are ever used.
            If SiteID <> "" Then SQL += "WHERE (UserAccounts.SiteID = ?) "
            SQL += "ORDER BY UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname"
            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Command.CommandTimeout = 0
            If SiteID <> "" Then Command.Parameters.AddWithValue("SiteID", SiteID)
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    ' Rows.Add fills columns by position, so the resolved value goes into
                    ' AuthenticationValue and an empty string into AuthenticationOption. For
                    ' example, a user stored with -1 gets the system-wide option as
                    ' AuthenticationValue, while a user whose own field is empty keeps an empty
                    ' AuthenticationValue and may later take a policy's option.
                    Dim AuthenticationOption As String = ""
                    'If User's Authentication option value is -1 then they are using AppAuthentication Group authentication, and not being overriden
                    '------------------------------------------------------------------------------------------------------------------------------
                    If DataReader.Item("AuthenticationOption").ToString = "-1" Then    ' = AppAuthentication Group Authentication
                        AuthenticationOption = AppAuthenticationOptionGroup
                    Else    'User is specifically set to use an override authenticaiton option
                        AuthenticationOption = DataReader.Item("AuthenticationOption").ToString
                    End If

                    'Set Locaiton description
                    If DataReader.Item("SiteID").ToString = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = DataReader.Item("SiteLocation").ToString
                    End If

                    'Add user to datatable
                    ReportDT.Rows.Add(DataReader.Item("UserID").ToString, DataReader.Item("FirstName").ToString, DataReader.Item("Surname").ToString, DataReader.Item("EmailAddress"), AuthenticationOption, "", SiteLocation, DataReader.Item("Enabled"))
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        'Get User Authentication Options for users based on User Account Policies, ordered by OrderIndex
        'UserAccountsTable.AuthenticationOption - If this field is NULL or Empty then the user will be inheriting their authentication option from their User Account Policy, so we'll want to get it from there.
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim AuthenticationOptionDT As New System.Data.DataTable
        AuthenticationOptionDT.Columns.Add("UserID")
        AuthenticationOptionDT.Columns.Add("AuthenticationValue")

        Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            Connection.Open()

            ' First branch: policies granted directly to a user through the ACL's UserID.
            SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.AuthenticationOption, UserAccountPolicies.OrderIndex "
            SQL += "FROM [UserAccountPolicies] "
            SQL += "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            SQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = UserAccountPoliciesACL.UserID "
            ' Each branch considers only enabled policies with a non-empty option. UNION ALL keeps
            ' duplicates, so a user covered twice gets two rows, and the matching loop below
            ' resolves them by overwriting.
            SQL += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPolicies.AuthenticationOption <> '') "

            SQL += "UNION ALL "

            ' Second branch: policies granted to a security group, expanded to one row per member
            ' through SecurityGroupsMembership.
            SQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.AuthenticationOption, UserAccountPolicies.OrderIndex "
            SQL += "FROM [UserAccountPolicies] "
            SQL += "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            SQL += "LEFT OUTER JOIN SecurityGroupsMembership ON SecurityGroupsMembership.SecurityGroupID = UserAccountPoliciesACL.SecurityGroupID "
            SQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
            SQL += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPolicies.AuthenticationOption <> '') "

            SQL += "UNION ALL "

            ' Third branch: the comma join pairs every user account with each enabled policy that
            ' has an ACL row with UserID '0' and SecurityGroupID 0, so each such policy produces a
            ' row for every user.
            SQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.AuthenticationOption, UserAccountPolicies.OrderIndex "
            SQL += "FROM [UserAccounts], [UserAccountPolicies] "
            SQL += "INNER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            SQL += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPolicies.AuthenticationOption <> '') AND (UserAccountPoliciesACL.UserID = '0') AND (UserAccountPoliciesACL.SecurityGroupID = 0) "

            ' This ORDER BY sorts the whole union, not just the last branch, and the overwrite
            ' loop below depends on that order.
            SQL += "ORDER BY UserAccountPolicies.OrderIndex"

            Dim Command As New System.Data.OleDb.OleDbCommand(SQL, Connection)
            Command.CommandTimeout = 0
            Dim DataReader As System.Data.OleDb.OleDbDataReader = Command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    Dim AuthenticationOption As String = ""
                    'If User's Authentication option value is -1 then they are using AppAuthentication Group authentication, and not being overriden
                    '------------------------------------------------------------------------------------------------------------------------------
                    If DataReader.Item("AuthenticationOption").ToString = "-1" Then    ' = AppAuthentication Group Authentication
                        ' A policy value of -1 resolves to the system-wide option in the same way
                        ' as a user value of -1.
                        AuthenticationOption = AppAuthenticationOptionGroup
                    Else    'User is specifically set to use an override authenticaiton option
                        AuthenticationOption = DataReader.Item("AuthenticationOption").ToString
                    End If

                    'Add User's Authentication Option to Datatable
                    AuthenticationOptionDT.Rows.Add(DataReader.Item("UserID").ToString, AuthenticationOption)
                End While
            End If
            DataReader.Dispose()
            Command.Dispose()
        End Using

        'If there is at least 1 record in the AuthenticationOptionDT datatable then get the Users Authentication Options declared in that table
        '----------------------------------------------------------------------------------------------------------------------------------------
        If AuthenticationOptionDT.Rows.Count <> "0" Then
            'Get Users on the Reporting Datatable
            For Each User As Object In ReportDT.Rows
                ' Each user first gets the description of their own value. Users with a non-empty
                ' value keep it, and users with no matching policy keep the description of an
                ' empty value.
                User("AuthenticationOption") = GetAuthenticationDescription(AuthenticationOptionClient, User("AuthenticationValue"), PostSAMLAuthentication)
                'Get the Users Authentication Option from the Users Authentication Policy Settings Datatable
                For Each Row As DataRow In AuthenticationOptionDT.Rows
                    ' Every matching row overwrites the previous one, so the last match wins.
                    ' Because rows arrive ordered by OrderIndex ascending, that is the highest
                    ' OrderIndex. For example, if policies with OrderIndex 1 and 3 both cover
                    ' a user, the value from 3 is kept. A matching policy applies only when
                    ' the user's own AuthenticationValue is empty.
                    If User("UserID") = Row("UserID") AndAlso User("AuthenticationValue").ToString = "" Then
                        'Add the User Account Policy Authentication Option to the Users' row
                        User("AuthenticationOption") = GetAuthenticationDescription(AuthenticationOptionClient, Row("AuthenticationValue"), PostSAMLAuthentication)
                    End If
                Next
            Next
        Else
            For Each User As Object In ReportDT.Rows
                ' Same conversion as the first step of the policy branch, applied to every user.
                User("AuthenticationOption") = GetAuthenticationDescription(AuthenticationOptionClient, User("AuthenticationValue"), PostSAMLAuthentication)
            Next
        End If

        'Extract columns we want to display on the report in the order we want (due to bug in SSRS rdlc files)
        Dim ReturnDT As New System.Data.DataTable
        ReturnDT.Columns.Add("UserID")
        ReturnDT.Columns.Add("FirstName")
        ReturnDT.Columns.Add("Surname")
        ReturnDT.Columns.Add("EmailAddress")
        ReturnDT.Columns.Add("AuthenticationOption")
        ReturnDT.Columns.Add("SiteLocation")
        ReturnDT.Columns.Add("Enabled").DataType = GetType(System.Boolean)
        ' Copies each user's row into the narrower table, leaving out the raw AuthenticationValue,
        ' so only the resolved description reaches the report.
        For Each User As Object In ReportDT.Rows
            ReturnDT.Rows.Add(User("UserID").ToString, User("FirstName").ToString, User("Surname").ToString, User("EmailAddress").ToString, User("AuthenticationOption").ToString, User("SiteLocation").ToString, User("Enabled"))
        Next

        ' The working tables are disposed here, once all their values have been copied into
        ' ReturnDT.
        ReportDT.Dispose()
        AuthenticationOptionDT.Dispose()

        ' The returned table holds one row per listed user, in UserID order from the user query.
        Return ReturnDT

    End Function

End Class
