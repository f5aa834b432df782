' Removes user or security-group permissions from password lists and folders in the
' PasswordListsACL table, then keeps the related data in step: per-password ACL rows, inherited
' folder permissions, HP_PasswordListID pointers, notification emails and audit entries.
' RemoveListAccess drives the full chain. It deletes the ACL row, then calls
' CleanOrphanedPasswordACLRecords, then SynchronizeFolderAccess, which walks up the folder tree
' and hands each qualifying folder to SynchronizeFolderAccessPermissions, and last it queues
' emails and audits. Every method opens its own connection from the PasswordstateConnectionString
' setting. The OleDb ones prefix the SQLNCLI11 provider and use positional ? placeholders, so
' parameters must be added in placeholder order.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Net
Imports System.Configuration
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports BSI.Shared.Encryption
Imports BSI.Shared.Random
Imports BSI.RemoteSites
Imports System.ServiceModel
Imports BSI.Shared
Imports System.Web
Imports System.Web.Http
Imports Moserware.Security.Cryptography
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Mvc
Imports System.Web.Mvc.ModelBinderAttribute
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Remove Functions"

    ''' <summary>
    ''' Only the exact text "User Account" selects the user path, and any other member type is
    ''' treated as a security group, with strIDValue read as a SecurityGroupID. An empty
    ''' strPermission deletes every permission row the member holds on the list, while a value
    ''' deletes only rows with that Permissions code. The delete must come before the cleanup and
    ''' folder sync, because both read what remains in PasswordListsACL.
    ''' </summary>
    Public Shared Sub RemoveListAccess(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strPermission As String, ByVal MyReason As String)

        Dim MySQL As String = ""

        '************************************************************************************************
        '                       START - Remove Access                                                   *
        '************************************************************************************************

        Dim SQLConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        ' This command only holds a place; both branches below replace it with one built from the
        ' chosen DELETE text.
        Dim SQLCmd As New OleDbCommand(MySQL, SQLConnection)

        If strMemberType = "User Account" Then

            If strPermission = "" Then
                ' OleDb ignores the parameter names and binds by position, so the Add calls below
                ' must follow the placeholder order PasswordListID, UserID, Permissions.
                MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (UserID = ?)"
            Else
                MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (UserID = ?) AND (Permissions = ?)"
            End If
            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            SQLCmd.Parameters.AddWithValue("UserID", strIDValue)
            ' The third parameter is added only when the query text has a third placeholder,
            ' keeping the count of values equal to the count of ? marks.
            If strPermission <> "" Then SQLCmd.Parameters.AddWithValue("Permissions", strPermission)

        Else

            If strPermission = "" Then
                MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (SecurityGroupID = ?) "
            Else
                MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (SecurityGroupID = ?) AND (Permissions = ?)"
            End If
            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            SQLCmd.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            If strPermission <> "" Then SQLCmd.Parameters.AddWithValue("Permissions", strPermission)
        End If

        SQLConnection.Open()
        SQLCmd.ExecuteNonQuery()
        SQLConnection.Close()

        SQLCmd.Dispose()
        SQLConnection.Dispose()

        ' This runs after the delete so the check sees the remaining rows. For example, if a user
        ' loses permission "V" but still holds "A" on the list, a row remains and their
        ' per-password ACL entries are kept.
        CleanOrphanedPasswordACLRecords(strMemberType, strIDValue, intPasswordListID)

        ' Recomputes permissions on the folders above this list, so folders that inherit from it
        ' no longer carry the removed member.
        SynchronizeFolderAccess(intPasswordListID)

        '************************************************************************************************
        '                       END - Remove Access                                                     *
        '************************************************************************************************

        Dim strComments As String = ""
        ' Left empty and passed unchanged as the email text argument in both branches below.
        Dim emailText As String = ""

        If strMemberType = "User Account" Then

            SQLConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()

            MySQL = "SELECT FirstName, Surname, EmailAddress "
            MySQL += "FROM [UserAccounts] "
            MySQL += "WHERE (UserID = ?)"

            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("@UserID", strIDValue)

            ' Looks up the removed user's name and address. If no row comes back, no email, audit
            ' entry or HP_PasswordListID reset happens for this user.
            Dim sdr As OleDbDataReader = SQLCmd.ExecuteReader()

            If sdr.HasRows Then

                Do While sdr.Read

                    ' Queues the removal notice addressed to the user's email address and first
                    ' name, carrying the list name and ID.
                    QueueEmail("Access to Password List Removed", strIDValue, sdr("EmailAddress").ToString, sdr("FirstName").ToString, strPasswordList, "", emailText, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")

                    'Audit Log
                    strComments = "Web API Account (WebAPI) removed " & sdr("FirstName").ToString & " " & sdr("Surname").ToString & "'s access to the Password List called '" & strPasswordList & "'."
                    If MyReason <> "" Then strComments = strComments & " Reason = " & MyReason & "."
                    ' In the user path the audit entry is written inside the loop, so it depends
                    ' on the user row being found.
                    AddAuditing("Access Removed", strComments, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

                    ' A second connection is needed because the open reader still occupies
                    ' SQLConnection, and SQL Server refuses another command on a connection with
                    ' an active reader unless multiple active result sets are enabled.
                    Dim myHPConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    ' Sets HP_PasswordListID to 0 only when it currently equals this list, so a
                    ' user whose value points at another list is left unchanged.
                    MySQL = "UPDATE [UserAccounts] "
                    MySQL += "SET HP_PasswordListID = 0 "
                    MySQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"
                    Dim SQLCmd2 As New OleDbCommand(MySQL, myHPConnection)
                    SQLCmd2.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                    SQLCmd2.Parameters.AddWithValue("UserID", strIDValue)

                    myHPConnection.Open()
                    SQLCmd2.ExecuteNonQuery()
                    myHPConnection.Close()

                    SQLCmd2.Dispose()
                    myHPConnection.Dispose()

                Loop

            End If

            sdr.Dispose()
            SQLCmd.Dispose()
            SQLConnection.Dispose()

        Else

            '***************************************************
            '  Send Each Member of the Security Group an email *
            '***************************************************
            SQLConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' Group path: each current member of the group is notified and has their
            ' HP_PasswordListID cleared, the same as a single user.
            SQLConnection.Open()

            MySQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            MySQL += "FROM [SecurityGroupsMembership] "
            MySQL += "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            ' The filter on SecurityGroupsMembership.SecurityGroupID limits the result to rows
            ' with a membership in this group, giving one row per member.
            MySQL += "WHERE (SecurityGroupsMembership.SecurityGroupID = ?)"

            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("@SecurityGroupID", strIDValue)
            Dim sdrSGRelease As OleDbDataReader = SQLCmd.ExecuteReader()

            If sdrSGRelease.HasRows Then

                Do While sdrSGRelease.Read

                    ' The UserID from the membership row is passed here, so each member's email
                    ' carries their own ID rather than the group's.
                    QueueEmail("Access to Password List Removed", sdrSGRelease("UserID"), sdrSGRelease("EmailAddress").ToString, sdrSGRelease("FirstName").ToString, strPasswordList, "", emailText, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")

                    Dim myHPConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    MySQL = "UPDATE [UserAccounts] "
                    MySQL += "SET HP_PasswordListID = 0 "
                    MySQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"
                    Dim SQLCmd2 As New OleDbCommand(MySQL, myHPConnection)
                    SQLCmd2.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                    ' The reader value is converted to text to match how the user path passes
                    ' strIDValue.
                    SQLCmd2.Parameters.AddWithValue("UserID", sdrSGRelease("UserID").ToString)

                    myHPConnection.Open()
                    SQLCmd2.ExecuteNonQuery()
                    myHPConnection.Close()

                    SQLCmd2.Dispose()
                    myHPConnection.Dispose()

                Loop

            End If

            '*******************************
            'End - Send Each Member Emails *
            '*******************************
            strComments = "Web API Account (WebAPI) removed access for the Security Group '" & strSecurityGroupName & "' to the Password List called '" & strPasswordList & "'."
            If MyReason <> "" Then strComments = strComments & " Reason = " & MyReason & "."
            ' One audit entry is written for the whole group after the loop, whether the group had
            ' many members or none.
            AddAuditing("Access Removed", strComments, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

            sdrSGRelease.Dispose()
            SQLCmd.Dispose()
            SQLConnection.Dispose()

        End If

    End Sub


    ''' <summary>
    ''' Performs the same permission delete as RemoveListAccess but stops there. Orphan cleanup,
    ''' folder sync, email and auditing are left to the caller.
    ''' </summary>
    Public Shared Sub RemoveFolderAccess(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strPermission As String)

        Dim MySQL As String = ""

        '************************************************************************************************
        '                       START - Remove Access                                                   *
        '************************************************************************************************

        Dim SQLConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim SQLCmd As New OleDbCommand(MySQL, SQLConnection)

        If strMemberType = "User Account" Then

            MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (UserID = ?)"
            ' The permission filter is appended rather than chosen from two strings; for example,
            ' strPermission "M" yields three placeholders and three parameters.
            If strPermission <> "" Then MySQL = MySQL & " AND (Permissions = ?)"

            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            SQLCmd.Parameters.AddWithValue("UserID", strIDValue)
            If strPermission <> "" Then SQLCmd.Parameters.AddWithValue("Permissions", strPermission)

        Else

            MySQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) AND (SecurityGroupID = ?)"
            If strPermission <> "" Then MySQL = MySQL & " AND (Permissions = ?)"

            SQLCmd = New OleDbCommand(MySQL, SQLConnection)
            SQLCmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            SQLCmd.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            If strPermission <> "" Then SQLCmd.Parameters.AddWithValue("Permissions", strPermission)

        End If

        SQLConnection.Open()
        SQLCmd.ExecuteNonQuery()
        SQLConnection.Close()

        SQLCmd.Dispose()
        SQLConnection.Dispose()

        '************************************************************************************************
        '                       END - Remove Access                                                     *
        '************************************************************************************************

    End Sub

    ''' <summary>
    ''' Queues a reset-recommendation email to every user holding permission 'A' on the list,
    ''' whether it is granted to them directly or through a security group. An empty PasswordID
    ''' means the recommendation concerns the whole list.
    ''' </summary>
    Public Shared Sub RecommendPasswordReset(ByVal PasswordListID As String, ByVal PasswordID As String, ByVal PasswordList As String, ByVal Title As String, ByVal AdditionalBodyText As String)

        Dim MySQL As String = ""

        '***************************************************
        '  Send Each Member of the Security Group an email *
        '***************************************************
        Dim SQLConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim SQLCmd As New OleDbCommand(MySQL, SQLConnection)
        SQLConnection.Open()


        MySQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
        MySQL += "FROM [PasswordListsACL] "
        MySQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
        MySQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
        ' The first half of the UNION finds users who get 'A' through a group ACL row joined to
        ' that group's memberships.
        MySQL += "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = ?) "
        ' UNION, unlike UNION ALL, drops duplicate rows. A user holding 'A' both directly and
        ' through a group yields identical column values in both halves, so they get one email.
        MySQL += "UNION "
        MySQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
        MySQL += "FROM [PasswordListsACL] "
        MySQL += "INNER JOIN UserAccounts ON UserAccounts.UserID = PasswordListsACL.UserID "
        ' The second half finds users named directly on an ACL row with permission 'A'.
        MySQL += "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = ?)"

        SQLCmd = New OleDbCommand(MySQL, SQLConnection)
        SQLCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
        ' The same value is added twice because the query has two positional placeholders, one per
        ' half of the UNION.
        SQLCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)

        Dim sdrSGRelease As OleDbDataReader = SQLCmd.ExecuteReader()

        If sdrSGRelease.HasRows Then

            Do While sdrSGRelease.Read

                ' An empty PasswordID picks the list-level template; otherwise the password-level
                ' template also carries Title and PasswordID.
                If PasswordID = "" Then
                    QueueEmail("Password Reset Recommended - Password List", sdrSGRelease("UserID"), sdrSGRelease("EmailAddress").ToString, sdrSGRelease("FirstName").ToString, PasswordList, "", "", "", "", AdditionalBodyText, PasswordListID, "", "Passwordstate", "Web API")
                Else
                    QueueEmail("Password Reset Recommended - Password", sdrSGRelease("UserID"), sdrSGRelease("EmailAddress").ToString, sdrSGRelease("FirstName").ToString, PasswordList, Title, "", "", "", AdditionalBodyText, PasswordListID, PasswordID, "Passwordstate", "Web API")
                End If

            Loop

        End If

        '*******************************
        'End - Send Each Member Emails *
        '*******************************

        sdrSGRelease.Dispose()
        SQLCmd.Dispose()
        SQLConnection.Dispose()

    End Sub

    ''' <summary>
    ''' Deletes a member's per-password ACL rows on passwords in the list, but only once that member
    ''' holds no row at all in PasswordListsACL for the list. If any list-level row remains, nothing
    ''' is deleted. The member type and ID select the user or group column, in the same way as in
    ''' RemoveListAccess.
    ''' </summary>
    Public Shared Sub CleanOrphanedPasswordACLRecords(MemberType As String, IDValue As String, PasswordListID As Integer)

        Dim MySQL As String = ""

        If MemberType = "User Account" Then

            Dim sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            MySQL = "SELECT PasswordListACLID "
            MySQL += "FROM [PasswordListsACL] "
            MySQL += "WHERE (PasswordListID = ?) AND (UserID = ?)"

            Dim sqlCmd1 As New OleDbCommand(MySQL, sqlConnection1)
            sqlCmd1.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            sqlCmd1.Parameters.AddWithValue("@UserID", IDValue)

            Dim sdr1 As OleDbDataReader = sqlCmd1.ExecuteReader()
            ' HasRows is true when even one list-level permission remains for the user, which
            ' preserves their per-password entries.
            If Not sdr1.HasRows Then

                ' A separate connection is used for the delete because sdr1 keeps sqlConnection1
                ' busy until it is disposed.
                Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                '**************************************************************************************
                'Delete all applicable ACL records for this (user) first, except for the one removed *
                '**************************************************************************************
                MySQL = "DELETE FROM PasswordsACL "
                MySQL += "WHERE PasswordACLID IN ("
                MySQL += "SELECT PasswordsACL.PasswordACLID "
                MySQL += "FROM PasswordLists "
                MySQL += "INNER JOIN Passwords ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                MySQL += "INNER JOIN PasswordsACL ON Passwords.PasswordID = PasswordsACL.PasswordID "
                ' The subquery joins PasswordLists to Passwords to PasswordsACL, so only ACL rows
                ' on passwords belonging to this list are selected. The member's rows on other
                ' lists are untouched.
                MySQL += "WHERE (PasswordLists.PasswordListID = ?) AND (PasswordsACL.UserID = ?))"
                Dim sqlCmd2 As New OleDbCommand(MySQL, sqlConnection2)
                sqlCmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
                sqlCmd2.Parameters.AddWithValue("UserID", IDValue)

                sqlConnection2.Open()
                sqlCmd2.ExecuteNonQuery()
                sqlConnection2.Close()

                sqlCmd2.Dispose()
                sqlConnection2.Dispose()
                '**************************************************************************************

            End If

            sdr1.Dispose()
            sqlCmd1.Dispose()
            sqlConnection1.Dispose()

        Else

            '**********************************************************************************************
            'Now Check if Removed Security Group is no longer being used anywhere in the Password List ACl *
            '**********************************************************************************************
            Dim sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            MySQL = "SELECT PasswordListACLID "
            MySQL += "FROM [PasswordListsACL] "
            MySQL += "WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"

            Dim sqlCmd1 As New OleDbCommand(MySQL, sqlConnection1)
            sqlCmd1.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            sqlCmd1.Parameters.AddWithValue("@SecurityGroupID", IDValue)

            Dim sdr1 As OleDbDataReader = sqlCmd1.ExecuteReader()
            ' Same check for a group: it proceeds only when the group has no remaining row on this
            ' list.
            If Not sdr1.HasRows Then

                Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                '**************************************************************************************
                'Delete all applicable ACL records for this (user) first, except for the one removed *
                '**************************************************************************************
                MySQL = "DELETE FROM PasswordsACL "
                MySQL += "WHERE PasswordACLID IN ("
                MySQL += "SELECT PasswordsACL.PasswordACLID "
                MySQL += "FROM PasswordLists "
                MySQL += "INNER JOIN Passwords ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                MySQL += "INNER JOIN PasswordsACL ON Passwords.PasswordID = PasswordsACL.PasswordID "
                ' Same join as the user path, matching on SecurityGroupID instead of UserID.
                MySQL += "WHERE (PasswordLists.PasswordListID = ?) AND (PasswordsACL.SecurityGroupID = ?))"

                Dim sqlCmd2 As New OleDbCommand(MySQL, sqlConnection2)
                sqlCmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
                sqlCmd2.Parameters.AddWithValue("SecurityGroupID", IDValue)

                sqlConnection2.Open()
                sqlCmd2.ExecuteNonQuery()
                sqlConnection2.Close()

                sqlCmd2.Dispose()
                sqlConnection2.Dispose()
                '**************************************************************************************

            End If

            sdr1.Dispose()
            sqlCmd1.Dispose()
            sqlConnection1.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Checks whether the caller's address, as returned by GetIPAddressRemoteSiteLocationAgent,
    ''' falls inside any entry of a comma-separated allow list. Each entry is read as a
    ''' trailing-wildcard pattern, a hyphenated range or a single dotted IPv4 address, and entries
    ''' matching none of these are skipped. It returns True at the first entry that contains the
    ''' address.
    ''' </summary>
    Public Shared Function IsIpAddressValidForSiteLocation(addresses As String) As Boolean

        Dim resultFound As Boolean = False
        Dim strAccessorIPAddress As String = ""
        strAccessorIPAddress = GetIPAddressRemoteSiteLocationAgent()
        Dim ipAddresses = addresses.Trim().Split({","c})

        ' ipAddress is typed Object, so the EndsWith, Length and IndexOf calls below are bound at
        ' run time against the String value from Split.
        For Each ipAddress As Object In ipAddresses

            Dim inRange As Boolean = False
            Dim startIPAddress As String = ""
            Dim endIPAddress As String = ""

            If ipAddress.ToString().EndsWith("*") Then
                If ipAddress.EndsWith("*.*.*") Then
                    ' 192.* = 192.0.0.1 - 192.255.255.255
                    startIPAddress = Left(ipAddress, ipAddress.Length - 5) & "0.0.1"
                    endIPAddress = Left(ipAddress, ipAddress.Length - 5) & "255.255.255"
                Else
                    If ipAddress.EndsWith("*.*") Then
                        ' 192.168.* = 192.168.0.1 - 192.168.255.255
                        startIPAddress = Left(ipAddress, ipAddress.Length - 3) & "0.1"
                        endIPAddress = Left(ipAddress, ipAddress.Length - 3) & "255.255"
                    Else
                        startIPAddress = Left(ipAddress, ipAddress.Length - 1) & "1"
                        endIPAddress = Left(ipAddress, ipAddress.Length - 1) & "255"
                    End If
                End If
            Else
                ' 192.168.0.1-192.168.0.44
                If ipAddress.IndexOf("-") <> -1 Then
                    Dim ips As String() = ipAddress.Trim().Split({"-"c})
                    startIPAddress = ips(0)
                    endIPAddress = ips(1)
                Else
                    ' Matches a dotted quad whose four octets are each 0 to 255. Text that does
                    ' not match leaves both bounds empty.
                    Dim ip As New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")
                    If ip.IsMatch(ipAddress) Then
                        startIPAddress = ipAddress
                        endIPAddress = ipAddress
                    End If
                End If
            End If

            ' An entry that produced no bounds tests nothing, and the loop moves on to the next
            ' entry.
            If (startIPAddress = "" Or endIPAddress = "") Then
                resultFound = False
            Else
                ' IPAddress.Parse throws FormatException on text that is not an address, for
                ' example a malformed range end or a caller address that is not a valid IP.
                Dim ipAddressRange As New IPAddressRange(System.Net.IPAddress.Parse(startIPAddress), System.Net.IPAddress.Parse(endIPAddress))
                inRange = ipAddressRange.IsInRange(System.Net.IPAddress.Parse(strAccessorIPAddress))
            End If

            If inRange Then
                resultFound = True
                ' The search stops at the first matching entry, so later entries are never parsed.
                Exit For
            End If

        Next

        ' False when no entry matched, including when every entry was skipped.
        Return resultFound

    End Function

    ''' <summary>
    ''' Loads the list's ACL rows into memory, then walks from the list up through its ParentListID
    ''' ancestors with a recursive CTE. For each folder in that chain whose permission flags allow
    ''' inheritance, it calls SynchronizeFolderAccessPermissions with the same ACL table. The
    ''' starting ID is part of the chain, so it is processed too if it is itself a qualifying
    ''' folder.
    ''' </summary>
    Public Shared Sub SynchronizeFolderAccess(PasswordListID As Integer)

        Dim MySQL As String = ""

        '*************************************************************
        'Get the required ACL records first for the current Password List Folder 
        '*************************************************************
        Dim dtACL As New DataTable
        ' Columns.Add returns the new column, so its DataType is set to Int32 here. The other
        ' three columns keep the default String type, matching the ToString values stored below.
        dtACL.Columns.Add("PasswordListID").DataType = GetType(Int32)
        dtACL.Columns.Add("Permissions")
        dtACL.Columns.Add("SecurityGroupID")
        dtACL.Columns.Add("UserID")

        ' This query uses SqlClient with a named @ parameter, so the connection string is used
        ' without the OleDb provider prefix.
        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConnection1.Open()

            Dim sqlCmd1 As New SqlCommand

            MySQL = "SELECT PasswordListID, Permissions, SecurityGroupID, UserID "
            MySQL += "FROM [PasswordListsACL] "
            MySQL += "WHERE (PasswordListID = @PasswordListID)"

            sqlCmd1 = New SqlCommand(MySQL, sqlConnection1)
            sqlCmd1.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim sdr1 As SqlDataReader = sqlCmd1.ExecuteReader()
            If sdr1.HasRows Then

                Do While sdr1.Read

                    ' SecurityGroupID and UserID are stored as text, so a database null becomes an
                    ' empty string rather than DBNull.
                    dtACL.Rows.Add(sdr1("PasswordListID"), sdr1("Permissions").ToString, sdr1("SecurityGroupID").ToString, sdr1("UserID").ToString)

                Loop

            End If

            ' The reader is not disposed on its own; it is closed when the Using block disposes
            ' sqlConnection1.
            sqlCmd1.Dispose()

        End Using
        '*************************************************************

        Dim myConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        myConnection.Open()

        ' The leading semicolon ends any preceding statement, since a WITH clause must start its
        ' own statement.
        MySQL = ";WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, ManualFolderPermissions, PropagatePermissions) AS ( "
        MySQL += "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions "
        MySQL += "FROM [TreeViewState] "
        MySQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID "
        MySQL += "WHERE (TreeViewState.PasswordListID = ?) "
        MySQL += "UNION ALL "
        MySQL += "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions "
        MySQL += "FROM [TreeViewState] AS a "
        ' The anchor row is the list itself. Each recursive step joins a found row's ParentListID
        ' to TreeViewState, so the CTE climbs from the list toward the root.
        MySQL += "INNER JOIN [cteTreeViewState] AS T ON a.PasswordListID = T.ParentListID "
        MySQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID "
        MySQL += ") "
        ' The flag filter keeps folders with Folder = 1 unless ManualFolderPermissions = 1 with
        ' PropagatePermissions = 0. MAXRECURSION 0 removes SQL Server's default limit of 100
        ' levels, and DISTINCT keeps each folder once.
        MySQL += "SELECT DISTINCT PasswordListID, ParentListID, PasswordList FROM [cteTreeViewState] WHERE (Folder = 1) AND ((ManualFolderPermissions = 0 AND PropagatePermissions = 0) Or (ManualFolderPermissions = 0 AND PropagatePermissions = 1) Or (ManualFolderPermissions = 1 AND PropagatePermissions = 1)) OPTION (MAXRECURSION 0);"

        Dim SQLCmd As New OleDbCommand(MySQL, myConnection)
        ' A CommandTimeout of 0 lets the recursive query run with no time limit.
        SQLCmd.CommandTimeout = 0
        SQLCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)

        Dim sdr As OleDbDataReader = SQLCmd.ExecuteReader()
        If sdr.HasRows Then

            Do While sdr.Read

                ' Every folder receives the ACL rows of the starting list, not its own.
                SynchronizeFolderAccessPermissions(CInt(sdr("PasswordListID")), dtACL)

            Loop

        End If

        sdr.Dispose()
        SQLCmd.Dispose()
        myConnection.Dispose()
        dtACL.Dispose()

    End Sub

    ''' <summary>
    ''' Recomputes and stores TreePath for a list and every list beneath it. The recursive CTE
    ''' descends by joining TreeViewState rows whose ParentListID equals an ID already found, and
    ''' each path comes from QueryPasswordListPath.
    ''' </summary>
    Public Shared Sub UpdateTreePath(PasswordListID As Integer)

        Dim MySQL As String = ""

        Dim sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        sqlConnection1.Open()

        MySQL = ";WITH cteTreeViewState(PasswordListID, ParentListID) AS ( "
        MySQL += "SELECT PasswordListID, ParentListID "
        MySQL += "FROM [TreeViewState] "
        MySQL += "WHERE (TreeViewState.PasswordListID = ?) "
        MySQL += "UNION ALL "
        MySQL += "SELECT n.PasswordListID, n.ParentListID "
        MySQL += "FROM [TreeViewState] AS n "
        MySQL += "INNER JOIN cteTreeViewState AS a ON n.ParentListID = a.PasswordListID "
        MySQL += ") "
        MySQL += "SELECT DISTINCT cteTreeViewState.PasswordListID, cteTreeViewState.ParentListID, PasswordLists.PasswordList "
        MySQL += "FROM [cteTreeViewState] "
        ' The LEFT OUTER JOIN keeps tree rows that have no PasswordLists row; their PasswordList
        ' name is null.
        MySQL += "LEFT OUTER JOIN [PasswordLists] ON cteTreeViewState.PasswordListID = PasswordLists.PasswordListID "
        MySQL += "ORDER BY PasswordLists.PasswordList OPTION (MAXRECURSION 0);"

        Dim sqlCmd1 As New OleDbCommand(MySQL, sqlConnection1)
        sqlCmd1.Parameters.AddWithValue("@PasswordListID", PasswordListID)

        Dim sdr1 As OleDbDataReader = sqlCmd1.ExecuteReader()
        If sdr1.HasRows Then

            Do While sdr1.Read

                ' Each update opens its own connection while sdr1 keeps sqlConnection1 occupied.
                Dim myConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                MySQL = "UPDATE [PasswordLists] SET TreePath = ? WHERE (PasswordListID = ?)"
                Dim SQLCmd As New OleDbCommand(MySQL, myConnection)

                ' The path is computed per row, so every descendant is refreshed.
                SQLCmd.Parameters.AddWithValue("TreePath", QueryPasswordListPath(CInt(sdr1("PasswordListID"))))
                SQLCmd.Parameters.AddWithValue("PasswordListID", sdr1("PasswordListID"))

                myConnection.Open()
                SQLCmd.ExecuteNonQuery()
                myConnection.Close()

                SQLCmd.Dispose()
                myConnection.Dispose()

            Loop

        End If

        sdr1.Dispose()
        sqlCmd1.Dispose()
        sqlConnection1.Dispose()

    End Sub


#End Region


End Class
