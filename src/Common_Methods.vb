' Removes, modifies and propagates Password List permission rows in the PasswordListsACL table
' when folder permissions flow down to nested folders and lists. Every method opens its own OleDb
' connection from the PasswordstateConnectionString setting, with the SQLNCLI11 provider
' prepended, so the methods share no state and can be called in any order. The folder variants
' only change the ACL row. The list variants change the same row, then look up the affected user
' accounts to queue notification emails through QueueEmail and record an audit entry through
' AddAuditing. The modify methods first read the list's private flag, because that flag is hashed
' into the row's GUID, and PropagateFolderPermissions grants access on each nested node below a
' starting folder.
Imports System.Data.OleDb
Imports PasswordstateAPI.Passwordstate

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    Public Shared Sub RemoveFolderAccess_FromFolderPropagation(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strPermission As String)
        Dim strSQL As String = ""
        ' The configured connection string is expected to lack a Provider entry; the OleDb
        ' provider name is prefixed to it here.
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        ' This command is only a placeholder: each branch below replaces it with one built from
        ' the final SQL text.
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        ' Any member type other than "User Account" is treated as a security group, so both Active
        ' Directory and local groups take the else branch.
        If strMemberType = "User Account" Then
            ' OleDb binds "?" placeholders by position, not by name, so the AddWithValue calls
            ' below must stay in the same order as the placeholders.
            strSQL = "DELETE FROM [PasswordListsACL] WHERE (UserID = ?) AND (PasswordListID = ?)"
            ' An empty permission deletes every row for this member on this list, whatever its
            ' permission; a value such as "V" deletes only the row holding that permission.
            If strPermission <> "" Then strSQL += " AND (Permissions = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("UserID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            If strPermission <> "" Then objCommand.Parameters.AddWithValue("Permissions", strPermission)
        Else
            strSQL = "DELETE FROM [PasswordListsACL] WHERE (SecurityGroupID = ?) AND (PasswordListID = ?)"
            If strPermission <> "" Then strSQL += " AND (Permissions = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            If strPermission <> "" Then objCommand.Parameters.AddWithValue("Permissions", strPermission)
        End If

        ' The delete runs on its own short-lived connection, which is closed and disposed before
        ' the method returns.
        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        objCommand.Dispose()
        objConnection.Dispose()

    End Sub

    ''' <summary>
    ''' Performs the same ACL delete as the folder variant, then notifies the affected users, writes
    ''' audit entries and clears the removed list from any user's default list setting.
    ''' </summary>
    Public Shared Sub RemoveListAccess_FromFolderPropagation(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strPermission As String, ByVal MyReason As String)
        Dim strSQL As String = ""
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        If strMemberType = "User Account" Then
            strSQL = "DELETE FROM [PasswordListsACL] WHERE (UserID = ?) AND (PasswordListID = ?)"
            If strPermission <> "" Then strSQL += " AND (Permissions = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("UserID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            If strPermission <> "" Then objCommand.Parameters.AddWithValue("Permissions", strPermission)
        Else
            strSQL = "DELETE FROM [PasswordListsACL] WHERE (SecurityGroupID = ?) AND (PasswordListID = ?)"
            If strPermission <> "" Then strSQL += " AND (Permissions = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            If strPermission <> "" Then objCommand.Parameters.AddWithValue("Permissions", strPermission)
        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        objCommand.Dispose()
        objConnection.Dispose()

        ' Email notifications...
        Dim MyAuditDetails As String = ""
        ' Stays empty and fills the QueueEmail argument that the modify method uses for the
        ' permission name.
        Dim strToEmailList As String = ""

        If strMemberType = "User Account" Then

            ' The connection used for the delete was disposed above, so a new one is opened for
            ' the notification lookup.
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT FirstName, Surname, EmailAddress "
            strSQL += "FROM [UserAccounts] "
            strSQL += "WHERE (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            ' The "@UserID" name is ignored by OleDb; only the position of the value matters.
            objCommand.Parameters.AddWithValue("@UserID", strIDValue)

            Dim MyDataReader As OleDbDataReader = objCommand.ExecuteReader()

            ' When the user ID matches no account, no email is queued, no audit is written and no
            ' default list is cleared, although the ACL row was still deleted.
            If MyDataReader.HasRows Then
                While MyDataReader.Read()
                    QueueEmail("Access to Password List Removed", strIDValue, MyDataReader("EmailAddress").ToString(), MyDataReader("FirstName").ToString(), strPasswordList, "", strToEmailList, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")
                    ' The audit text is built from each returned row, so the user's name appears
                    ' as stored in UserAccounts.
                    MyAuditDetails = "Web API Account (WebAPI) removed " & MyDataReader("FirstName").ToString() & " " & MyDataReader("Surname").ToString() & "'s access to the Password List called '" & strPasswordList & "'."
                    If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."

                    AddAuditing("Access Removed", MyAuditDetails, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

                    ' And if User has this list set as their default...we need to clear it out...
                    Dim objConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    ' Sets the user's default list (HP_PasswordListID) to 0 only if it pointed at
                    ' the list just removed. A second connection is used because the first one is
                    ' still busy with the open data reader.
                    strSQL = "UPDATE [UserAccounts] "
                    strSQL += "SET HP_PasswordListID = 0 "
                    strSQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"

                    Dim objCommand1 As New OleDbCommand(strSQL, objConnection1)
                    objCommand1.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                    objCommand1.Parameters.AddWithValue("UserID", strIDValue)
                    objConnection1.Open()
                    objCommand1.ExecuteNonQuery()
                    objConnection1.Close()

                    objCommand1.Dispose()
                    objConnection1.Dispose()

                End While
            End If

            MyDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Else
            ' For a group, one email and one default-list reset are done for each member, and a
            ' single audit entry covers the whole group.
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            ' The WHERE condition on SecurityGroupsMembership drops the rows the right outer join
            ' adds for users outside the group, so only members of this group are returned.
            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL += "FROM [SecurityGroupsMembership] "
            strSQL += "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            strSQL += "WHERE (SecurityGroupsMembership.SecurityGroupID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", strIDValue)

            Dim MyDataReader As OleDbDataReader = objCommand.ExecuteReader()

            If MyDataReader.HasRows Then
                While MyDataReader.Read()
                    QueueEmail("Access to Password List Removed", MyDataReader("UserID"), MyDataReader("EmailAddress").ToString(), MyDataReader("FirstName").ToString(), strPasswordList, "", strToEmailList, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")

                    ' And if User has this list set as their default...we need to clear it out...
                    Dim objConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    strSQL = "UPDATE [UserAccounts] "
                    strSQL += "SET HP_PasswordListID = 0 "
                    strSQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"

                    Dim objCommand1 As New OleDbCommand(strSQL, objConnection1)
                    objCommand1.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                    objCommand1.Parameters.AddWithValue("UserID", MyDataReader("UserID").ToString())
                    objConnection1.Open()
                    objCommand1.ExecuteNonQuery()
                    objConnection1.Close()

                    objCommand1.Dispose()
                    objConnection1.Dispose()

                End While
            End If

            ' This audit is written after the member loop, so it is recorded even when the group
            ' has no members.
            MyAuditDetails = "Web API Account (WebAPI) removed access for the Security Group '" & strSecurityGroupName & "' to the Password List called '" & strPasswordList & "'."
            If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."
            AddAuditing("Access Removed", MyAuditDetails, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

            MyDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Rewrites an existing ACL row with a new permission and mobile access flag, and recomputes
    ''' its GUID hash; no emails or audits are produced.
    ''' </summary>
    Public Shared Sub ModifyFolderAccess_FromFolderPropagation(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strNewPermission As String, ByVal MobileAccess As Boolean)
        Dim blnPrivatePasswordList As Boolean = False
        Dim strSQL As String = ""
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        ' The private-list flag must be read before the update because it is one of the inputs to
        ' the GUID hash.
        blnPrivatePasswordList = QueryPrivatePasswordListStatus(intPasswordListID)

        If strMemberType = "User Account" Then
            ' The SET clause also rewrites the key columns. For a user, SecurityGroupID is set to
            ' NULL and UserID is stored in lower case, so the row's shape and hash stay
            ' consistent.
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (UserID = ?) AND (PasswordListID = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strNewPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            objCommand.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
            objCommand.Parameters.AddWithValue("UserID", LCase(strIDValue))
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            ' The hash input is plain string concatenation, and VB renders Booleans as "True" or
            ' "False". For example, user "JSmith", list 12, permission "M", a non-private list and
            ' mobile access on give "jsmith12MFalseTrue".
            objCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(LCase(strIDValue) & intPasswordListID & strNewPermission & blnPrivatePasswordList & MobileAccess))
            ' The WHERE clause matches the ID as passed, not lower-cased. Whether it finds a row
            ' stored in a different case depends on the database collation.
            objCommand.Parameters.AddWithValue("UserID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
        Else
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (SecurityGroupID = ?) AND (PasswordListID = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strNewPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("UserID", DBNull.Value)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            ' Group IDs are hashed exactly as passed, without lower-casing, and the UserID column
            ' is set to NULL.
            objCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(strIDValue & intPasswordListID & strNewPermission & blnPrivatePasswordList & MobileAccess))
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        objCommand.Dispose()
        objConnection.Dispose()

    End Sub

    ''' <summary>
    ''' Performs the same ACL update as the folder variant, then emails the affected users and
    ''' writes audit entries naming the new permission.
    ''' </summary>
    Public Shared Sub ModifyListAccess_FromFolderPropagation(ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strNewPermission As String, ByVal MobileAccess As Boolean, ByVal MyReason As String)
        Dim blnPrivatePasswordList As Boolean = False
        Dim strSQL As String = ""
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        blnPrivatePasswordList = QueryPrivatePasswordListStatus(intPasswordListID)

        If strMemberType = "User Account" Then
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (UserID = ?) AND (PasswordListID = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strNewPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            objCommand.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
            objCommand.Parameters.AddWithValue("UserID", LCase(strIDValue))
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            objCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(LCase(strIDValue) & intPasswordListID & strNewPermission & blnPrivatePasswordList & MobileAccess))
            objCommand.Parameters.AddWithValue("UserID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
        Else
            strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, SecurityGroupID = ?, UserID = ?, PasswordListID = ?, GUID = ? WHERE (SecurityGroupID = ?) AND (PasswordListID = ?)"
            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Permissions", strNewPermission)
            objCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("UserID", DBNull.Value)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            objCommand.Parameters.AddWithValue("GUID", Crypto.GenerateHMACHash(strIDValue & intPasswordListID & strNewPermission & blnPrivatePasswordList & MobileAccess))
            objCommand.Parameters.AddWithValue("SecurityGroupID", strIDValue)
            objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
        End If

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        objCommand.Dispose()
        objConnection.Dispose()

        ' Email notifications...
        Dim MyAuditDetails As String = ""
        Dim strPermissionName As String = ""

        ' Converts the single-letter permission code into readable text for the emails and the
        ' audit. An unrecognised code leaves the name empty, and the empty name is still used.
        Select Case strNewPermission
            Case "G"
                strPermissionName = "Guest Access"
            Case "V"
                strPermissionName = "View Access"
            Case "M"
                strPermissionName = "Modify Access"
            Case "A"
                strPermissionName = "List Administrator Access"
        End Select

        If strMemberType = "User Account" Then

            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            strSQL = "SELECT FirstName, Surname, EmailAddress "
            strSQL += "FROM [UserAccounts] "
            strSQL += "WHERE (UserID = ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@UserID", strIDValue)

            Dim MyDataReader As OleDbDataReader = objCommand.ExecuteReader()

            If MyDataReader.HasRows Then
                While MyDataReader.Read()
                    ' The readable permission name is passed in the same QueueEmail argument that
                    ' the remove method fills with an empty string.
                    QueueEmail("Access to Password List Changed", strIDValue, MyDataReader("EmailAddress").ToString(), MyDataReader("FirstName").ToString(), strPasswordList, "", strPermissionName, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")

                    MyAuditDetails = "Web API Account (WebAPI) changed " & MyDataReader("FirstName").ToString() & " " & MyDataReader("Surname").ToString() & "'s permissions to the Password List called '" & strPasswordList & "' to " & strPermissionName & "."
                    If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."
                    AddAuditing("Access Updated", MyAuditDetails, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")
                End While
            End If

            MyDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Else
            objConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            ' The WHERE clause filters on the ACL row for this group and list, which the update
            ' above has just written. Members of the group are then reached through
            ' SecurityGroupsMembership and UserAccounts.
            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL += "FROM [SecurityGroupsMembership] "
            strSQL += "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            strSQL += "RIGHT OUTER JOIN PasswordListsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
            strSQL += "WHERE (PasswordListsACL.SecurityGroupID = ?) AND (PasswordListsACL.PasswordListID = ?) AND (PasswordListsACL.SecurityGroupID IS NOT NULL)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@SecurityGroupID", strIDValue)
            ' The values are added in the same order as the two placeholders: group first, then
            ' list.
            objCommand.Parameters.AddWithValue("@PasswordListID", intPasswordListID)

            Dim MyDataReader As OleDbDataReader = objCommand.ExecuteReader()

            If MyDataReader.HasRows Then
                While MyDataReader.Read()
                    ' Unlike the removal path, no default-list reset is needed here, because the
                    ' group keeps access to the list.
                    QueueEmail("Access to Password List Changed", MyDataReader("UserID").ToString(), MyDataReader("EmailAddress").ToString(), MyDataReader("FirstName").ToString(), strPasswordList, "", strPermissionName, "", "", "", intPasswordListID, "", "Passwordstate", "Web API")
                End While
            End If

            ' As in the removal path, one audit entry is written for the whole group after the
            ' member loop.
            MyAuditDetails = "Web API Account (WebAPI) changed permissions For the Security Group '" & strSecurityGroupName & "' to " & strPermissionName & " for the Password List called '" & strPasswordList & "'."
            If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."
            AddAuditing("Access Updated", MyAuditDetails, intPasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

            MyDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Returns the PrivatePasswordList flag of the given list, or False when no list has that ID.
    ''' If several rows were returned, the last one read would win.
    ''' </summary>
    Public Shared Function QueryPrivatePasswordListStatus(ByVal PasswordListID As Integer) As Boolean
        Dim blnPrivatePasswordList As Boolean = False
        Dim strSQL As String = ""
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        objConnection.Open()

        strSQL = "SELECT PrivatePasswordList "
        strSQL += "FROM [PasswordLists] "
        strSQL += "WHERE (PasswordListID = ?)"

        objCommand = New OleDbCommand(strSQL, objConnection)
        objCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

        Dim MyDataReader As OleDbDataReader = objCommand.ExecuteReader()

        If MyDataReader.HasRows Then
            While MyDataReader.Read()
                ' CBool converts the database bit value to a Boolean; the column is expected to be
                ' non-null.
                blnPrivatePasswordList = CBool(MyDataReader("PrivatePasswordList"))
            End While
        End If

        MyDataReader.Dispose()
        objCommand.Dispose()
        objConnection.Dispose()

        Return blnPrivatePasswordList

    End Function

    ''' <summary>
    ''' Starting from a folder, grants the given permission to every nested folder and list returned
    ''' by CFP_QueryNestedNodesToProcess. Folders go through CFP_GrantFolderAccess and Password
    ''' Lists through CFP_GrantListAccess. The starting ID arrives as a string and each row's ID is
    ''' converted to an Integer for the grant calls.
    ''' </summary>
    Public Shared Sub PropagateFolderPermissions(ByVal MemberType As String, ByVal PasswordListID As String, ByVal IDValue As String, ByVal SecurityGroupName As String, ByVal Permission As String, ByVal MyReason As String)
        Dim MyDataTable As New DataTable
        MyDataTable = CFP_QueryNestedNodesToProcess(PasswordListID, "")

        For Each SettingsRow As DataRow In MyDataTable.Rows
            ' The starting folder is skipped, so only its descendants receive the propagated
            ' permission.
            If SettingsRow("PasswordListID") <> PasswordListID Then
                ' The Folder column is compared through its string form, so a Boolean True from
                ' the database reads as "True" and selects the folder grant.
                If SettingsRow("Folder").ToString() = "True" Then
                    ' Only the three member type strings listed here trigger a grant; any other
                    ' value leaves the node untouched. The remove and modify methods, by contrast,
                    ' treat any non-user type as a group.
                    Select Case MemberType
                        Case "User Account"
                            ' User grants pass an empty security group name; both group types pass
                            ' SecurityGroupName.
                            CFP_GrantFolderAccess("User Account", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), "", Permission, "", "")
                        Case "Active Directory Security Group"
                            CFP_GrantFolderAccess("Active Directory Security Group", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), SecurityGroupName, Permission, "", "")
                        Case "Local Security Group"
                            CFP_GrantFolderAccess("Local Security Group", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), SecurityGroupName, Permission, "", "")
                    End Select
                Else
                    Select Case MemberType
                        Case "User Account"
                            ' List grants also take the system-wide default for mobile access and
                            ' the caller's reason; folder grants take neither.
                            CFP_GrantListAccess("User Account", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), "", Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, MyReason)
                        Case "Active Directory Security Group"
                            CFP_GrantListAccess("Active Directory Security Group", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), SecurityGroupName, Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, MyReason)
                        Case "Local Security Group"
                            CFP_GrantListAccess("Local Security Group", IDValue, CInt(SettingsRow("PasswordListID")), SettingsRow("PasswordList"), SecurityGroupName, Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, MyReason)
                    End Select
                End If
            End If
        Next

        ' The table is cleared and disposed once every nested node has been processed.
        MyDataTable.Clear()
        MyDataTable.Dispose()
        MyDataTable = Nothing

    End Sub

End Class
