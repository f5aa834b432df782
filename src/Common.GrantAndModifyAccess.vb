' Grants and changes access for a user account or a security group on a password, and on the
' password list that contains it, through the Web API account. GrantPasswordAccess first makes
' sure the member has at least guest ("G") access on the list; it calls
' QueryIfGuestAccessIsRequired and, if no list entry exists, GrantListAccessWithoutAdminCheck. It
' then inserts the password ACL row and resynchronises folders. The Modify methods update an
' existing ACL row. Each public Sub writes the database first and only then reads member details,
' so it can queue emails and write audit entries. Every method opens and disposes its own OleDb
' connections built from the same configured connection string.
Imports System.Net.Http
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Linq
Imports Ais.Net.Radius
Imports PasswordstateAPI.Passwordstate
Imports System.Data.SQLite
Imports System.Data.Linq.SqlClient
Imports System.Data.Sql
Imports System.Text.RegularExpressions
Imports System.ServiceModel
Imports System.Web
Imports System.Web.Http
Imports System.Web.HttpContext
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.ComponentModel.DataAnnotations
Imports System.Configuration

Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Grant Access"

    ''' <summary>
    ''' Adds one PasswordsACL row for a user (when MemberType is "User Account") or a security group
    ''' (any other value), giving access to PasswordID with the code in Permission. It adds
    ''' list-level guest access first if the member has none. It then calls SynchronizeFolderAccess
    ''' and notifies and audits. For a user, the email and audit entry come from that user's
    ''' UserAccounts row. For a group, one email is queued per member found through the new ACL row,
    ''' and one audit entry is written for the group.
    ''' </summary>
    Public Shared Sub GrantPasswordAccess(MemberType As String, IDValue As String, PasswordListID As Integer, PasswordID As Integer, Title As String, PasswordList As String, SecurityGroupName As String, Permission As String, AccessExpiresAt As String, AccessExpiresOnPasswordChange As String, AccessNotes As String, OneTimeAccess As Boolean, ResetPasswordAccessExpires As Boolean, MyReason As String)

        Dim strSQL As String = ""
        ' DBNull.Value is the default so that an empty expiry, and the unused ID column of the
        ' other member type, are stored as SQL NULL rather than as an empty string or zero.
        Dim TempExpiresAt As Object = DBNull.Value
        Dim TempSecurityGroupID As Object = DBNull.Value

        ' Only a non-empty AccessExpiresAt is converted; CDate throws on text it cannot read as a
        ' date, before anything is written to the database.
        If AccessExpiresAt <> "" Then
            TempExpiresAt = CDate(AccessExpiresAt)
        End If

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As OleDbCommand = New OleDbCommand(strSQL, objConnection)

        If MemberType = "User Account" Then
            ' Guest access is only added when no PasswordListsACL row exists for this member on
            ' the list; it uses no expiry, no notes and the system default for mobile access. This
            ' keeps a member's list entry, if any, from being overwritten or duplicated.
            If QueryIfGuestAccessIsRequired("User Account", PasswordListID, IDValue) = False Then
                GrantListAccessWithoutAdminCheck(MemberType, IDValue, PasswordListID, PasswordList, SecurityGroupName, "G", "", "", SystemSettings.MobileAccessPermissionsDefault)
            End If

            ' OleDb binds each "?" by position, not by name, so the AddWithValue calls below must
            ' follow this column order exactly; the parameter names are only labels.
            strSQL = "INSERT INTO [PasswordsACL] (Permissions, SecurityGroupID, UserID, PasswordID, AccessExpiresAt, AccessExpiresOnPasswordChange, GUID, OneTimeAccess, ResetPasswordAccessExpires) "
            strSQL = strSQL & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", Permission)
            objCommand.Parameters.AddWithValue("SecurityGroupID", TempSecurityGroupID)
            ' The user ID is stored lowercased, and the same lowercased value goes into the hash
            ' below, so both stay consistent whatever case the caller passed.
            objCommand.Parameters.AddWithValue("UserID", LCase(IDValue))
            objCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            objCommand.Parameters.AddWithValue("AccessExpiresAt", TempExpiresAt)
            objCommand.Parameters.AddWithValue("AccessExpiresOnPasswordChange", AccessExpiresOnPasswordChange)
            ' The GUID column holds an HMAC of ID, password ID and permission concatenated as
            ' text; for example, IDValue "JSmith", PasswordID 42 and Permission "V" hash the
            ' string "jsmith42V".
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(IDValue) & PasswordID & Permission))
            objCommand.Parameters.AddWithValue("OneTimeAccess", OneTimeAccess)
            objCommand.Parameters.AddWithValue("ResetPasswordAccessExpires", ResetPasswordAccessExpires)

        Else
            If QueryIfGuestAccessIsRequired("Security Group", PasswordListID, IDValue) = False Then
                GrantListAccessWithoutAdminCheck(MemberType, IDValue, PasswordListID, PasswordList, SecurityGroupName, "G", "", "", SystemSettings.MobileAccessPermissionsDefault)
            End If

            strSQL = "INSERT INTO [PasswordsACL] (Permissions, SecurityGroupID, UserID, PasswordID, AccessExpiresAt, AccessExpiresOnPasswordChange, GUID, OneTimeAccess, ResetPasswordAccessExpires) "
            strSQL = strSQL & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", Permission)
            ' For a group the two ID columns swap roles: IDValue goes into SecurityGroupID and
            ' UserID gets NULL. The hash input uses IDValue without lowercasing.
            objCommand.Parameters.AddWithValue("SecurityGroupID", IDValue)
            objCommand.Parameters.AddWithValue("UserID", TempSecurityGroupID)
            objCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            objCommand.Parameters.AddWithValue("AccessExpiresAt", TempExpiresAt)
            objCommand.Parameters.AddWithValue("AccessExpiresOnPasswordChange", AccessExpiresOnPasswordChange)
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(IDValue & PasswordID & Permission))
            objCommand.Parameters.AddWithValue("OneTimeAccess", OneTimeAccess)
            objCommand.Parameters.AddWithValue("ResetPasswordAccessExpires", ResetPasswordAccessExpires)
        End If

        ' The connection is opened only once the command is fully built, and it is closed straight
        ' after the single insert.
        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()


        '// Now synchronise Folder Permissions for any folders which have a link to this password list
        SynchronizeFolderAccess(PasswordListID)


        '// Upon successful addition, record the view for auditing, and update the 'EventDescription' column in the database
        Dim strEventDescription As String = ""
        Dim strPermission As String = ""

        ' Permission codes are turned into readable labels for the email and audit text; a code
        ' not listed here leaves strPermission empty.
        Select Case Permission
            Case "G"
                strPermission = "Guest Access"
            Case "V"
                strPermission = "View Access"
            Case "M"
                strPermission = "Modify Access"
            Case "A"
                strPermission = "List Administrator Access"
        End Select


        ' A second connection is opened to look up the user's name and email address for the
        ' notification and audit text.
        If MemberType = "User Account" Then

            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT FirstName, Surname, EmailAddress "
            strSQL = strSQL & "FROM [UserAccounts] "
            strSQL = strSQL & "WHERE UserID = ?"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@UserID", IDValue)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            ' Each matching UserAccounts row produces one email and one audit entry. If the UserID
            ' has no account row, no email is queued and nothing is audited.
            If objDataReader.HasRows Then
                Do While objDataReader.Read()

                    ' When no expiry was given, TempExpiresAt is DBNull, whose ToString is an
                    ' empty string, so the email receives "" rather than a date.
                    QueueEmail("Access to Password Granted", IDValue, objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, PasswordList, Title, strPermission, TempExpiresAt.ToString, AccessExpiresOnPasswordChange, "", PasswordListID, PasswordID, "Passwordstate", "Web API")

                    strEventDescription = "Added by Web API Account (WebAPI) granted " & objDataReader("FirstName").ToString & " " & objDataReader("Surname").ToString & " " & strPermission & " to the Password called '" & Title & "' (" & PasswordList & ")"

                    ' Notes are appended with a closing period added only when missing. For
                    ' example, "Needed for audit" becomes " - Reason: Needed for audit.", while
                    ' "Done." is kept as is. Without notes, only "." ends the sentence.
                    If AccessNotes <> "" Then
                        strEventDescription = strEventDescription & " - Reason: " & AccessNotes
                        If Right(AccessNotes, 1) <> "." Then
                            strEventDescription = strEventDescription & "."
                        End If
                    Else
                        strEventDescription = strEventDescription & "."
                    End If

                    ' MyReason is added as its own sentence after the notes, as in " Reason =
                    ' Ticket raised."
                    If MyReason <> "" Then
                        strEventDescription = strEventDescription & " Reason = " & MyReason & "."
                    End If

                    AddAuditing("Access Granted", strEventDescription, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")

                Loop
            End If

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Else
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL = strSQL & "FROM [SecurityGroupsMembership] "
            strSQL = strSQL & "INNER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            strSQL = strSQL & "INNER JOIN PasswordsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
            ' This query joins through PasswordsACL on the group and password, so it relies on the
            ' row inserted above. Run before the insert, it would find no members to email.
            strSQL = strSQL & "WHERE (PasswordsACL.SecurityGroupID = ?) AND (PasswordsACL.PasswordID = ?) AND (PasswordsACL.SecurityGroupID IS NOT NULL)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", IDValue)
            objCommand.Parameters.AddWithValue("@PasswordID", PasswordID)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                Do While objDataReader.Read()
                    ' One email is queued per member row returned. The member's UserID comes from
                    ' the query rather than from IDValue, which here holds the group ID.
                    QueueEmail("Access to Password Granted", objDataReader("UserID"), objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, PasswordList, Title, strPermission, TempExpiresAt.ToString, AccessExpiresOnPasswordChange, "", PasswordListID, PasswordID, "Passwordstate", "Web API")
                Loop
            End If

            ' The group branch writes a single audit entry for the group as a whole, outside the
            ' member loop, so it is recorded even when the group has no members.
            strEventDescription = "Added by Web API Account (WebAPI) granted " & strPermission & " for the Security Group '" & SecurityGroupName & "' to the Password called '" & Title & "' (" & PasswordList & ")"

            If AccessNotes <> "" Then
                strEventDescription = strEventDescription & " - Reason: " & AccessNotes
                If Right(AccessNotes, 1) <> "." Then
                    strEventDescription = strEventDescription & "."
                End If
            Else
                strEventDescription = strEventDescription & "."
            End If

            If MyReason <> "" Then
                strEventDescription = strEventDescription & " Reason = " & MyReason & "."
            End If

            AddAuditing("Access Granted", strEventDescription, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        End If

    End Sub


    ''' <summary>
    ''' Returns True when PasswordListsACL already holds a row for this user (MemberType "User
    ''' Account") or security group (any other value) on the given list, and False otherwise.
    ''' GrantPasswordAccess grants guest list access only when this returns False.
    ''' </summary>
    Public Shared Function QueryIfGuestAccessIsRequired(MemberType As String, PasswordListID As Integer, IDValue As String) As Boolean

        Dim strSQL As String = ""
        Dim blnGuestAccessExists As Boolean = False

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        objConnection.Open()

        Dim objCommand As OleDbCommand = New OleDbCommand(strSQL, objConnection)

        If MemberType = "User Account" Then
            strSQL = "SELECT PasswordListID "
            strSQL = strSQL & "FROM [PasswordListsACL] "
            strSQL = strSQL & "WHERE (UserID = ?) AND (PasswordListID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@UserID", IDValue)
            objCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

        Else
            strSQL = "SELECT PasswordListID "
            strSQL = strSQL & "FROM [PasswordListsACL] "
            strSQL = strSQL & "WHERE (SecurityGroupID = ?) AND (PasswordListID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", IDValue)
            objCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

        End If

        Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

        ' Only the presence of a row matters; no column is read. Several matching rows give the
        ' same True result as one.
        If objDataReader.HasRows = True Then

            blnGuestAccessExists = True

        End If

        objDataReader.Dispose()
        objCommand.Dispose()
        objConnection.Dispose()

        Return blnGuestAccessExists

    End Function


    ''' <summary>
    ''' Inserts a PasswordListsACL row for a user or security group with the given permission,
    ''' expiry and mobile-access flag. Unlike the password-level grant, it does no synchronisation,
    ''' email or auditing of its own.
    ''' </summary>
    Public Shared Sub GrantListAccessWithoutAdminCheck(MemberType As String, IDValue As String, PasswordListID As Integer, PasswordList As String, SecurityGroupName As String, Permission As String, AccessExpiresAt As String, AccessNotes As String, MobileAccess As Boolean)

        ' AdminAccess is fixed at False and is only used as part of the hash input, so every row
        ' written here hashes with "False" in that position.
        Dim AdminAccess As Boolean = False
        Dim strSQL As String = ""
        Dim TempExpiresAt As Object = DBNull.Value
        Dim TempSecurityGroupID As Object = DBNull.Value

        ' As in GrantPasswordAccess, an empty expiry stays NULL and any other text must be
        ' readable by CDate.
        If AccessExpiresAt <> "" Then
            TempExpiresAt = CDate(AccessExpiresAt)
        End If

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As OleDbCommand = New OleDbCommand(strSQL, objConnection)

        If MemberType = "User Account" Then
            ' The seven "?" placeholders are bound in the order of the AddWithValue calls that
            ' follow, so that order must match this column list.
            strSQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
            strSQL = strSQL & "VALUES (?, ?, ?, ?, ?, ?, ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", Permission)
            objCommand.Parameters.AddWithValue("SecurityGroupID", TempSecurityGroupID)
            objCommand.Parameters.AddWithValue("UserID", LCase(IDValue))
            objCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            objCommand.Parameters.AddWithValue("AccessExpiresAt", TempExpiresAt)
            ' VB turns Booleans into "True"/"False" when concatenating. For example, "JSmith",
            ' list 7, "G", False and False hash the string "jsmith7GFalseFalse".
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(IDValue) & PasswordListID & Permission & AdminAccess & MobileAccess))
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)

        Else
            strSQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
            strSQL = strSQL & "VALUES (?, ?, ?, ?, ?, ?, ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", Permission)
            ' For a group, IDValue goes into SecurityGroupID and UserID is NULL. The hash uses the
            ' group ID as passed, without lowercasing.
            objCommand.Parameters.AddWithValue("SecurityGroupID", IDValue)
            objCommand.Parameters.AddWithValue("UserID", TempSecurityGroupID)
            objCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            objCommand.Parameters.AddWithValue("AccessExpiresAt", TempExpiresAt)
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(IDValue & PasswordListID & Permission & AdminAccess & MobileAccess))
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)

        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()

    End Sub


#End Region

#Region "Modify Access"

    ''' <summary>
    ''' Rewrites an existing PasswordListsACL row for a user or security group with a new permission
    ''' and mobile-access flag, then resynchronises folders. A user change is notified and audited
    ''' from the user's account row. A group change queues an email per row of the membership query
    ''' and writes one audit entry. If no row matches the WHERE clause, the update changes nothing,
    ''' but the emails and audit entries still follow.
    ''' </summary>
    Public Shared Sub ModifyListAccess(strMemberType As String, strIDValue As String, intPasswordListID As Integer, strPasswordList As String, strSecurityGroupName As String, strPermission As String, MobileAccess As Boolean, MyReason As String)

        Dim blnAdminAccess As Boolean = False
        Dim strSQL As String = ""
        Dim TempAccessExpiresAt As Object = DBNull.Value

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As OleDbCommand = New OleDbCommand(strSQL, objConnection)

        If strMemberType = "User Account" Then
            ' The SET list also rewrites the key columns with the same values, so the hash stays
            ' tied to them. PasswordListID is bound twice, once for SET and once for WHERE,
            ' because OleDb placeholders are positional and each "?" needs its own value.
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (PasswordListID = ?) AND (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            objCommand.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
            objCommand.Parameters.AddWithValue("UserID", LCase(strIDValue))
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            ' The hash uses the same inputs and order as GrantListAccessWithoutAdminCheck, with
            ' the admin flag still False. A modified row therefore gets the value an insert with
            ' these settings would produce.
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(strIDValue) & intPasswordListID & strPermission & blnAdminAccess & MobileAccess))
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            objCommand.Parameters.AddWithValue("UserID", strIDValue)

        Else
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            ' For a group, SecurityGroupID is written with the group ID and UserID is set to NULL.
            ' The last parameter matches the existing row by group.
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("UserID", DBNull.Value)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(strIDValue & intPasswordListID & strPermission & blnAdminAccess & MobileAccess))
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)

        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()

        '// Now synchronise Folder Permissions for any folders which have a link to this password list
        SynchronizeFolderAccess(intPasswordListID)
 
        '// Upon successful update, record the change for auditing, and for email notifications
        Dim strMyReason As String = MyReason
        Dim strEventDescription As String = ""
        Dim strFullPermission As String = ""

        ' Only "V", "M" and "A" get labels here; any other code, including "G", leaves
        ' strFullPermission empty in the email and audit text.
        Select Case strPermission
            Case "V"
                strFullPermission = "View Access"
            Case "M"
                strFullPermission = "Modify Access"
            Case "A"
                strFullPermission = "List Administrator Access"
        End Select


        ' The update has already been committed, so these lookups only build notifications. A user
        ' with no UserAccounts row gets no email and no audit entry.
        If strMemberType = "User Account" Then
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT FirstName, Surname, EmailAddress "
            strSQL = strSQL & "FROM [UserAccounts] "
            strSQL = strSQL & "WHERE (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@UserID", strIDValue)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                Do While objDataReader.Read()

                    QueueEmail("Access to Password List Changed", strIDValue, objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, strPasswordList, "", strFullPermission, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")

                    strEventDescription = "Web API Account (WebAPI) changed " & objDataReader("FirstName").ToString & " " & objDataReader("Surname").ToString & "'s permissions to the Password List called '" & strPasswordList & "' to " & strFullPermission & "."

                    If strMyReason <> "" Then
                        strEventDescription = strEventDescription & " Reason = " & strMyReason & "."
                    End If

                    ' Audit entries for list-level changes pass 0 for the password ID, since no
                    ' single password is involved.
                    AddAuditing("Access Updated", strEventDescription, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

                Loop
            End If

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Else
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL = strSQL & "FROM [SecurityGroupsMembership] "
            ' The right outer joins keep every matching PasswordListsACL row even if the group has
            ' no members. Such a row comes back with NULL user fields, which ToString turns into
            ' empty strings.
            strSQL = strSQL & "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            strSQL = strSQL & "RIGHT OUTER JOIN PasswordListsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
            strSQL = strSQL & "WHERE (PasswordListsACL.SecurityGroupID = ?) AND (PasswordListsACL.PasswordListID = ?) AND (PasswordListsACL.SecurityGroupID IS NOT NULL)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("@PasswordListID", intPasswordListID)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                Do While objDataReader.Read()
                    QueueEmail("Access to Password List Changed", objDataReader("UserID").ToString, objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, strPasswordList, "", strFullPermission, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")
                Loop
            End If

            ' One audit entry describes the group change, written once after all member emails
            ' have been queued.
            strEventDescription = "Web API Account (WebAPI) changed permissions for the Security Group '" & strSecurityGroupName & "' to " & strFullPermission & " for the Password List called '" & strPasswordList & "'."

            If strMyReason <> "" Then
                strEventDescription = strEventDescription & " Reason = " & strMyReason & "."
            End If

            AddAuditing("Access Updated", strEventDescription, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        End If

    End Sub


    ''' <summary>
    ''' Rewrites an existing PasswordsACL row for a user or security group with a new permission
    ''' code. For a user, it then emails and audits from the user's account row. For a group,
    ''' members are found through the group's entry on the containing password list, and each member
    ''' row gets both an email and an audit entry. This method does not call
    ''' SynchronizeFolderAccess.
    ''' </summary>
    Public Shared Sub ModifyPasswordAccess(strMemberType As String, strIDValue As String, intPasswordListID As Integer, strPasswordList As String, intPasswordID As Integer, strTitle As String, strSecurityGroupName As String, strPermission As String, MyReason As String)

        Dim strSQL As String = ""

        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As OleDbCommand = New OleDbCommand(strSQL, objConnection)

        If strMemberType = "User Account" Then
            ' The four SET values and two WHERE values are bound by position, in the order of the
            ' AddWithValue calls below. UserID appears in both parts and needs two separate
            ' parameters.
            strSQL = "UPDATE [PasswordsACL] SET Permissions = ?, SecurityGroupID = ?, UserID = ?, GUID = ? WHERE (PasswordID = ?) AND (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strPermission)
            objCommand.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
            objCommand.Parameters.AddWithValue("UserID", LCase(strIDValue))
            ' The hash inputs match GrantPasswordAccess: lowercased user ID, password ID and
            ' permission. For example, "JSmith", 42 and "M" hash "jsmith42M".
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(strIDValue) & intPasswordID & strPermission))
            objCommand.Parameters.AddWithValue("PasswordID", intPasswordID)
            objCommand.Parameters.AddWithValue("UserID", strIDValue)

        Else
            strSQL = "UPDATE [PasswordsACL] SET Permissions = ?, SecurityGroupID = ?, UserID = ?, GUID = ? WHERE (PasswordID = ?) AND (SecurityGroupID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strPermission)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("UserID", DBNull.Value)
            ' For a group the hash uses the group ID as passed, and UserID is set to NULL so the
            ' row stays a group entry.
            objCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(strIDValue & intPasswordID & strPermission))
            objCommand.Parameters.AddWithValue("PasswordID", intPasswordID)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)

        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()
        objCommand.Dispose()
        objConnection.Dispose()
 
        Dim strEventDescription As String = ""
        Dim strFullPermissions As String = ""
        Dim strMyReason As String = MyReason

        ' Only "V" and "M" are mapped; any other code leaves strFullPermissions empty in the email
        ' and audit text.
        Select Case strPermission
            Case "V"
                strFullPermissions = "View Access"
            Case "M"
                strFullPermissions = "Modify Access"
        End Select

        If strMemberType = "User Account" Then

            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT FirstName, Surname, EmailAddress "
            strSQL = strSQL & "FROM [UserAccounts] "
            strSQL = strSQL & "WHERE (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@UserID", strIDValue)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                Do While objDataReader.Read()


                    ' Each matching account row gets one email, carrying both the list and the
                    ' password IDs, and one audit entry built from that row's name.
                    QueueEmail("Access to Password Changed", strIDValue, objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, strPasswordList, strTitle, strFullPermissions, "", "", "", intPasswordListID, intPasswordID, "Passwordstate", "Web API")

                    strEventDescription = "Web API Account (WebAPI) changed " & objDataReader("FirstName").ToString & " " & objDataReader("Surname").ToString & "'s permissions to the Password '" & strTitle & "' (" & strPasswordList & ") to " & strFullPermissions & "."

                    If strMyReason <> "" Then
                        strEventDescription = strEventDescription & " Reason = " & strMyReason & "."
                    End If

                    AddAuditing("Access Updated", strEventDescription, intPasswordListID, intPasswordID, 2, "", "WebAPI", "Web API", "Account")

                Loop
            End If

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Else
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL = strSQL & "FROM [SecurityGroupsMembership] "
            strSQL = strSQL & "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            ' Membership comes from the group's row in PasswordListsACL for the containing list,
            ' not from the password's ACL. The group must therefore have a list-level entry for
            ' any member rows to be returned.
            strSQL = strSQL & "RIGHT OUTER JOIN PasswordListsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
            strSQL = strSQL & "WHERE (PasswordListsACL.SecurityGroupID = ?) AND (PasswordListsACL.PasswordListID = ?) AND (PasswordListsACL.SecurityGroupID IS NOT NULL)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("@PasswordListID", intPasswordListID)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                Do While objDataReader.Read()

                    ' The UserID for each email comes from the query row, converted with ToString.
                    ' A NULL from the outer join becomes an empty string.
                    QueueEmail("Access to Password Changed", objDataReader("UserID").ToString, objDataReader("EmailAddress").ToString, objDataReader("FirstName").ToString, strPasswordList, strTitle, strFullPermissions, "", "", "", intPasswordListID, intPasswordID, "Passwordstate", "Web API")

                    strEventDescription = "Web API Account (WebAPI) changed permissions For the Security Group '" & strSecurityGroupName & "' to " & strFullPermissions & " for the Password '" & strTitle & "' (" & strPasswordList & ")."

                    If strMyReason <> "" Then
                        strEventDescription = strEventDescription & " Reason = " & strMyReason & "."
                    End If

                    ' Unlike ModifyListAccess, the audit entry here sits inside the loop, so the
                    ' group change is recorded once per returned row and not at all if no row
                    ' comes back.
                    AddAuditing("Access Updated", strEventDescription, intPasswordListID, intPasswordID, 2, "", "WebAPI", "Web API", "Account")

                Loop
            End If

            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        End If

    End Sub

#End Region

End Class
