Imports System.Web.Http
Imports System.Data.OleDb
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Web.Http.Results
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.DirectoryServices.Protocols
Imports System.Net.Sockets
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Drawing
Imports System.Web.Configuration
Imports System.Configuration
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.ServiceModel.Description
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports DuoSecurity
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Moserware.SecretSplitter
Imports OpenTokSDK
Imports OATH.Net
Imports System.Collections.Generic

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    #Region "Remove Password Access"
    ''' <summary>
    ''' Revokes one set of password-level access entries, notifies each affected user by queued
    ''' email, writes an "Access Removed" audit entry per person, and then prunes guest access on
    ''' the owning list. Which ACL rows are targeted depends only on which of UserID and
    ''' SecurityGroupID are empty; strPermission narrows the user and group deletes when it is not
    ''' empty.
    ''' </summary>
    Public Shared Sub RemovePasswordAccess(ByVal PasswordID As Integer, ByVal Title As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal UserID As String, ByVal SecurityGroupID As String, ByVal strPermission As String)
        Dim strSQL As String = ""
        Dim EventDetails As String = ""
        Dim RemoveType As String = ""

        ' Mode selection example: UserID "" and SecurityGroupID "" gives "Password Change"; UserID
        ' "7" gives "User" even if a group ID is also passed; UserID "" with SecurityGroupID "12"
        ' gives "Security Group". Exactly one of the three blocks below runs.
        If UserID = "" And SecurityGroupID = "" Then
            RemoveType = "Password Change"
        ElseIf UserID <> "" Then
            RemoveType = "User"
        Else
            RemoveType = "Security Group"
        End If

        '=============================
        ' Delete items that expire on Password Change
        '=============================

        If RemoveType = "Password Change" Then
            '-------------------------
            ' Send email and put in Audit entry for each user or security group set to have access to this password record
            '-------------------------

            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' The first half of the UNION finds members of every security group whose ACL
                ' entry on this password expires on password change; the second half finds users
                ' granted directly with the same flag. UNION removes duplicate rows, so a user
                ' reached both directly and through a group gets one email and one audit entry.
                strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strSQL += "FROM [SecurityGroupsMembership] "
                strSQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                strSQL += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                strSQL += "WHERE (PasswordsACL.SecurityGroupID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1) "
                strSQL += "UNION "
                strSQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strSQL += "FROM [UserAccounts] "
                strSQL += "INNER JOIN [PasswordsACL] ON UserAccounts.UserID = PasswordsACL.UserID "
                strSQL += "WHERE (PasswordsACL.UserID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1)"

                Dim command As New OleDbCommand(strSQL, connection)
                ' OLE DB placeholders are positional and parameter names are ignored, so
                ' PasswordID is added twice, once for each "?" in the two halves of the UNION, in
                ' the same order as they appear.
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                command.Parameters.AddWithValue("PasswordID", PasswordID)

                Dim reader As OleDbDataReader = command.ExecuteReader()

                If reader.HasRows Then
                    Do While reader.Read()

                        ' The right outer joins can return a row with no matching user, for
                        ' example for a group that has no members, and that row carries a null
                        ' UserID, so it is skipped rather than emailed.
                        If IsDBNull(reader("UserID")) Then Continue Do

                        ' One email is queued per user row; the positional blank arguments and the
                        ' two literal trailing values are passed exactly as QueueEmail's signature
                        ' expects, so their order must not change.
                        QueueEmail("Password Access Expired - Password Changed", CStr(reader("UserID")), reader("EmailAddress").ToString, reader("FirstName").ToString, PasswordList, Title, "", "", "", "", "", "", "Passwordstate", "Web API")

                        EventDetails = "The Web API (WebAPI) removed " + reader("FirstName").ToString & " " & reader("Surname").ToString & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."
                        ' In this branch the audit entry is linked to the PasswordID, while the
                        ' User and Security Group branches pass 0 for it.
                        AddAuditing("Access Removed", EventDetails, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")

                    Loop
                End If
                reader.Dispose()
                command.Dispose()
                connection.Dispose()
            End Using

            '-------------------------
            ' Delete all User and Security Group permissions that expire when the Password value is changed
            '-------------------------
            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Dim command As New OleDbCommand(strSQL, connection)

                ' The delete runs only after the notification loop because the SELECT above
                ' depends on these same ACL rows; reversing the order would leave nobody to
                ' notify.
                strSQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (AccessExpiresOnPasswordChange = 1)"
                command = New OleDbCommand(strSQL, connection)
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                connection.Open()
                command.ExecuteNonQuery()
                connection.Close()
                command.Dispose()
                connection.Dispose()
            End Using
        End If

        '=============================
        ' "User" - send email notifications, and Delete Record
        '=============================
        If RemoveType = "User" Then
            '-------------------------
            ' Send email and put in Audit entry for User set to have access removed
            '-------------------------

            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Dim command As New OleDbCommand(strSQL, connection)
                connection.Open()

                ' Looks up the single user being removed so the email and audit text can use that
                ' user's name and address; if the UserID matches no account, no email or audit
                ' entry is written but the delete below still runs.
                strSQL = "SELECT UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strSQL += "FROM [UserAccounts] "
                strSQL += "WHERE (UserAccounts.UserID = ?)"

                command = New OleDbCommand(strSQL, connection)
                command.Parameters.AddWithValue("@UserID", UserID)

                Dim reader As OleDbDataReader = command.ExecuteReader()

                If reader.HasRows Then
                    Do While reader.Read()

                        QueueEmail("Access to Password Removed", UserID, reader("EmailAddress").ToString, reader("FirstName").ToString, PasswordList, Title, "", "", "", "", "", "", "Passwordstate", "Web API")

                        EventDetails = "The Web API (WebAPI) removed " + reader("FirstName").ToString & " " & reader("Surname").ToString & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."
                        ' This audit entry carries PasswordID 0, so it is tied to the list and not
                        ' to the individual password record.
                        AddAuditing("Access Removed", EventDetails, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

                    Loop
                End If
                reader.Dispose()
                command.Dispose()
                connection.Dispose()
            End Using

            '-------------------------
            ' Delete User's access to this Password record
            '-------------------------

            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Dim command As New OleDbCommand(strSQL, connection)
                ' Without strPermission every ACL row for this user on this password is removed;
                ' with it, only rows whose Permissions value equals it, for example "V" removes a
                ' view entry and leaves any other permission row for the same user in place.
                strSQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (UserID = ?)"

                If strPermission <> "" Then
                    strSQL += " AND (Permissions = ?)"
                End If

                command = New OleDbCommand(strSQL, connection)
                ' Parameters must be added in the order of the "?" markers: PasswordID, then
                ' UserID, then the optional Permissions value.
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                command.Parameters.AddWithValue("UserID", UserID)

                If strPermission <> "" Then
                    command.Parameters.AddWithValue("Permissions", strPermission)
                End If

                connection.Open()
                command.ExecuteNonQuery()
                connection.Close()
                command.Dispose()
                connection.Dispose()
            End Using
        End If

        '=============================
        ' Delete Security Group(s) Belonging to Password
        '=============================
        If RemoveType = "Security Group" Then

            '-------------------------
            ' Send email and put in Audit entry for each user in the Security Group set to have access removed
            '-------------------------

            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Dim command As New OleDbCommand(strSQL, connection)
                connection.Open()

                ' Collects every member of the named security group that holds an ACL entry on
                ' this password, so each member is told their access was removed before the
                ' group's entry is deleted.
                strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strSQL += "FROM [SecurityGroupsMembership] "
                strSQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                strSQL += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                strSQL += "WHERE (PasswordsACL.SecurityGroupID = ?) AND (PasswordsACL.PasswordID = ?)"

                command = New OleDbCommand(strSQL, connection)
                ' Although named with "@", these OLE DB parameters bind by position, so
                ' SecurityGroupID must stay first to match the first "?" in the WHERE clause.
                command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
                command.Parameters.AddWithValue("@PasswordID", PasswordID)

                Dim reader As OleDbDataReader = command.ExecuteReader()

                If reader.HasRows Then
                    Do While reader.Read()

                        QueueEmail("Access to Password Removed", reader("UserID").ToString, reader("EmailAddress").ToString, reader("FirstName").ToString, PasswordList, Title, "", "", "", "", "", "", "Passwordstate", "Web API")

                        EventDetails = "The Web API (WebAPI) removed " + reader("FirstName").ToString & " " & reader("Surname").ToString & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."
                        AddAuditing("Access Removed", EventDetails, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

                    Loop
                End If

                reader.Dispose()
                command.Dispose()
                connection.Dispose()
            End Using

            '-------------------------
            ' Delete Security Group(s) access to this Password record
            '-------------------------

            Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Dim command As New OleDbCommand(strSQL, connection)

                ' Mirrors the user delete: every entry for this group on the password goes, or
                ' only those whose Permissions equals strPermission when it is not empty.
                strSQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (SecurityGroupID = ?)"

                If strPermission <> "" Then
                    strSQL += " AND (Permissions = ?)"
                End If

                command = New OleDbCommand(strSQL, connection)
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)

                If strPermission <> "" Then
                    command.Parameters.AddWithValue("Permissions", strPermission)
                End If

                connection.Open()
                command.ExecuteNonQuery()
                connection.Close()
                command.Dispose()
                connection.Dispose()
            End Using
        End If

        ' Runs for all three modes, so after any removal the list-level guest entries are
        ' re-evaluated for the password's list.
        CleanupGuestAccess(PasswordListID)

    End Sub
    #End Region

    #Region "Delete Audit Records Linked to This Password ID"
    ''' <summary>
    ''' Despite the name, no audit rows are deleted; the UPDATE keeps them and only clears their
    ''' link to the password, so the history survives after the password record is gone.
    ''' </summary>
    Public Shared Sub DeleteAuditRecordsForPassword(ByVal PasswordID As Integer)
        Dim strSQL As String = ""

        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' Every Auditing row pointing at this PasswordID gets a NULL PasswordID; if none match,
        ' the statement changes nothing and raises no error.
        strSQL = "UPDATE [Auditing] SET PasswordID = NULL WHERE PasswordID = ?"
        Dim command As New OleDbCommand(strSQL, connection)
        command.Parameters.AddWithValue("PasswordID", PasswordID)
        connection.Open()
        command.ExecuteNonQuery()
        connection.Close()
        command.Dispose()
        connection.Dispose()
        End Using
    End Sub
    #End Region

    #Region "CleanupGuestAccess"
    ''' <summary>
    ''' Removes list-level guest entries ('G') that no longer serve a purpose: a guest row is
    ''' deleted when its user or security group holds no password-level ACL entry on any password in
    ''' the same list.
    ''' </summary>
    Public Shared Sub CleanupGuestAccess(ByVal PasswordListID As Integer)

        Dim strSQL As String = ""

        Using connection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim command As New OleDbCommand(strSQL, connection)
            connection.Open()

            ' Loads every guest permission row for the list; each row identifies either a security
            ' group or a user, decided by whether SecurityGroupID is empty.
            strSQL = "SELECT PasswordListACLID, SecurityGroupID, UserID "
            strSQL += "FROM [PasswordListsACL] "
            strSQL += "WHERE (PasswordListsACL.Permissions = 'G') AND (PasswordListsACL.PasswordListID = ?)"
            command = New OleDbCommand(strSQL, connection)
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim reader As OleDbDataReader = command.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read()
                    ' Check if Security Group
                    If reader("SecurityGroupID").ToString <> "" Then

                        ' A separate connection is opened because the outer reader is still open
                        ' on the first connection, and an OLE DB connection without multiple
                        ' active result sets cannot run a second command while a reader is active
                        ' on it.
                        Using connection3 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                            Dim command3 As New OleDbCommand(strSQL, connection3)
                            connection3.Open()

                            ' Joins through Passwords to PasswordLists so that only ACL entries on
                            ' passwords belonging to this list count; an entry on a password in
                            ' another list does not keep the guest row.
                            strSQL = "SELECT PasswordsACL.PasswordACLID "
                            strSQL += "FROM [PasswordsACL] "
                            strSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
                            strSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                            strSQL += "WHERE ([PasswordLists].PasswordListID = ?) AND (PasswordsACL.SecurityGroupID = ?)"

                            command3 = New OleDbCommand(strSQL, connection3)
                            command3.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                            command3.Parameters.AddWithValue("@SecurityGroupID", reader("SecurityGroupID"))
                            Dim reader3 As OleDbDataReader = command3.ExecuteReader()

                            ' No remaining password-level entry for the group in this list means
                            ' the guest row is deleted by its PasswordListACLID, leaving the
                            ' list's other ACL rows alone.
                            If reader3.HasRows = False Then

                                Using connection4 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                                    Dim command4 As New OleDbCommand(strSQL, connection4)
                                    strSQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"
                                    command4 = New OleDbCommand(strSQL, connection4)
                                    command4.Parameters.AddWithValue("PasswordListACLID", reader("PasswordListACLID"))
                                    connection4.Open()

                                    command4.ExecuteNonQuery()
                                    connection4.Close()
                                    command4.Dispose()
                                    connection4.Dispose()
                                End Using
                            End If

                            reader3.Dispose()
                            command3.Dispose()
                            connection3.Dispose()
                        End Using

                    Else
                        ' Reached when SecurityGroupID is empty, which includes a DBNull value
                        ' since its ToString is an empty string, so the row is treated as a user
                        ' guest entry.
                        Using connection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                            Dim command2 As New OleDbCommand(strSQL, connection2)
                            connection2.Open()
                            strSQL = "SELECT PasswordsACL.PasswordACLID "
                            strSQL += "FROM [PasswordsACL] "
                            strSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
                            strSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                            strSQL += "WHERE ([PasswordLists].PasswordListID = ?) AND (PasswordsACL.UserID = ?)"
                            command2 = New OleDbCommand(strSQL, connection2)
                            command2.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                            command2.Parameters.AddWithValue("@UserID", reader("UserID"))
                            Dim reader2 As OleDbDataReader = command2.ExecuteReader()

                            ' Same rule as the group branch: with no password-level entry for this
                            ' user in the list, the user's guest row is deleted.
                            If reader2.HasRows = False Then
                                Using connection5 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                                    Dim command5 As New OleDbCommand(strSQL, connection5)
                                    strSQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"
                                    command5 = New OleDbCommand(strSQL, connection5)
                                    command5.Parameters.AddWithValue("PasswordListACLID", reader("PasswordListACLID"))
                                    connection5.Open()

                                    command5.ExecuteNonQuery()
                                    connection5.Close()
                                    command5.Dispose()
                                    connection5.Dispose()
                                End Using
                            End If

                            reader2.Dispose()
                            command2.Dispose()
                            connection2.Dispose()
                        End Using

                    End If
                Loop
            End If

            reader.Dispose()
            command.Dispose()
            connection.Dispose()
        End Using

    End Sub
    #End Region

    #Region "Query AD Domains based on NetBIOS name"
    ''' <summary>
    ''' Returns the domain rows whose NetBIOS name matches, each with the UserName of its read
    ''' account; with no match the table still has all seven columns but no rows.
    ''' </summary>
    Public Shared Function QueryADDomainByNetBIOSName(ByVal ADDomainNetBIOS As String) As DataTable
        Dim strSQL As String = ""
        Dim dt As DataTable = New DataTable
        dt = New DataTable
        dt.Columns.Add("ADDomainID")
        dt.Columns.Add("ADDomainNetBIOS")
        dt.Columns.Add("ADDomainLDAP")
        ' Only DefaultDomain is typed Boolean; the other columns default to String, so IDs from
        ' the reader are stored as text in the returned table.
        dt.Columns.Add("DefaultDomain").DataType = Type.GetType("System.Boolean")
        dt.Columns.Add("FQDN")
        dt.Columns.Add("PAReadID")
        dt.Columns.Add("PAReadUserID")

        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim command As New OleDbCommand(strSQL, connection)
            connection.Open()

            strSQL = "SELECT ADDomains.*, PA1.UserName AS PAReadUserID "
            strSQL += "FROM [ADDomains] "
            ' Because this is an inner join, a domain whose PAReadID matches no PrivilegedAccounts
            ' row is left out of the result entirely.
            strSQL += "INNER JOIN [PrivilegedAccounts] PA1 ON PA1.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE (ADDomains.ADDomainNetBIOS = ?) "

            command = New OleDbCommand(strSQL, connection)
            command.Parameters.AddWithValue("ADDomainNetBIOS", ADDomainNetBIOS)

            Dim reader As OleDbDataReader = command.ExecuteReader()

            ' Each matching row is copied into dt in the column order defined above; Rows.Add is
            ' positional, so the two lists must stay aligned.
            If reader.HasRows Then
                Do While reader.Read()
                    dt.Rows.Add(reader("ADDomainID"), reader("ADDomainNetBIOS"), reader("ADDomainLDAP"), reader("DefaultDomain"), reader("FQDN"), reader("PAReadID"), reader("PAReadUserID"))
                Loop
            End If
        End Using

        Return dt
    End Function
    #End Region

    #Region "Delete any recorded sessions that have been marked for deletion in the Passwordstate web site"
    ''' <summary>
    ''' Purges recordings already flagged for deletion for one site; recordings without the flag or
    ''' belonging to other sites are untouched.
    ''' </summary>
    Public Shared Sub DeleteRecordedSessions(ByVal SiteID As String)
        Dim strSQL As String = ""

        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' Both conditions are required, so a SiteID with no flagged recordings deletes nothing.
        strSQL = "DELETE FROM [SessionRecordings] WHERE (MarkedForDeletion = 1) AND (SiteID = ?)"
        Dim command As New OleDbCommand(strSQL, connection)
        command.Parameters.AddWithValue("SiteID", SiteID)
        connection.Open()
        command.ExecuteNonQuery()
        connection.Close()
        command.Dispose()
        connection.Dispose()
        End Using
    End Sub
    #End Region

    #Region "Query AD Domains based on FQDN"
    ''' <summary>
    ''' Same shape and rules as the NetBIOS lookup but keyed on the fully qualified domain name; the
    ''' inner join again drops domains without a matching read account.
    ''' </summary>
    Public Shared Function QueryADDomainByFQDN(ByVal FQDN As String) As DataTable
        Dim strSQL As String = ""
        Dim dt As DataTable = New DataTable
        dt = New DataTable
        dt.Columns.Add("ADDomainID")
        dt.Columns.Add("ADDomainNetBIOS")
        dt.Columns.Add("ADDomainLDAP")
        dt.Columns.Add("DefaultDomain").DataType = Type.GetType("System.Boolean")
        dt.Columns.Add("FQDN")
        dt.Columns.Add("PAReadID")
        dt.Columns.Add("PAReadUserID")

        Using connection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim command As New OleDbCommand(strSQL, connection)
            connection.Open()

            strSQL = "SELECT ADDomains.*, PA1.UserName AS PAReadUserID "
            strSQL += "FROM [ADDomains] "
            strSQL += "INNER JOIN [PrivilegedAccounts] PA1 ON PA1.PrivilegedAccountID = ADDomains.PAReadID "
            ' The FQDN comparison is done by the database, so whether case matters follows the
            ' column's collation.
            strSQL += "WHERE (ADDomains.FQDN = ?) "

            command = New OleDbCommand(strSQL, connection)
            command.Parameters.AddWithValue("FQDN", FQDN)

            Dim reader As OleDbDataReader = command.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read()
                    dt.Rows.Add(reader("ADDomainID"), reader("ADDomainNetBIOS"), reader("ADDomainLDAP"), reader("DefaultDomain"), reader("FQDN"), reader("PAReadID"), reader("PAReadUserID"))
                Loop
            End If

        End Using

        Return dt
    End Function
    #End Region

    #Region "Generate Random Passwords"
    ''' <summary>
    ''' Generates Qty passwords from the settings of one PasswordGenerators row and returns them as
    ''' GeneratePassword objects; non-empty results are kept distinct within one call.
    ''' </summary>
    Public Shared Function GetRandomPassword(ByVal PasswordGeneratorID As Integer, ByVal Qty As String, ByVal PasswordListID As Integer) As IEnumerable(Of GeneratePassword)
        Dim strSQL As String = ""
        Dim returnPassword = ""
        Dim RandomPasswords As New List(Of GeneratePassword)

        Dim strArray As String() = Nothing

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            strSQL = "SELECT * "
            strSQL += "FROM [PasswordGenerators] "
            strSQL += "WHERE (PasswordGeneratorID = @PasswordGeneratorID)"

            ' A generator ID of 0 falls back to generator 1; the reassignment comes after the SQL
            ' text is built but before the parameter is bound, so the fallback value is the one
            ' queried.
            If PasswordGeneratorID = 0 Then PasswordGeneratorID = 1

            Dim command As New SqlClient.SqlCommand(strSQL, connection)
            command.Parameters.AddWithValue("@PasswordGeneratorID", PasswordGeneratorID)
            Dim reader As SqlClient.SqlDataReader = command.ExecuteReader()

            ' Accepts an optional "+", a first digit 1-9, further digits and an optional "."
            ' followed only by zeros: "5", "+12" and "3.00" pass, while "0", "-2", "1.5" and "abc"
            ' fail.
            Dim r As Regex = New Regex("^[+]?[1-9]\d*\.?[0]*$")

            ' Quantity is validated after the generator query has already been executed; an empty
            ' or non-matching Qty leads to a BadRequest response and no passwords are generated.
            If Qty = "" Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("Must specify a positive Integer for the Quantity of passwords you would like to generate.", 0), True)
            ElseIf r.IsMatch(Qty) = False Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("Must specify a positive Integer for the Quantity of passwords you would like to generate.", 0), True)
            ElseIf reader.HasRows Then
                ' VB array bounds are inclusive, so Qty "3" creates slots 0 to 3; the loop below
                ' fills only 0 to 2 and the last slot stays Nothing.
                strArray = New String(CInt(Qty)) {}
                Do While reader.Read()

                    For i As Integer = 0 To CInt(Qty) - 1
                        ' Every generator setting is read from the current row on each iteration,
                        ' so all Qty passwords share the same length, character-set, word-phrase
                        ' and pattern rules, plus the list ID.
                        returnPassword = RandomPassword.Generate(CBool(reader("PG_IncludeAlphaSpecial")), CBool(reader("PG_IncludeWordPhrases")), CInt(reader("PG_MinLength")), CInt(reader("PG_MaxLength")), CBool(reader("PG_LowerCaseChars")), CBool(reader("PG_UpperCaseChars")), CBool(reader("PG_NumericChars")), CBool(reader("PG_HigherAlphaRatio")), CBool(reader("PG_AmbiguousChars")), CBool(reader("PG_SpecialChars")), CStr(reader("PG_SpecialCharsText")), CBool(reader("PG_BracketChars")), CStr(reader("PG_BracketCharsText")), CInt(reader("PG_NumberOfWords")), CInt(reader("PG_MaximumWordLength")), CStr(reader("PG_PrefixAppendWords")), CStr(reader("PG_SeparateWordsWith")), PasswordListID, reader("PG_ExcludeChars").ToString(), CBool(reader("PG_GeneratePattern")), reader("PG_Pattern").ToString())

                        ' A new value is stored only if it is not already in strArray; an empty
                        ' result skips the duplicate test and is stored, so several empty
                        ' passwords can be returned.
                        If returnPassword = "" OrElse Array.IndexOf(strArray, returnPassword) = -1 Then
                            strArray(i) = returnPassword

                            Dim result As New GeneratePassword
                            result.Password = returnPassword
                            RandomPasswords.Add(result)

                        Else
                            ' Decrementing i cancels the Next increment, so the same slot is
                            ' retried; for Qty "2" producing "abc", "abc", "xyz", the second "abc"
                            ' is discarded and "xyz" fills slot 1.
                            i += -1
                        End If
                    Next
                Loop
            Else
                ' Reached only when Qty is valid but no generator row exists for the ID, including
                ' the fallback ID 1 used when 0 was passed.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("No records where found for the PasswordGeneratorID value of {0}.", PasswordGeneratorID), True)
            End If
            reader.Dispose()
            strArray = Nothing
        End Using

        Return RandomPasswords

    End Function
    #End Region

    #Region "Query AuthorisedAPICalls for the Password List"
    ''' <summary>
    ''' Returns the list's AuthorisedAPICalls setting after decryption, or an empty string when the
    ''' list is not found.
    ''' </summary>
    Public Shared Function QueryAPIKeySettings(ByVal PasswordListID As Integer) As String
        Dim strSQL As String = ""
        Dim AuthorisedAPICalls As String = ""

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            strSQL = "SELECT AuthorisedAPICalls "
            strSQL += "FROM [PasswordLists] "
            strSQL += "WHERE (PasswordListID = @PasswordListID)"

            Dim command As New SqlClient.SqlCommand(strSQL, connection)
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim reader As SqlClient.SqlDataReader = command.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read()
                    ' The stored value goes through CheckNullByte, then AES_Decrypt, then
                    ' ExtractPasswordValue with the table, key column, key value and field name;
                    ' if several rows matched, the last one read would win.
                    AuthorisedAPICalls = ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(PasswordListID), "AuthorisedAPICalls", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(reader("AuthorisedAPICalls"))))
                Loop
            Else
                ' No row for the PasswordListID produces a NotFound response that includes the ID
                ' in its message.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordListID '{0}' Not Found in Database.", PasswordListID), True)
            End If
            reader.Dispose()
        End Using

        Return AuthorisedAPICalls
    End Function
    #End Region

    #Region "Check if the password is a bad password"
    ''' <summary>
    ''' Returns True when the password matches no entry in BadPasswords and False when it does, so a
    ''' True result means the password is acceptable.
    ''' </summary>
    Public Shared Function QueryBadPassword(ByVal Password As String) As Boolean
        Dim strSQL As String = ""
        Dim PasswordIsOK As Boolean = True

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            strSQL = "SELECT BadPassword FROM [BadPasswords]"

            Dim command As New SqlClient.SqlCommand(strSQL, connection)
            Dim reader As SqlClient.SqlDataReader = command.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read()
                    ' The setting switches between two comparisons; both lower-case each side
                    ' first, so "PassWord" and "password" are treated alike.
                    If SystemSettings.UseRegExMatchingBadPasswords Then
                        ' This branch tests whether the bad entry appears anywhere inside the
                        ' password: entry "admin" rejects "MyAdmin77". An empty BadPassword entry
                        ' is found at index 0 and so rejects every password in this mode.
                        If LCase(Password).IndexOf(LCase(reader("BadPassword").ToString)) <> -1 Then
                            PasswordIsOK = False
                        End If
                    Else
                        ' This branch needs an exact case-insensitive match, so entry "admin"
                        ' rejects "Admin" but not "admin1".
                        If LCase(reader("BadPassword").ToString) = LCase(Password) Then
                            PasswordIsOK = False
                        End If
                    End If
                Loop
            End If

            reader.Dispose()
        End Using

        Return PasswordIsOK
    End Function
    #End Region

    #Region "Query EmailTemplate by Category"
    ''' <summary>
    ''' Copies every EmailTemplates row for one category into a new DataTable with a fixed
    ''' seven-column layout; an unknown category returns that layout with no rows.
    ''' </summary>
    Public Shared Function QueryEmailTemplateByCategory(ByVal Category As String) As DataTable
        Dim strSQL As String = ""

        ' Select arguments with no sort expression; SqlDataSource.Select in its default DataSet
        ' mode returns a DataView, which the CType below relies on.
        Dim ds As DataSourceSelectArguments = New DataSourceSelectArguments(Nothing)
        Dim dv As DataView = Nothing

        Dim ds_Email As SqlDataSource = New SqlDataSource
        ds_Email.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        Dim dtEmailTemplate As DataTable = New DataTable


        strSQL = "SELECT * FROM [EmailTemplates] WHERE Category = @Category"
        ds_Email.SelectCommand = strSQL
        ds_Email.SelectParameters.Add("Category", Category)

        ' The query runs here, with Category bound as a SQL parameter, not concatenated into the
        ' statement.
        dv = CType(ds_Email.Select(ds), DataView)
        dtEmailTemplate = New DataTable
        ' EmailTemplateID is typed Int16, so each ID must fit in -32768 to 32767 for Rows.Add to
        ' convert it; Enabled is typed Boolean.
        dtEmailTemplate.Columns.Add("EmailTemplateID").DataType = Type.GetType("System.Int16")
        dtEmailTemplate.Columns.Add("Category")
        dtEmailTemplate.Columns.Add("EmailSubject")
        dtEmailTemplate.Columns.Add("EmailBody")
        dtEmailTemplate.Columns.Add("Enabled").DataType = Type.GetType("System.Boolean")
        dtEmailTemplate.Columns.Add("Description1")
        dtEmailTemplate.Columns.Add("GenericMailboxes")

        ' Rows.Add is positional, so the value order must match the column order defined above.
        For Each drv As DataRowView In dv
            dtEmailTemplate.Rows.Add(drv("EmailTemplateID"), drv("Category"), drv("EmailSubject"), drv("EmailBody"), drv("Enabled"), drv("Description1"), drv("GenericMailboxes"))
        Next
        dv.Dispose()
        ds_Email.Dispose()
        ' Dispose on a DataTable does not clear its rows or columns, so the returned table still
        ' holds the copied templates.
        dtEmailTemplate.Dispose()

        Return dtEmailTemplate

    End Function
    #End Region

End Class
