' Grants Web API access to password lists and reads or writes the settings that go with lists and
' their templates, all against the database named by the PasswordstateConnectionString entry. The
' grant routine inserts an ACL row first and then queries the database to queue notification
' emails and write audit text. For security groups, that follow-up query joins on
' PasswordListsACL, so it depends on the insert having run before it. The template and
' column-settings readers copy database rows into DataTables built in code, so callers always get
' the same column layout. Each method builds its own connection or data source from the connection
' string and shares no state with the others.
Imports System.Net.Mail
Imports System.IO
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Web.Security.AntiXss
Imports System.IO.Compression
Imports System.Data.DataTableExtensions
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel.DataAnnotations

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Grants one user or one security group a permission on a list. A MemberType of exactly "User
    ''' Account" treats IDValue as a UserID; any other value treats it as a SecurityGroupID. After
    ''' the insert it queues emails for the affected users and writes an "Access Granted" audit
    ''' entry whose text uses the permission name mapped from the code.
    ''' </summary>
    Public Shared Sub CFP_GrantListAccess(MemberType As String, IDValue As String, PasswordListID As Integer, PasswordList As String, _
                                          SecurityGroupName As String, Permission As String, AccessExpiresAt As String, AccessNotes As String, MobileAccess As Boolean, MyReason As String)

        ' Always False here, but it is still part of the text that gets hashed for the GUID
        ' column, so it shows up as "False" in that input.
        Dim SharedModeratorAccess As Boolean = False
        Dim SQL As String = ""

        ' These stay DBNull for whichever column does not apply, so the other branch stores NULL
        ' in the UserID or SecurityGroupID column and a blank expiry stores NULL.
        Dim _AccessExpiresAt As Object = DBNull.Value
        Dim _SecurityGroupID As Object = DBNull.Value
        Dim _UserID As Object = DBNull.Value

        ' CDate parses with the current culture. Text that is not a date throws here, before any
        ' connection is opened, so nothing is inserted.
        If AccessExpiresAt <> "" Then
            _AccessExpiresAt = CDate(AccessExpiresAt)
        End If

        Dim myConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        ' This command is only a placeholder. Both branches below replace it with one built on the
        ' final SQL, and only the connection is reused.
        Dim myCommand As New OleDb.OleDbCommand(SQL, myConnection)
        If MemberType = "User Account" Then
            SQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
            SQL &= "VALUES (?, ?, ?, ?, ?, ?, ?)"
            myCommand = New OleDb.OleDbCommand(SQL, myConnection)
            myCommand.Parameters.AddWithValue("Permissions", Permission)
            myCommand.Parameters.AddWithValue("SecurityGroupID", _SecurityGroupID)
            ' The UserID is stored lowercased, and the same lowercased value feeds the GUID hash
            ' below.
            myCommand.Parameters.AddWithValue("UserID", LCase(IDValue))
            myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            myCommand.Parameters.AddWithValue("AccessExpiresAt", _AccessExpiresAt)
            ' The GUID column holds an HMAC of the concatenated values, and VB renders the
            ' Booleans as "True" or "False". Example: IDValue "JSmith", list 12, Permission "V"
            ' and MobileAccess True hash the text "jsmith12VFalseTrue".
            myCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(IDValue) & PasswordListID & Permission & SharedModeratorAccess & MobileAccess))
            myCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
        Else
            SQL = "INSERT INTO [PasswordListsACL] (Permissions, SecurityGroupID, UserID, PasswordListID, AccessExpiresAt, GUID, MobileAccess) "
            SQL &= "VALUES (?, ?, ?, ?, ?, ?, ?)"
            myCommand = New OleDb.OleDbCommand(SQL, myConnection)
            myCommand.Parameters.AddWithValue("Permissions", Permission)
            ' Group branch: the group ID goes into SecurityGroupID and UserID stays NULL. IDValue
            ' is hashed here exactly as given, without lowercasing.
            myCommand.Parameters.AddWithValue("SecurityGroupID", IDValue)
            myCommand.Parameters.AddWithValue("UserID", _UserID)
            myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            myCommand.Parameters.AddWithValue("AccessExpiresAt", _AccessExpiresAt)
            myCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(IDValue & PasswordListID & Permission & SharedModeratorAccess & MobileAccess))
            myCommand.Parameters.AddWithValue("MobileAccess", MobileAccess)
        End If

        ' The Finally block releases the connection even if the insert throws. The exception still
        ' propagates, so no email is queued and no audit entry is written for a failed insert.
        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

        Dim Details As String = ""
        Dim Permissions As String = ""

        ' Maps the single-letter code to the wording used in emails and audit text. Any other code
        ' leaves Permissions empty, and that empty text still goes into both.
        Select Case Permission
            Case "G"
                Permissions = "Guest Access"
            Case "V"
                Permissions = "View Access"
            Case "M"
                Permissions = "Modify Access"
            Case "A"
                Permissions = "List Administrator Access"
        End Select


        ' Reopens a fresh connection, because the one used for the insert was disposed in the
        ' Finally block above.
        If MemberType = "User Account" Then
            ' Send email notification
            myConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            myConnection.Open()
            SQL = "SELECT FirstName, Surname, EmailAddress "
            SQL &= "FROM [UserAccounts] "
            SQL &= "WHERE UserID = ?"
            myCommand = New OleDb.OleDbCommand(SQL, myConnection)
            ' OleDb binds "?" placeholders by position, so the "@UserID" name is ignored and only
            ' the order of Add calls matters.
            myCommand.Parameters.AddWithValue("@UserID", IDValue)
            Dim dr As OleDb.OleDbDataReader
            dr = myCommand.ExecuteReader
            ' If no UserAccounts row matches IDValue, no email is queued and no audit entry is
            ' written for this grant, even though the ACL row was already inserted.
            If dr.HasRows Then
                While dr.Read
                    ' _AccessExpiresAt.ToString gives an empty string when it is still DBNull.
                    ' When a date was parsed, it gives that date formatted in the current culture.
                    QueueEmail("Access to Password List Granted", IDValue, dr.Item("EmailAddress").ToString, dr.Item("FirstName").ToString, PasswordList, "", Permissions, _AccessExpiresAt.ToString, "", "", PasswordListID, "", "Passwordstate", "Web API")
                    ' Details is rebuilt for every row read, so each matching user row gets its
                    ' own email and its own audit entry.
                    Details = "The Web API (WebAPI) granted " & dr.Item("FirstName").ToString & " " & dr.Item("Surname").ToString & " " & Permissions & " to the Password List called '" & PasswordList & "'"
                    If AccessNotes <> "" Then
                        Details &= " - Reason: " & AccessNotes
                        ' Adds a full stop only when the notes do not already end with one.
                        ' "Project work" becomes "… - Reason: Project work." and "Audit." is left
                        ' as it is.
                        If Right(AccessNotes, 1) <> "." Then
                            Details &= "."
                        End If
                    Else
                        Details &= "."
                    End If
                    ' MyReason is appended as a separate sentence after the notes, and only when
                    ' it is not empty.
                    If MyReason <> "" Then
                        Details &= " Reason = " & MyReason & "."
                    End If

                    ' Audit entry for the user grant, written once per matching user row with the
                    ' same fixed arguments each time.
                    AddAuditing("Access Granted", Details, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")
                End While
            End If
            dr.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        Else

            ' Send email notification
            myConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' Group branch: the emails go to every member of the group, found through
            ' SecurityGroupsMembership rather than through the caller.
            myConnection.Open()

            ' Let's query the database in case we add more users than just the current users within that Security Group - i.e. we are adding users into a Security Group now who have been granted access to the list,
            ' before another Active Directory sync has occurred
            SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            SQL &= "FROM [SecurityGroupsMembership] "
            SQL &= "INNER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
            ' This join only finds the ACL row because the insert above has already run. If the
            ' group already had other ACL rows for this list, each member appears once per row,
            ' and therefore gets one email per row.
            SQL &= "INNER JOIN PasswordListsACL ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
            SQL &= "WHERE (PasswordListsACL.SecurityGroupID = ?) AND (PasswordListsACL.PasswordListID = ?) AND (PasswordListsACL.SecurityGroupID IS NOT NULL)"

            myCommand = New OleDb.OleDbCommand(SQL, myConnection)
            ' Positional binding again: the group ID must be added before the list ID to match the
            ' two "?" placeholders in order.
            myCommand.Parameters.AddWithValue("@SecurityGroupID", IDValue)
            myCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim dr As OleDb.OleDbDataReader
            dr = myCommand.ExecuteReader
            If dr.HasRows Then
                While dr.Read
                    ' The recipient's UserID comes from the joined row, not from IDValue, which
                    ' here holds the group ID.
                    QueueEmail("Access to Password List Granted", dr.Item("UserID"), dr.Item("EmailAddress").ToString, dr.Item("FirstName").ToString, PasswordList, "", Permissions, _AccessExpiresAt.ToString, "", "", PasswordListID, "", "Passwordstate", "Web API")
                End While
            End If
            dr.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()

            ' The group audit entry is written once, after all the emails, and it is written even
            ' when the group has no members.
            Details = "The Web API (WebAPI) granted " & Permissions & " for the Security Group '" & SecurityGroupName & "' to the Password List called '" & PasswordList & "'"
            If AccessNotes <> "" Then
                Details &= " - Reason: " & AccessNotes
                If Right(AccessNotes, 1) <> "." Then
                    Details &= "."
                End If
            Else
                Details &= "."
            End If
            If MyReason <> "" Then
                Details &= " Reason = " & MyReason & "."
            End If

            AddAuditing("Access Granted", Details, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")
        End If


    End Sub

    ''' <summary>
    ''' Returns the template matching PasswordListTemplateID as a DataTable with columns defined in
    ''' code. The table is empty when no template matches. The stored AuthenticationPassword is
    ''' replaced by a value that is decrypted and then passed through ExtractPasswordValue, and a
    ''' constant AuthorisedAPICalls column is added that has no source in the query.
    ''' </summary>
    Public Shared Function QueryPasswordListTemplate(PasswordListTemplateID As Integer) As DataTable

        Dim myDataView As DataView
        Dim mySDS As New SqlDataSource
        Dim mySDSArgs As New DataSourceSelectArguments
        Dim SQL As String = ""

        ' SqlDataSource uses SqlClient by default, so the connection string is used as-is, without
        ' the OleDb Provider prefix that the other methods add.
        mySDS.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        Dim dt As New DataTable

        Dim ColumnData As New DataTable

        SQL = "SELECT PasswordListTemplates.PasswordListTemplateID, PasswordListTemplates.PasswordList, PasswordListTemplates.Description, PasswordListTemplates.ImageFileName, PasswordListTemplates.Guide, PasswordListTemplates.AllowExport, PasswordListTemplates.PrivatePasswordList, PasswordListTemplates.TimeBasedAccessRequired, "
        SQL &= "PasswordListTemplates.PasswordStrengthPolicyID, PasswordListTemplates.PasswordGeneratorID, PasswordListTemplates.CodePage, PasswordListTemplates.PreventPasswordReuse, PasswordListTemplates.AuthenticationType, PasswordListTemplates.AuthenticationPassword, PasswordListTemplates.AuthenticationPerSession, PasswordListTemplates.PreventExpiryDateModification, "
        SQL &= "PasswordListTemplates.ResetExpiryDate, PasswordListTemplates.PreventDragDrop, PasswordListTemplates.PreventBadPasswordUse, PasswordListTemplates.ProvideAccessReason, PasswordListTemplates.SetExpiryDate, PasswordListTemplates.ShowActiveDirectoryActions, PasswordListTemplates.EnablePasswordResetSchedule, PasswordListTemplates.PasswordResetSchedule, "
        SQL &= "PasswordListTemplates.AddDaysToExpiryDate, PasswordListTemplates.PasswordResetEnabled, PasswordListTemplates.ForcePasswordGenerator, PasswordListTemplates.HidePasswords, PasswordListTemplates.ShowGuide, PasswordListTemplates.OneTimePasswords, PasswordListTemplates.NoApprovers, PasswordListTemplates.DisableNotifications "
        SQL &= "FROM [PasswordListTemplates] "
        SQL &= "WHERE (PasswordListTemplates.PasswordListTemplateID = @PasswordListTemplateID) "
        SQL &= "ORDER BY PasswordListTemplates.PasswordList"

        mySDS.SelectCommand = SQL
        mySDS.SelectParameters.Add("PasswordListTemplateID", PasswordListTemplateID)
        ' In the default DataSet mode, Select returns a DataView over the query results. The rows
        ' are copied out of it below and it is then disposed.
        myDataView = mySDS.Select(mySDSArgs)

        ' Build a new datatable for searching - as we modify some values (i.e. encrypted values) and want to ensure we don't save insecure values accidently
        dt.Columns.Add("PasswordListTemplateID").DataType = GetType(Integer)
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("Description")
        dt.Columns.Add("ImageFileName")
        dt.Columns.Add("Guide")
        ' Typed columns make Rows.Add convert each value to that type. Columns with no DataType
        ' set, such as CodePage, PreventPasswordReuse and NoApprovers, hold strings.
        dt.Columns.Add("AllowExport").DataType = GetType(Boolean)
        dt.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
        dt.Columns.Add("TimeBasedAccessRequired").DataType = GetType(Boolean)
        dt.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Integer)
        dt.Columns.Add("PasswordGeneratorID").DataType = GetType(Integer)
        dt.Columns.Add("CodePage")
        dt.Columns.Add("PreventPasswordReuse")
        dt.Columns.Add("AuthenticationType").DataType = GetType(Integer)
        dt.Columns.Add("AuthenticationPassword")
        dt.Columns.Add("AuthenticationPerSession").DataType = GetType(Boolean)
        dt.Columns.Add("PreventExpiryDateModification").DataType = GetType(Boolean)
        dt.Columns.Add("ResetExpiryDate").DataType = GetType(Integer)
        dt.Columns.Add("PreventDragDrop").DataType = GetType(Boolean)
        dt.Columns.Add("PreventBadPasswordUse").DataType = GetType(Boolean)
        dt.Columns.Add("ProvideAccessReason").DataType = GetType(Boolean)
        dt.Columns.Add("SetExpiryDate")
        dt.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(Boolean)
        dt.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(Boolean)
        dt.Columns.Add("PasswordResetSchedule")
        dt.Columns.Add("AddDaysToExpiryDate")
        dt.Columns.Add("PasswordResetEnabled").DataType = GetType(Boolean)
        dt.Columns.Add("ForcePasswordGenerator").DataType = GetType(Boolean)
        dt.Columns.Add("HidePasswords").DataType = GetType(Boolean)
        dt.Columns.Add("ShowGuide").DataType = GetType(Boolean)
        ' No column in the query feeds this one. Every row gets the constant set below.
        dt.Columns.Add("AuthorisedAPICalls")
        dt.Columns.Add("OneTimePasswords").DataType = GetType(Boolean)
        dt.Columns.Add("NoApprovers")
        dt.Columns.Add("DisableNotifications").DataType = GetType(Boolean)

        ' Rows.Add fills the columns by position, so the order of values must match the order of
        ' the Columns.Add calls above. A new column needs its value inserted at the same index.
        For Each drv As DataRowView In myDataView
            ' The same six colon-separated flags are assigned to every row.
            Dim AuthorisedAPICalls As String = "True:True:True:True:False:False"
            ' The AuthenticationPassword value goes through CheckNullByte, then AES_Decrypt, and
            ' the result is passed to ExtractPasswordValue together with the table, key column,
            ' row ID and column name. ImageFileName is forced to a string, so NULL becomes an
            ' empty string.
            dt.Rows.Add(drv("PasswordListTemplateID"), drv("PasswordList"), drv("Description"), drv("ImageFileName").ToString, drv("Guide"), drv("AllowExport"), drv("PrivatePasswordList"), _
             drv("TimeBasedAccessRequired"), drv("PasswordStrengthPolicyID"), drv("PasswordGeneratorID"), _
             drv("CodePage"), drv("PreventPasswordReuse"), drv("AuthenticationType"), ExtractPasswordValue("PasswordListTemplates", "PasswordListTemplateID", drv("PasswordListTemplateID"), "AuthenticationPassword", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(drv("AuthenticationPassword")))), _
             drv("AuthenticationPerSession"), drv("PreventExpiryDateModification"), drv("ResetExpiryDate"), drv("PreventDragDrop"), drv("PreventBadPasswordUse"), drv("ProvideAccessReason"), drv("SetExpiryDate"), _
             drv("ShowActiveDirectoryActions"), drv("EnablePasswordResetSchedule"), drv("PasswordResetSchedule"), drv("AddDaysToExpiryDate"), drv("PasswordResetEnabled"), drv("ForcePasswordGenerator"), drv("HidePasswords"), drv("ShowGuide"), AuthorisedAPICalls, _
             drv("OneTimePasswords"), drv("NoApprovers"), drv("DisableNotifications"))
        Next
        ' Marks every added row as Unchanged, so the table reports no pending changes to anything
        ' that checks for changes.
        dt.AcceptChanges()

        myDataView.Dispose()
        mySDS.Dispose()

        Return dt
    End Function


    ''' <summary>
    ''' Reads the column-settings rows for one list into an 18-column string table. The table has
    ''' zero rows when the list has no settings, and it has one row for every matching database row.
    ''' </summary>
    Public Shared Function QueryPasswordListColumnSettingsDataTable(PasswordListID As Integer) As DataTable

        Dim SQL As String = ""
        Dim dt As New DataTable

        dt = New DataTable()
        dt.Columns.Add("UserName_Settings")
        dt.Columns.Add("Description_Settings")
        dt.Columns.Add("AccountType_Settings")
        dt.Columns.Add("URL_Settings")
        dt.Columns.Add("Password_Settings")
        dt.Columns.Add("PasswordStrength_Settings")
        dt.Columns.Add("ExpiryDate_Settings")
        dt.Columns.Add("Notes_Settings")
        dt.Columns.Add("GenericField1_Settings")
        dt.Columns.Add("GenericField2_Settings")
        dt.Columns.Add("GenericField3_Settings")
        dt.Columns.Add("GenericField4_Settings")
        dt.Columns.Add("GenericField5_Settings")
        dt.Columns.Add("GenericField6_Settings")
        dt.Columns.Add("GenericField7_Settings")
        dt.Columns.Add("GenericField8_Settings")
        dt.Columns.Add("GenericField9_Settings")
        dt.Columns.Add("GenericField10_Settings")

        ' The Using block disposes, and so closes, the connection when the block ends, including
        ' when the query throws.
        Using myConnection As New Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            myConnection.Open()
            SQL += "SELECT * "
            SQL &= "FROM [PasswordListColumnSettings] "
            SQL &= "WHERE (PasswordListID = @PasswordListID)"

            Dim myCommand As New Data.SqlClient.SqlCommand(SQL, myConnection)
            myCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim dr As Data.SqlClient.SqlDataReader
            dr = myCommand.ExecuteReader
            If dr.HasRows Then
                While dr.Read
                    ' These are positional values in the same order as the columns defined above.
                    ' NULL settings are kept as DBNull in the table.
                    dt.Rows.Add(dr.Item("UserName_Settings"), dr.Item("Description_Settings"), dr.Item("AccountType_Settings"), dr.Item("URL_Settings"), dr.Item("Password_Settings"), dr.Item("PasswordStrength_Settings"), dr.Item("ExpiryDate_Settings"), dr.Item("Notes_Settings"), _
                                dr.Item("GenericField1_Settings"), dr.Item("GenericField2_Settings"), dr.Item("GenericField3_Settings"), dr.Item("GenericField4_Settings"), dr.Item("GenericField5_Settings"), dr.Item("GenericField6_Settings"), dr.Item("GenericField7_Settings"), dr.Item("GenericField8_Settings"), dr.Item("GenericField9_Settings"), dr.Item("GenericField10_Settings"))
                End While
            End If
            dr.Dispose()
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Mirrors the per-list reader but reads the template settings table. Both return the same
    ''' column layout, so a caller can handle either result the same way.
    ''' </summary>
    Public Shared Function QueryPasswordListTemplateColumnSettingsDataTable(PasswordListTemplateID As Integer) As DataTable

        Dim SQL As String = ""
        Dim dt As New DataTable

        dt = New DataTable()
        dt.Columns.Add("UserName_Settings")
        dt.Columns.Add("Description_Settings")
        dt.Columns.Add("AccountType_Settings")
        dt.Columns.Add("URL_Settings")
        dt.Columns.Add("Password_Settings")
        dt.Columns.Add("PasswordStrength_Settings")
        dt.Columns.Add("ExpiryDate_Settings")
        dt.Columns.Add("Notes_Settings")
        dt.Columns.Add("GenericField1_Settings")
        dt.Columns.Add("GenericField2_Settings")
        dt.Columns.Add("GenericField3_Settings")
        dt.Columns.Add("GenericField4_Settings")
        dt.Columns.Add("GenericField5_Settings")
        dt.Columns.Add("GenericField6_Settings")
        dt.Columns.Add("GenericField7_Settings")
        dt.Columns.Add("GenericField8_Settings")
        dt.Columns.Add("GenericField9_Settings")
        dt.Columns.Add("GenericField10_Settings")

        Using myConnection As New Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            myConnection.Open()
            SQL += "SELECT * "
            SQL &= "FROM [PasswordListTemplateColumnSettings] "
            SQL &= "WHERE (PasswordListTemplateID = @PasswordListTemplateID)"

            Dim myCommand As New Data.SqlClient.SqlCommand(SQL, myConnection)
            myCommand.Parameters.AddWithValue("@PasswordListTemplateID", PasswordListTemplateID)

            Dim dr As Data.SqlClient.SqlDataReader
            dr = myCommand.ExecuteReader
            If dr.HasRows Then
                While dr.Read
                    dt.Rows.Add(dr.Item("UserName_Settings"), dr.Item("Description_Settings"), dr.Item("AccountType_Settings"), dr.Item("URL_Settings"), dr.Item("Password_Settings"), dr.Item("PasswordStrength_Settings"), dr.Item("ExpiryDate_Settings"), dr.Item("Notes_Settings"), _
                                dr.Item("GenericField1_Settings"), dr.Item("GenericField2_Settings"), dr.Item("GenericField3_Settings"), dr.Item("GenericField4_Settings"), dr.Item("GenericField5_Settings"), dr.Item("GenericField6_Settings"), dr.Item("GenericField7_Settings"), dr.Item("GenericField8_Settings"), dr.Item("GenericField9_Settings"), dr.Item("GenericField10_Settings"))
                End While
            End If
            dr.Dispose()
        End Using

        Return dt
    End Function


    ''' <summary>
    ''' Inserts one column-settings row for a list. Nothing checks for an existing row first, so a
    ''' second call adds a second row, and the per-list reader then returns both.
    ''' </summary>
    Public Shared Sub AddPasswordListColumnsSettings(PasswordListID As Integer, UserName_Settings As String, Description_Settings As String, AccountType_Settings As String, URL_Settings As String, Password_Settings As String, PasswordStrength_Settings As String,
                                            ExpiryDate_Settings As String, Notes_Settings As String, GenericField1_Settings As String, GenericField2_Settings As String, GenericField3_Settings As String, GenericField4_Settings As String,
                                            GenericField5_Settings As String, GenericField6_Settings As String, GenericField7_Settings As String, GenericField8_Settings As String, GenericField9_Settings As String, GenericField10_Settings As String)

        Dim SQL As String = ""
        Dim myConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim myCommand As New OleDb.OleDbCommand(SQL, myConnection)

        ' PasswordListID is the last column here, so it must also be the last parameter added,
        ' because OleDb binds the "?" placeholders by position.
        SQL = "INSERT INTO [PasswordListColumnSettings] (UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings, "
        SQL &= "GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings, PasswordListID) "
        SQL &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

        myCommand = New OleDb.OleDbCommand(SQL, myConnection)
        myCommand.Parameters.AddWithValue("UserName_Settings", UserName_Settings)
        myCommand.Parameters.AddWithValue("Description_Settings", Description_Settings)
        myCommand.Parameters.AddWithValue("AccountType_Settings", AccountType_Settings)
        myCommand.Parameters.AddWithValue("URL_Settings", URL_Settings)
        myCommand.Parameters.AddWithValue("Password_Settings", Password_Settings)
        myCommand.Parameters.AddWithValue("PasswordStrength_Settings", PasswordStrength_Settings)
        myCommand.Parameters.AddWithValue("ExpiryDate_Settings", ExpiryDate_Settings)
        myCommand.Parameters.AddWithValue("Notes_Settings", Notes_Settings)
        myCommand.Parameters.AddWithValue("GenericField1_Settings", GenericField1_Settings)
        myCommand.Parameters.AddWithValue("GenericField2_Settings", GenericField2_Settings)
        myCommand.Parameters.AddWithValue("GenericField3_Settings", GenericField3_Settings)
        myCommand.Parameters.AddWithValue("GenericField4_Settings", GenericField4_Settings)
        myCommand.Parameters.AddWithValue("GenericField5_Settings", GenericField5_Settings)
        myCommand.Parameters.AddWithValue("GenericField6_Settings", GenericField6_Settings)
        myCommand.Parameters.AddWithValue("GenericField7_Settings", GenericField7_Settings)
        myCommand.Parameters.AddWithValue("GenericField8_Settings", GenericField8_Settings)
        myCommand.Parameters.AddWithValue("GenericField9_Settings", GenericField9_Settings)
        myCommand.Parameters.AddWithValue("GenericField10_Settings", GenericField10_Settings)
        myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Records a link between a template and a list. The IDs arrive as strings and are sent as
    ''' string parameters, leaving any conversion to the provider and database.
    ''' </summary>
    Public Shared Sub LinkPasswordListToTemplate(PasswordListTemplateID As String, PasswordListID As String)

        Dim SQL As String = ""
        Dim myConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim myCommand As OleDb.OleDbCommand

        ' No existence check runs before this insert, so calling it again with the same pair
        ' attempts another row.
        SQL = "INSERT INTO [LinkedPasswordLists] (PasswordListTemplateID, PasswordListID) "
        SQL &= "VALUES (?, ?) "

        myCommand = New OleDb.OleDbCommand(SQL, myConnection)
        ' The template ID must be added before the list ID to line up with the column order in the
        ' INSERT.
        myCommand.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)
        myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()
        myCommand.Dispose()
        myConnection.Dispose()

    End Sub

End Class
