' Shared helpers on Common that read and write the application's database for API endpoints and
' background jobs. They store re-encrypted credentials, look up single values by ID or name, queue
' notification emails, check that a referenced record exists, and flag the progress of site
' location jobs. Every method opens its own connection from the same configured connection string,
' so there is no shared connection state. The only shared inputs are SystemSettings and
' Common.PassiveNode. Writes go through OleDb with positional "?" placeholders over the SQLNCLI11
' provider, while reads use SqlClient with named "@" parameters.
Imports System.Data.OleDb
Imports PasswordstateAPI.Passwordstate.Crypto
Imports PasswordstateAPI.DevartSQL
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.ServiceModel
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Configuration
Imports PasswordstateAPI.WebServiceV4
Imports System.Web
Imports System.Web.Script.Serialization


Partial Public Class Common
    Inherits System.Web.Http.ApiController


#Region "Shared Functions"

    ''' <summary>
    ''' Pushes a new password for one stored credential into every place that keeps a copy of it.
    ''' Each value is encrypted with AES_Encrypt before it is written. The system settings columns
    ''' are touched only for AD accounts whose user name matches a configured account. The
    ''' PrivilegedAccounts and BackupSettings rows keyed by PasswordID are always updated. Each
    ''' statement runs on its own connection and is committed on its own, so a failure part-way
    ''' leaves the earlier updates in place.
    ''' </summary>
    Public Shared Sub UpdateSystemSettingsAndPrivilegedAccountsPasswords(PasswordID As String, UserName As String, Password As String, ADAccount As Boolean)

        ' Update service account passwords in system settings and Local Accounts
        Dim SqlQuery As String = ""

        ' With ADAccount False, both SystemSettings checks are skipped entirely, even if UserName
        ' happens to equal a configured name.
        If ADAccount = True Then
            ' Only check system settings if this is for an AD account
            If UserName = SystemSettings.MB_DomainName & "\" & SystemSettings.MB_UserName Then
                Using MyConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    ' There is no WHERE clause, so MB_Password is set on every row of
                    ' SystemSettings.
                    SqlQuery = "UPDATE [SystemSettings] SET MB_Password = ?"
                    Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                    ' OleDb binds parameters by position, not by name, so the order of
                    ' AddWithValue calls must follow the order of the "?" marks.
                    MyCommand.Parameters.AddWithValue("MB_Password", AES_Encrypt(Password))

                    MyConnection.Open()
                    MyCommand.ExecuteNonQuery()
                    MyConnection.Close()
                    MyCommand.Dispose()
                    MyConnection.Dispose()
                End Using
            End If

            ' This is compared with ProxyUserName exactly as stored, with no domain prefix added,
            ' unlike the check above.
            If UserName = SystemSettings.ProxyUserName Then
                Using MyConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    ' This also has no WHERE clause, so ProxyPassword is set on every
                    ' SystemSettings row.
                    SqlQuery = "UPDATE [SystemSettings] SET ProxyPassword = ?"
                    Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                    MyCommand.Parameters.AddWithValue("ProxyPassword", AES_Encrypt(Password))

                    MyConnection.Open()
                    MyCommand.ExecuteNonQuery()
                    MyConnection.Close()
                    MyCommand.Dispose()
                    MyConnection.Dispose()
                End Using
            End If
        End If

        ' This runs for AD and non-AD accounts alike. Zero matching rows is not an error; the
        ' update simply changes nothing.
        Using MyConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SqlQuery = "UPDATE [PrivilegedAccounts] SET Password = ? "
            SqlQuery += "WHERE (PasswordID = ?)"
            Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
            ' The password is encrypted here, and again below, by a separate AES_Encrypt call
            ' rather than by reusing one encrypted value.
            MyCommand.Parameters.AddWithValue("Password", AES_Encrypt(Password))
            ' The positional order is Password first, then PasswordID, matching the SET and WHERE
            ' placeholders.
            MyCommand.Parameters.AddWithValue("PasswordID", PasswordID)

            MyConnection.Open()
            MyCommand.ExecuteNonQuery()
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Using

        ' Any backup setting that references the same PasswordID gets the new password too, so
        ' backups keep working after a rotation.
        Using MyConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SqlQuery = "UPDATE [BackupSettings] SET BackupPassword = ? "
            SqlQuery += "WHERE (PasswordID = ?)"
            Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("BackupPassword", AES_Encrypt(Password))
            MyCommand.Parameters.AddWithValue("PasswordID", PasswordID)

            MyConnection.Open()
            MyCommand.ExecuteNonQuery()
            MyConnection.Close()
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Returns privileged account rows with their secret fields decrypted, in a DataTable whose
    ''' columns are fixed here. The lookup mode comes from the two filters. With both empty, all
    ''' accounts are returned sorted by Description. With only Description given, rows are matched
    ''' by exact Description. With a PrivilegedAccountID given, rows are matched by ID and
    ''' Description is ignored. For example, ("", "Domain Admin", True) searches by description, and
    ''' ("5", "x", False) searches by ID 5.
    ''' </summary>
    Public Shared Function QueryPrivilegedAccount(PrivilegedAccountID As String, Description As String, ExcludeNotRequiredRecord As Boolean) As DataTable

        Dim PrivilegedAccountsTable As New DataTable
        Dim SqlQuery As String = ""

        ' Only the two ID columns are typed Int32. The other columns stay untyped, so they take
        ' the String default.
        PrivilegedAccountsTable.Columns.Add("PrivilegedAccountID").DataType = GetType(Int32)
        PrivilegedAccountsTable.Columns.Add("Description")
        PrivilegedAccountsTable.Columns.Add("UserName")
        PrivilegedAccountsTable.Columns.Add("Password")
        PrivilegedAccountsTable.Columns.Add("PasswordID").DataType = GetType(Int32)
        PrivilegedAccountsTable.Columns.Add("KeyType")
        PrivilegedAccountsTable.Columns.Add("PassPhrase")
        PrivilegedAccountsTable.Columns.Add("PrivateKey")
        PrivilegedAccountsTable.Columns.Add("AccountType")
        PrivilegedAccountsTable.Columns.Add("EnablePassword")

        ' This uses the configured connection string as is, without the OleDb provider prefix
        ' added in the update methods.
        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            ' Empty is the only "not given" marker. Neither filter is checked for Nothing, so an
            ' empty string is the value that selects the list-all query.
            If Description = "" And PrivilegedAccountID = "" Then
                SqlQuery = "SELECT PrivilegedAccounts.* "
                SqlQuery += "FROM [PrivilegedAccounts] "
                SqlQuery += "ORDER BY PrivilegedAccounts.Description"
            ElseIf PrivilegedAccountID = "" Then
                SqlQuery = "SELECT * FROM [PrivilegedAccounts] WHERE (Description = @Description) "
            Else
                SqlQuery = "SELECT * FROM [PrivilegedAccounts] WHERE PrivilegedAccountID = @PrivilegedAccountID"
            End If

            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)

            ' Parameters are added only in the two filtered modes. This mirrors the branch above,
            ' so each query receives exactly the placeholder it names.
            If Not (Description = "" And PrivilegedAccountID = "") Then

                If PrivilegedAccountID = "" Then
                    MyCommand.Parameters.AddWithValue("@Description", Description)
                Else
                    MyCommand.Parameters.AddWithValue("@PrivilegedAccountID", PrivilegedAccountID)
                End If

            End If

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' When ExcludeNotRequiredRecord is True, the row whose ID is 0 is dropped.
                    ' With False, it is returned like any other row.
                    If Not (ExcludeNotRequiredRecord = True And dr("PrivilegedAccountID").ToString = "0") Then ' to exclude the First record in Privileged Accounts

                        ' The values are added positionally and must stay in the column order
                        ' declared above. Each encrypted field is passed through CheckNullByte
                        ' before AES_Decrypt.
                        PrivilegedAccountsTable.Rows.Add(dr("PrivilegedAccountID"), dr("Description").ToString, dr("UserName").ToString, AES_Decrypt(CheckNullByte(dr("Password"))), dr("PasswordID"), dr("KeyType").ToString, AES_Decrypt(CheckNullByte(dr("PassPhrase"))), AES_Decrypt(CheckNullByte(dr("PrivateKey"))), dr("AccountType").ToString, AES_Decrypt(CheckNullByte(dr("Password"))))

                    End If

                End While
            End If

        End Using

        ' If nothing matches, the table is returned empty but with all its columns, never Nothing.
        Return PrivilegedAccountsTable

    End Function


    ''' <summary>
    ''' Returns the decrypted API key for a user, or "" if no UserAccounts row has that UserID.
    ''' </summary>
    Public Shared Function QueryUsersAPIKey(UserID As String) As String
        Dim SqlQuery As String = ""
        Dim APIKey As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT APIKey FROM [UserAccounts] WHERE UserID = @UserID"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@UserID", UserID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' The decrypted key is passed to ExtractPasswordValue together with the table,
                    ' key column, ID and column name, and its result becomes the return value. If
                    ' several rows were read, the last one would win.
                    APIKey = ExtractPasswordValue("UserAccounts", "UserID", UserID, "APIKey", AES_Decrypt(CheckNullByte(dr("APIKey"))))

                End While
            End If
        End Using

        Return APIKey

    End Function


    ''' <summary>
    ''' Builds a display name as "FirstName Surname" with a single space between them.
    ''' </summary>
    Public Shared Function QueryUserName(UserID As String) As String
        Dim SqlQuery As String = ""
        Dim UserName As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT FirstName, Surname FROM [UserAccounts] WHERE UserID = @UserID"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@UserID", UserID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' A NULL part converts to "" through ToString. So a user with both names NULL
                    ' yields " ", while a missing user yields "".
                    UserName = dr("FirstName").ToString & " " & dr("Surname").ToString

                End While
            End If
        End Using

        Return UserName

    End Function


    ''' <summary>
    ''' Returns the group's name, or "" when no SecurityGroups row has that ID.
    ''' </summary>
    Public Shared Function QuerySecurityGroupName(SecurityGroupID As String) As String
        Dim SqlQuery As String = ""
        Dim SecurityGroupName As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT SecurityGroupName FROM [SecurityGroups] WHERE SecurityGroupID = @SecurityGroupID"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    SecurityGroupName = dr("SecurityGroupName").ToString

                End While
            End If
        End Using

        Return SecurityGroupName

    End Function


#Region "Queries used in Discovery and Heartbeats"

    ''' <summary>
    ''' Resolves a host name to its HostID as a string, or "" if none is found. Callers can test for
    ''' "" instead of catching an error.
    ''' </summary>
    Public Shared Function QueryHostID(HostName As String) As String
        Dim SqlQuery As String = ""
        Dim HostID As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            ' Only rows with Folder = 0 can match, so entries flagged as folders are never
            ' returned, even if their name matches.
            SqlQuery = "SELECT HostID FROM [Hosts] WHERE (Hosts.Folder = 0) AND HostName = @HostName"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@HostName", HostName)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' If two hosts share a name, the reader loop keeps overwriting, and the HostID
                    ' of the last row read is returned.
                    HostID = dr("HostID").ToString

                End While
            End If

        End Using

        Return HostID

    End Function

    ''' <summary>
    ''' This is declared without a return type, so callers receive an Object that holds the String,
    ''' "" when nothing is found.
    ''' </summary>
    Public Shared Function QueryHostOperatingSystem(HostID As String)
        Dim SqlQuery As String = ""
        Dim OperatingSystem As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            ' The same Folder = 0 filter as QueryHostID applies, so a folder's ID never returns an
            ' operating system.
            SqlQuery = "SELECT OperatingSystem FROM [Hosts] WHERE (Hosts.Folder = 0) AND HostID = @HostID"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@HostID", HostID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    OperatingSystem = dr("OperatingSystem").ToString

                End While
            End If
        End Using

        Return OperatingSystem

    End Function

    ''' <summary>
    ''' Maps a domain's NetBIOS name to its ADDomainID string, or "" when it is not registered.
    ''' </summary>
    Public Shared Function QueryADDomainID(ADDomainNetBIOS As String) As String

        Dim SqlQuery As String = ""
        Dim ADDomainID As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT ADDomainID FROM [ADDomains] WHERE ADDomainNetBIOS = @ADDomainNetBIOS"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@ADDomainNetBIOS", ADDomainNetBIOS)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ADDomainID = dr("ADDomainID").ToString

                End While
            End If
        End Using

        Return ADDomainID

    End Function

    ''' <summary>
    ''' Reverse of QueryAccountTypeID. It returns the type's name for an ID, or "".
    ''' </summary>
    Public Shared Function QueryAccountType(AccountTypeID As String) As String

        Dim SqlQuery As String = ""
        Dim AccountType As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT AccountType FROM [AccountTypes] WHERE AccountTypeID = @AccountTypeID"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@AccountTypeID", AccountTypeID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    AccountType = dr("AccountType").ToString

                End While
            End If
        End Using

        Return AccountType

    End Function

    ''' <summary>
    ''' Returns the AccountTypeID for a type name. The default here is "0" rather than "", so
    ''' callers get a numeric-looking string even when the name is unknown.
    ''' </summary>
    Public Shared Function QueryAccountTypeID(AccountType As String) As String

        Dim SqlQuery As String = ""
        Dim AccountTypeID As String = "0"

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT AccountTypeID FROM [AccountTypes] WHERE AccountType = @AccountType"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@AccountType", AccountType)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    AccountTypeID = dr("AccountTypeID").ToString

                End While
            End If
        End Using

        Return AccountTypeID

    End Function

    ''' <summary>
    ''' Same lookup as QueryAccountType, but only for types marked Managed = 1. An existing but
    ''' unmanaged type therefore returns "", the same as a missing one.
    ''' </summary>
    Public Shared Function QueryManagedAccountType(AccountTypeID As String) As String

        Dim SqlQuery As String = ""
        Dim AccountType As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()
            SqlQuery = "SELECT AccountType FROM [AccountTypes] WHERE (AccountTypeID = @AccountTypeID) AND (Managed = 1)"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@AccountTypeID", AccountTypeID)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    AccountType = dr("AccountType").ToString

                End While
            End If
        End Using

        Return AccountType

    End Function


    ''' <summary>
    ''' Reports whether the name is a registered AD domain's NetBIOS name. Any other value, such as
    ''' a host name, returns False.
    ''' </summary>
    Public Shared Function QueryIfADDomain(DomainOrHost As String) As Boolean

        Dim SqlQuery As String = ""
        Dim FoundMatch As Boolean = False
        Dim dr As SqlClient.SqlDataReader

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            SqlQuery = "SELECT ADDomainID FROM [ADDomains] WHERE ADDomainNetBIOS = @ADDomainNetBIOS"
            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@ADDomainNetBIOS", DomainOrHost)

            dr = MyCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()

                    ' One row is enough. Further rows only set the same flag again.
                    FoundMatch = True

                End While
            End If

            dr.Dispose()

        End Using

        Return FoundMatch

    End Function

#End Region


#Region "Email Alert Functions"

    ''' <summary>
    ''' Queues one notification email row in QueuedEmail; actual sending happens elsewhere. Nothing
    ''' is written on a passive node, when there is no recipient address or mail server, when the
    ''' category's template is disabled, when the recipient is blocked for the category, or when the
    ''' recipient's account is not enabled.
    ''' </summary>
    Public Shared Sub QueueEmail(Category As String, UserID As String, ToAddress As String, ToFirstName As String, PasswordList As String, PasswordTitle As String, PermissionType As String, AccessExpiresAt As String, AccessExpiresOnPasswordChange As String, AdditionalBodyText As String, PasswordListID As String, PasswordID As String, FromFirstName As String, FromSurname As String)

        Dim SqlQuery As String = ""
        Dim blnNotificationEnabled As Boolean = False

        ' When no expiry is given, the column is written as NULL.
        Dim AccessExpiresAtData As Object = DBNull.Value

        ' Passive nodes return before any database work, so they never create email rows.
        If Common.PassiveNode Then
            Exit Sub
        End If

        If AccessExpiresAt <> "" Then
            ' The string is parsed by CDate using the current culture. An unparseable value throws
            ' here, before any query runs.
            AccessExpiresAtData = CDate(AccessExpiresAt)
        End If


        ' First check if the current notification is enabled on the global settings
        blnNotificationEnabled = CheckIfEmailTemplateEnabled(Category)

        ' VB's And evaluates all three operands. The template lookup above has already run either
        ' way, even when the address is empty.
        If ToAddress <> "" And SystemSettings.MailServer <> "" And blnNotificationEnabled = True Then
            Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                MyConnection.Open()
                Dim dr As SqlClient.SqlDataReader

                ' The query collects blocks from two sources joined by UNION. One is
                ' notification-group blocks that apply to the user directly through
                ' EmailNotificationGroupsACL or through any security group the user belongs to.
                ' The other is a per-user block in BlockedNotifications. Any returned row means
                ' the email is suppressed.
                SqlQuery = "SELECT NotificationID "
                SqlQuery += "FROM [BlockedEmailNotificationGroups] "
                SqlQuery += "WHERE (Category = @Category) AND (EmailNotificationGroupID IN "
                SqlQuery += "(SELECT EmailNotificationGroupsACL.EmailNotificationGroupID "
                SqlQuery += "FROM [EmailNotificationGroupsACL] "
                SqlQuery += "LEFT OUTER JOIN [SecurityGroupsMembership] ON EmailNotificationGroupsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SqlQuery += "LEFT OUTER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SqlQuery += "WHERE (EmailNotificationGroupsACL.UserID = @UserID) OR (SecurityGroupsMembership.UserID = @UserID))) "
                SqlQuery += "UNION "
                SqlQuery += "SELECT NotificationID "
                SqlQuery += "FROM BlockedNotifications "
                SqlQuery += "WHERE (Category = @Category) AND (UserID = @UserID) "

                Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
                MyCommand.Parameters.AddWithValue("@Category", Category)
                MyCommand.Parameters.AddWithValue("@UserID", UserID)
                dr = MyCommand.ExecuteReader()

                If dr.HasRows = False Then ' If the User ID or one of the Security Groups he is a member of has been blocked, don't create the email record in the database

                    ' Check to see if account is enabled before queuing the email
                    Using MyConnection2 As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        ' A second connection is opened because the reader dr is still open on the
                        ' first one, and a SqlConnection cannot run another command while a reader
                        ' is open on it.
                        MyConnection2.Open()
                        SqlQuery = "SELECT UserID "
                        SqlQuery += "FROM [UserAccounts] "
                        SqlQuery += "WHERE (UserID = @UserID) AND (Enabled = 1)"
                        Dim MyCommand2 As New SqlClient.SqlCommand(SqlQuery, MyConnection2)
                        MyCommand2.Parameters.AddWithValue("@UserID", UserID)
                        Dim dr2 As SqlClient.SqlDataReader
                        dr2 = MyCommand2.ExecuteReader()

                        ' Disabled accounts and unknown UserIDs both return no rows, so neither
                        ' gets an email queued.
                        If dr2.HasRows Then ' Only queue email if user account is enabled

                            ' A third connection is used for the insert because both readers are
                            ' still open on the other two connections.
                            Dim MyConnection3 As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                            SqlQuery = "INSERT INTO [QueuedEmail] (Category, ToEmailAddress, ToFirstName, PasswordList, PasswordTitle, PermissionType, AccessExpiresAt, AccessExpiresOnPasswordChange, AdditionalBodyText, FromFirstName, FromSurname, EmailDate, PasswordListID, PasswordID, ToUserID) "
                            SqlQuery += "VALUES (@Category, @ToEmailAddress, @ToFirstName, @PasswordList, @PasswordTitle, @PermissionType, @AccessExpiresAt, @AccessExpiresOnPasswordChange, @AdditionalBodyText, @FromFirstName, @FromSurname, @EmailDate, @PasswordListID, @PasswordID, @ToUserID)"
                            Dim MyCommand3 As New SqlClient.SqlCommand(SqlQuery, MyConnection3)
                            MyCommand3.Parameters.AddWithValue("@Category", Category)
                            MyCommand3.Parameters.AddWithValue("@ToEmailAddress", ToAddress)
                            MyCommand3.Parameters.AddWithValue("@ToFirstName", ToFirstName)
                            MyCommand3.Parameters.AddWithValue("@PasswordList", PasswordList)
                            MyCommand3.Parameters.AddWithValue("@PasswordTitle", PasswordTitle)
                            MyCommand3.Parameters.AddWithValue("@PermissionType", PermissionType)
                            MyCommand3.Parameters.AddWithValue("@AccessExpiresAt", AccessExpiresAtData)
                            MyCommand3.Parameters.AddWithValue("@AccessExpiresOnPasswordChange", AccessExpiresOnPasswordChange)
                            ' For "Guest Access", the caller's AdditionalBodyText is replaced by a
                            ' fixed explanatory sentence.
                            If PermissionType = "Guest Access" Then
                                MyCommand3.Parameters.AddWithValue("@AdditionalBodyText", "(Required as you are being granted access to an individual Password)")
                            Else
                                MyCommand3.Parameters.AddWithValue("@AdditionalBodyText", AdditionalBodyText)
                            End If
                            MyCommand3.Parameters.AddWithValue("@FromFirstName", FromFirstName)
                            MyCommand3.Parameters.AddWithValue("@FromSurname", FromSurname)
                            ' The queue timestamp comes from Common.GetCurrentDateTime, not from
                            ' the database server clock.
                            MyCommand3.Parameters.AddWithValue("@EmailDate", Common.GetCurrentDateTime)
                            MyCommand3.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                            MyCommand3.Parameters.AddWithValue("@PasswordID", PasswordID)
                            MyCommand3.Parameters.AddWithValue("@ToUserID", UserID)

                            ' The connection is opened only now, just around the insert, and is
                            ' closed by the Using block.
                            Using MyConnection3
                                MyConnection3.Open()
                                MyCommand3.ExecuteNonQuery()
                            End Using

                        End If

                        dr2.Dispose()

                    End Using

                End If

                dr.Dispose()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Reads the Enabled flag of the EmailTemplates row for the category. A category with no
    ''' template row returns False, which also blocks QueueEmail.
    ''' </summary>
    Public Shared Function CheckIfEmailTemplateEnabled(Category As String) As Boolean

        Dim SqlQuery As String = ""
        Dim Enabled As Boolean = False

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            SqlQuery = "SELECT Enabled "
            SqlQuery += "FROM [EmailTemplates] "
            SqlQuery += "WHERE (Category = @Category)"

            ' The command is rebuilt here because the one created above was given the still-empty
            ' query text.
            MyCommand = New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@Category", Category)

            Dim dr As SqlClient.SqlDataReader = MyCommand.ExecuteReader()

            If dr.HasRows Then
                While dr.Read()

                    ' If more than one template row shared a category, the last one read would
                    ' decide the result.
                    Enabled = CBool(dr("Enabled"))

                End While
            End If

            dr.Dispose()
            MyCommand.Dispose()

        End Using

        Return Enabled

    End Function

#End Region


#Region "Dynamic Script Host Functions"
    ''' <summary>
    ''' Checks that a ScriptID exists in Scripts. When it does not, the method hands
    ''' ShowHttpResponseMessage a 400 Bad Request message. When it does, the method returns without
    ''' doing anything else.
    ''' </summary>
    Public Shared Sub CheckResetScriptExists(ScriptID As String)

        Dim SqlQuery As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            SqlQuery = "SELECT ScriptID "
            SqlQuery += "FROM [Scripts] "
            SqlQuery += "WHERE (ScriptID = @ScriptID)"

            MyCommand = New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@ScriptID", ScriptID)

            Dim dr As SqlClient.SqlDataReader
            dr = MyCommand.ExecuteReader()
            ' Only the presence of rows is checked; the reader is never advanced.
            If Not dr.HasRows Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The ScriptID was not found in the database."), True)
            End If

            dr.Dispose()
            MyCommand.Dispose()

        End Using

    End Sub

    ''' <summary>
    ''' Same existence check as CheckResetScriptExists, but against the ValidationScripts table and
    ''' with its own error message.
    ''' </summary>
    Public Shared Sub CheckValidationScriptExists(ScriptID As String)

        Dim SqlQuery As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            SqlQuery = "SELECT ScriptID "
            SqlQuery += "FROM [ValidationScripts] "
            SqlQuery += "WHERE (ScriptID = @ScriptID)"

            MyCommand = New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@ScriptID", ScriptID)

            Dim dr As SqlClient.SqlDataReader
            dr = MyCommand.ExecuteReader()
            If Not dr.HasRows Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The ValidationScriptID was not found in the database."), True)
            End If

            dr.Dispose()
            MyCommand.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Same existence check pattern, applied to PrivilegedAccounts by PrivilegedAccountID.
    ''' </summary>
    Public Shared Sub CheckPrivilegedAccountExists(PrivilegedAccountID As String)

        Dim SqlQuery As String = ""

        Using MyConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            Dim MyCommand As New SqlClient.SqlCommand(SqlQuery, MyConnection)
            SqlQuery = "SELECT PrivilegedAccountID "
            SqlQuery += "FROM [PrivilegedAccounts] "
            SqlQuery += "WHERE (PrivilegedAccountID = @PrivilegedAccountID)"

            MyCommand = New SqlClient.SqlCommand(SqlQuery, MyConnection)
            MyCommand.Parameters.AddWithValue("@PrivilegedAccountID", PrivilegedAccountID)

            Dim dr As SqlClient.SqlDataReader
            dr = MyCommand.ExecuteReader()
            If Not dr.HasRows Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The PrivilegedAccountID was not found in the database."), True)
            End If

            dr.Dispose()
            MyCommand.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Sets or clears the in-progress flag for one kind of job on a site location. ProgressType
    ''' must be exactly one of "Discovery Job", "Account Heartbeat", "Host Heartbeat" or "Password
    ''' Reset"; any other value updates nothing. When InProgress is False, Duration is stored as
    ''' well.
    ''' </summary>
    Public Shared Sub UpdateSiteLocationProgressFields(SiteID As String, InProgress As Boolean, ProgressType As String, Duration As String)

        Dim SqlQuery As String = ""

        ' At most one of the four blocks below can match, so the connection is opened once at
        ' most.
        Using MyConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' For example, ("3", False, "Discovery Job", d) sets DiscoveryInProgress = False and
            ' DiscoveryDuration = d for SiteID 3. With True instead, only the flag is set and the
            ' stored duration is left unchanged.
            If ProgressType = "Discovery Job" Then
                If InProgress = False Then
                    SqlQuery = "UPDATE [SiteLocations] SET DiscoveryInProgress = ?, DiscoveryDuration = ? WHERE SiteID = ?"
                Else
                    SqlQuery = "UPDATE [SiteLocations] SET DiscoveryInProgress = ? WHERE SiteID = ?"
                End If
                Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                ' Positional binding means the flag must come first, then the optional duration,
                ' then SiteID last. Adding the duration only when InProgress is False keeps the
                ' count equal to the "?" marks in whichever statement was chosen.
                MyCommand.Parameters.AddWithValue("DiscoveryInProgress", InProgress)
                If InProgress = False Then
                    MyCommand.Parameters.AddWithValue("DiscoveryDuration", Duration)
                End If
                MyCommand.Parameters.AddWithValue("SiteID", SiteID)

                MyConnection.Open()
                MyCommand.ExecuteNonQuery()
                MyConnection.Close()
                MyCommand.Dispose()
                MyConnection.Dispose()
            End If

            ' This block follows the same flag, duration and SiteID pattern as the discovery
            ' block, using the AccountHeartbeat columns.
            If ProgressType = "Account Heartbeat" Then
                If InProgress = False Then
                    SqlQuery = "UPDATE [SiteLocations] SET AccountHeartbeatInProgress = ?, AccountHeartbeatDuration = ? WHERE SiteID = ?"
                Else
                    SqlQuery = "UPDATE [SiteLocations] SET AccountHeartbeatInProgress = ? WHERE SiteID = ?"
                End If
                Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                MyCommand.Parameters.AddWithValue("AccountHeartbeatInProgress", InProgress)
                If InProgress = False Then
                    MyCommand.Parameters.AddWithValue("AccountHeartbeatDuration", Duration)
                End If
                MyCommand.Parameters.AddWithValue("SiteID", SiteID)

                MyConnection.Open()
                MyCommand.ExecuteNonQuery()
                MyConnection.Close()
                MyCommand.Dispose()
                MyConnection.Dispose()
            End If

            ' This block follows the same pattern for the HostHeartbeat columns.
            If ProgressType = "Host Heartbeat" Then
                If InProgress = False Then
                    SqlQuery = "UPDATE [SiteLocations] SET HostHeartbeatInProgress = ?, HostHeartbeatDuration = ? WHERE SiteID = ?"
                Else
                    SqlQuery = "UPDATE [SiteLocations] SET HostHeartbeatInProgress = ? WHERE SiteID = ?"
                End If
                Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                MyCommand.Parameters.AddWithValue("HostHeartbeatInProgress", InProgress)
                If InProgress = False Then
                    MyCommand.Parameters.AddWithValue("HostHeartbeatDuration", Duration)
                End If
                MyCommand.Parameters.AddWithValue("SiteID", SiteID)

                MyConnection.Open()
                MyCommand.ExecuteNonQuery()
                MyConnection.Close()
                MyCommand.Dispose()
                MyConnection.Dispose()
            End If

            ' This block follows the same pattern for the PasswordReset columns.
            If ProgressType = "Password Reset" Then
                If InProgress = False Then
                    SqlQuery = "UPDATE [SiteLocations] SET PasswordResetInProgress = ?, PasswordResetDuration = ? WHERE SiteID = ?"
                Else
                    SqlQuery = "UPDATE [SiteLocations] SET PasswordResetInProgress = ? WHERE SiteID = ?"
                End If
                Dim MyCommand As New OleDb.OleDbCommand(SqlQuery, MyConnection)
                MyCommand.Parameters.AddWithValue("PasswordResetInProgress", InProgress)
                If InProgress = False Then
                    MyCommand.Parameters.AddWithValue("PasswordResetDuration", Duration)
                End If
                MyCommand.Parameters.AddWithValue("SiteID", SiteID)

                MyConnection.Open()
                MyCommand.ExecuteNonQuery()
                MyConnection.Close()
                MyCommand.Dispose()
                MyConnection.Dispose()
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Removes CharacterCount characters from the end of str. For example, ("abcdef", 2) returns
    ''' "abcd".
    ''' </summary>
    Public Shared Function TrimRightCharacters(str As String, CharacterCount As Integer) As String
        ' The comparison is strict. A string no longer than CharacterCount, such as ("ab", 2), is
        ' returned unchanged rather than emptied. CharacterCount is expected to be zero or more,
        ' because a negative count would make Substring's length exceed the string.
        If str.Length > CharacterCount Then
            Return str.Substring(0, str.Length - CharacterCount)
        Else
            Return str
        End If
    End Function


#End Region


#End Region


End Class
