' Writes password history rows, queues change notification emails, and checks whether a stored
' password is set up for directory-synced resets. AddPasswordHistory first reads the list's
' per-column settings, which decide which generic fields it encrypts, and then inserts one history
' row. NotifySubscribers checks two switches, the email template for the category and the list's
' notification flag, before queuing one email per recipient. It finds those recipients through the
' list's access rules and the password's access rules. PasswordReadyADSync runs a set of
' visibility and credential checks and reports each failure through ShowHttpResponseMessage. Each
' method opens its own connections from the same configured connection string, and no state is
' shared between calls.
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Net.Mail
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json
Imports System.DirectoryServices
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.DirectoryServices.AccountManagement

Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Password History"
    ' Adding a History Record
    Public Shared Sub AddPasswordHistory(ByVal PasswordListID As Integer, ByVal Title As String, ByVal UserName As String, ByVal Description As String, ByVal GenericField1 As Object, ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object, ByVal GenericField7 As Object, ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As Integer, ByVal Notes As String, ByVal URL As String, ByVal Password As String, ByVal ExpiryDate As Object, ByVal PasswordList As String, ByVal PasswordID As Integer, ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String)

        Dim SQLQuery As String = ""

        ' Get the PasswordList Column Visibility
        Dim GenericField1_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        ' These defaults have eight entries, so index 7 still exists when the list has no settings
        ' row. Their element 7 is never "True", so in that case every generic field is stored as
        ' it was passed in.
        Dim GenericField2_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField3_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField4_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField5_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField6_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField7_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField8_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField9_Encrypted() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField10_Encrypted() As String = {"", "", "", "", "", "", "", ""}

        Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()
            SQLQuery = "SELECT * "
            SQLQuery += "FROM [PasswordListColumnSettings] "
            SQLQuery += "WHERE (PasswordListID = @PasswordListID)"

            Dim cmd As New SqlCommand(SQLQuery, SQLConnection)
            cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read

                    ' Each setting is a semicolon-separated list, and only element 7 is read
                    ' below, as the encryption flag. A stored value must split into at least eight
                    ' parts for that index to exist. If a list has several rows, the last row read
                    ' wins. Example: a setting with eight parts whose eighth part is True causes
                    ' GenericField1 to be encrypted.
                    GenericField1_Encrypted = reader("GenericField1_Settings").Split(New Char() {";"c})
                    GenericField2_Encrypted = reader("GenericField2_Settings").Split(New Char() {";"c})
                    GenericField3_Encrypted = reader("GenericField3_Settings").Split(New Char() {";"c})
                    GenericField4_Encrypted = reader("GenericField4_Settings").Split(New Char() {";"c})
                    GenericField5_Encrypted = reader("GenericField5_Settings").Split(New Char() {";"c})
                    GenericField6_Encrypted = reader("GenericField6_Settings").Split(New Char() {";"c})
                    GenericField7_Encrypted = reader("GenericField7_Settings").Split(New Char() {";"c})
                    GenericField8_Encrypted = reader("GenericField8_Settings").Split(New Char() {";"c})
                    GenericField9_Encrypted = reader("GenericField9_Settings").Split(New Char() {";"c})
                    GenericField10_Encrypted = reader("GenericField10_Settings").Split(New Char() {";"c})

                Loop
            End If
            reader.Dispose()
        End Using


        ' The connection is created here but opened only in the Using block at the end, after
        ' every parameter is bound. It is therefore open just for the insert itself.
        Dim SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        SQLQuery = "INSERT INTO [PasswordHistory] (Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, Password, ExpiryDate, DateChanged, PasswordList, UserID, FirstName, Surname, PasswordID) "
        SQLQuery += "VALUES (@Title, @UserName, @Description, @GenericField1, @GenericField2, @GenericField3, @GenericField4, @GenericField5, @GenericField6, @GenericField7, @GenericField8, @GenericField9, @GenericField10, @AccountTypeID, @Notes, @URL, @Password, @ExpiryDate, @DateChanged, @PasswordList, @UserID, @FirstName, @Surname, @PasswordID)"
        Dim History As New SqlCommand(SQLQuery, SQLConnect)

        ' Left caps Title, UserName and Description at 255 characters and returns shorter strings
        ' unchanged.
        History.Parameters.AddWithValue("@Title", Left(Title.ToString(), 255))
        History.Parameters.AddWithValue("@UserName", Left(UserName.ToString(), 255))
        History.Parameters.AddWithValue("@Description", Left(Description.ToString(), 255))

        ' DBNull and Nothing both become SQL NULL, and VB's Or evaluates both tests. A flagged
        ' field is stored as the hex text of AES_Encrypt applied to PasswordID, the ¿ separator
        ' and the value, so the ciphertext is bound to the owning password's ID. Example:
        ' PasswordID 42 with value abc encrypts the string 42¿abc. An unflagged field is stored as
        ' given.
        If GenericField1 Is DBNull.Value Or GenericField1 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField1", DBNull.Value)
        Else

            If GenericField1_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField1 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField1)
                History.Parameters.AddWithValue("@GenericField1", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField1))
            Else
                History.Parameters.AddWithValue("@GenericField1", GenericField1)
            End If
        End If

        ' GenericField2 through GenericField10 repeat the GenericField1 pattern. Each one reads
        ' element 7 of its own setting array, never another field's.
        If GenericField2 Is DBNull.Value Or GenericField2 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField2", DBNull.Value)
        Else

            If GenericField2_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField2 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField2)
                History.Parameters.AddWithValue("@GenericField2", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField2))
            Else
                History.Parameters.AddWithValue("@GenericField2", GenericField2)
            End If
        End If

        If GenericField3 Is DBNull.Value Or GenericField3 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField3", DBNull.Value)
        Else

            If GenericField3_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField3 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField3)
                History.Parameters.AddWithValue("@GenericField3", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField3))
            Else
                History.Parameters.AddWithValue("@GenericField3", GenericField3)
            End If
        End If

        If GenericField4 Is DBNull.Value Or GenericField4 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField4", DBNull.Value)
        Else

            If GenericField4_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField4 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField4)
                History.Parameters.AddWithValue("@GenericField4", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField4))
            Else
                History.Parameters.AddWithValue("@GenericField4", GenericField4)
            End If
        End If

        If GenericField5 Is DBNull.Value Or GenericField5 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField5", DBNull.Value)
        Else

            If GenericField5_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField5 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField5)
                History.Parameters.AddWithValue("@GenericField5", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField5))
            Else
                History.Parameters.AddWithValue("@GenericField5", GenericField5)
            End If
        End If

        If GenericField6 Is DBNull.Value Or GenericField6 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField6", DBNull.Value)
        Else

            If GenericField6_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField6 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField6)
                History.Parameters.AddWithValue("@GenericField6", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField6))
            Else
                History.Parameters.AddWithValue("@GenericField6", GenericField6)
            End If
        End If

        If GenericField7 Is DBNull.Value Or GenericField7 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField7", DBNull.Value)
        Else

            If GenericField7_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField7 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField7)
                History.Parameters.AddWithValue("@GenericField7", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField7))
            Else
                History.Parameters.AddWithValue("@GenericField7", GenericField7)
            End If
        End If

        If GenericField8 Is DBNull.Value Or GenericField8 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField8", DBNull.Value)
        Else

            If GenericField8_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField8 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField8)
                History.Parameters.AddWithValue("@GenericField8", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField8))
            Else
                History.Parameters.AddWithValue("@GenericField8", GenericField8)
            End If
        End If

        If GenericField9 Is DBNull.Value Or GenericField9 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField9", DBNull.Value)
        Else

            If GenericField9_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField9 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField9)
                History.Parameters.AddWithValue("@GenericField9", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField9))
            Else
                History.Parameters.AddWithValue("@GenericField9", GenericField9)
            End If
        End If

        If GenericField10 Is DBNull.Value Or GenericField10 Is Nothing Then
            History.Parameters.AddWithValue("@GenericField10", DBNull.Value)
        Else

            If GenericField10_Encrypted(7) = "True" Then
                ' Encrypt the password
                Dim encryptedGenericField10 As Byte() = PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(PasswordID & "¿" & GenericField10)
                History.Parameters.AddWithValue("@GenericField10", PasswordstateAPI.Passwordstate.Crypto.ToHexString(encryptedGenericField10))
            Else
                History.Parameters.AddWithValue("@GenericField10", GenericField10)
            End If
        End If

        ' Notes is stored at full length, while URL is capped at 1000 characters.
        History.Parameters.AddWithValue("@AccountTypeID", AccountTypeID)
        History.Parameters.AddWithValue("@Notes", Notes.ToString())
        History.Parameters.AddWithValue("@URL", Left(URL.ToString(), 1000))

        ' In VB, Nothing compares equal to "", so a missing password also becomes NULL. A
        ' non-empty password is stored as the raw byte array from AES_Encrypt. It gets no hex
        ' conversion and no PasswordID prefix, unlike the generic fields.
        If Password = "" Then
            History.Parameters.AddWithValue("@Password", DBNull.Value)
        Else
            History.Parameters.AddWithValue("@Password", PasswordstateAPI.Passwordstate.Crypto.AES_Encrypt(Password))
        End If
        ' IsDate accepts a Date or a string that parses as one. Anything else, including Nothing
        ' or DBNull, is stored as NULL instead of failing in CDate.
        If IsDate(ExpiryDate) = False Then
            History.Parameters.AddWithValue("@ExpiryDate", DBNull.Value)
        Else
            History.Parameters.AddWithValue("@ExpiryDate", CDate(ExpiryDate))
        End If


        ' DateChanged comes from GetCurrentDateTime, not from the caller, so each row records when
        ' it was written.
        History.Parameters.AddWithValue("@DateChanged", GetCurrentDateTime())
        History.Parameters.AddWithValue("@PasswordList", PasswordList)
        History.Parameters.AddWithValue("@UserID", UserID)
        History.Parameters.AddWithValue("@FirstName", FirstName)
        History.Parameters.AddWithValue("@Surname", Surname)
        History.Parameters.AddWithValue("@PasswordID", PasswordID)

        ' Wrapping the already-created connection in Using disposes it after the insert, even if
        ' ExecuteNonQuery throws.
        Using SQLConnect
            SQLConnect.Open()
            History.ExecuteNonQuery()
        End Using

    End Sub
#End Region

#Region "User Password Expiry"
    ' Notify Subscribers
    Public Shared Sub NotifySubscribers(ByVal Category As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal PasswordID As Integer, ByVal Title As String, ByVal FromFirstName As String, ByVal FromSurname As String)

        Dim SQLQuery As String = ""
        ' EmailEnabled starts False, so a category with no template row sends nothing. The later
        ' steps run only while it stays True.
        Dim EmailEnabled As Boolean = False

        Using SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnect.Open()

            SQLQuery = "SELECT Enabled From [EmailTemplates] WHERE Category = @Category"
            Dim cmd As New SqlCommand(SQLQuery, SQLConnect)
            cmd.Parameters.AddWithValue("@Category", Category)
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read
                    ' If one category has several template rows, the last row read decides.
                    EmailEnabled = CBool(reader("Enabled"))
                Loop
            End If

            reader.Dispose()

        End Using

        ' The list-level switch can only turn notifications off. A missing list row leaves the
        ' template's decision in place.
        If EmailEnabled = True Then
            Using SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnect.Open()

                SQLQuery = "SELECT DisableNotifications FROM [PasswordLists] WHERE PasswordListID = @PasswordListID"
                Dim cmd As New SqlCommand(SQLQuery, SQLConnect)
                cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                Dim reader As SqlDataReader = cmd.ExecuteReader()

                If reader.HasRows Then
                    Do While reader.Read
                        ' The flag is compared as text. A bit column reading true converts to
                        ' "True" and disables sending; NULL or false leaves sending on.
                        If reader("DisableNotifications").ToString = "True" Then
                            EmailEnabled = False
                        End If
                    Loop
                End If

                reader.Dispose()

            End Using
        End If

        If EmailEnabled = True Then

            Using SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnect.Open()

                ' This first recipient set covers users who reach the list through a security
                ' group or directly through the list ACL. Each user needs a non-empty email
                ' address and Permissions other than 'G'. UNION merges users who qualify both
                ' ways, so each one appears once in this set.
                SQLQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQLQuery += "FROM [SecurityGroupsMembership] "
                SQLQuery += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                SQLQuery += "RIGHT OUTER JOIN [PasswordListsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                SQLQuery += "WHERE (PasswordListsACL.SecurityGroupID Is Not NULL) AND (PasswordListsACL.PasswordListID = @PasswordListID) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G') "
                SQLQuery += "UNION "
                SQLQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQLQuery += "FROM [PasswordLists] INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID INNER JOIN "
                SQLQuery += "[UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                SQLQuery += "WHERE (PasswordLists.PasswordListID = @PasswordListID) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G')"

                Dim cmd2 As New SqlCommand(SQLQuery, SQLConnect)
                cmd2.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                Dim reader2 As SqlDataReader = cmd2.ExecuteReader()

                If reader2.HasRows Then
                    Do While reader2.Read
                        ' For a deleted password, the PasswordID argument is passed as an empty
                        ' string instead of the ID. Every other category passes the ID.
                        If Category = "Password Deleted" Then
                            QueueEmail(Category, reader2("UserID"), reader2("EmailAddress").ToString(), reader2("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, "", FromFirstName, FromSurname)
                        Else
                            QueueEmail(Category, reader2("UserID"), reader2("EmailAddress").ToString(), reader2("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, PasswordID, FromFirstName, FromSurname)
                        End If
                    Loop
                End If

                reader2.Dispose()

            End Using

            ' This second recipient set covers users granted access on the individual password, by
            ' group or directly, with no Permissions filter. It is queried separately from the
            ' list set, so a user found in both sets is queued twice.
            Using SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnect.Open()

                SQLQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQLQuery += "FROM [SecurityGroupsMembership] "
                SQLQuery += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                SQLQuery += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                SQLQuery += "WHERE (PasswordsACL.SecurityGroupID Is Not NULL) AND (PasswordsACL.PasswordID = @PasswordID) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                SQLQuery += "UNION "
                SQLQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQLQuery += "FROM [UserAccounts] "
                SQLQuery += "INNER JOIN [PasswordsACL] ON UserAccounts.UserID = PasswordsACL.UserID "
                SQLQuery += "WHERE (PasswordsACL.UserID Is Not NULL) AND (PasswordsACL.PasswordID = @PasswordID) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '')"

                Dim cmd2 As New SqlCommand(SQLQuery, SQLConnect)
                cmd2.Parameters.AddWithValue("@PasswordID", PasswordID)
                Dim reader2 As SqlDataReader = cmd2.ExecuteReader()

                If reader2.HasRows Then
                    Do While reader2.Read
                        If Category = "Password Deleted" Then
                            QueueEmail(Category, reader2("UserID"), reader2("EmailAddress").ToString(), reader2("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, "", FromFirstName, FromSurname)
                        Else
                            QueueEmail(Category, reader2("UserID"), reader2("EmailAddress").ToString(), reader2("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, PasswordID, FromFirstName, FromSurname)
                        End If
                    Loop
                End If

                reader2.Dispose()

            End Using

        End If

    End Sub
#End Region

    ' Is Password end to end ready ...
    Public Shared Function PasswordReadyADSync(ByVal PasswordID As Integer, PasswordListID As Integer) As Boolean

        Dim SQLQuery As String = ""
        ' Ready starts True and each failed check clears it. When the settings row or the
        ' credential row is missing, no check runs; a missing credential row still clears Ready.
        Dim Ready As Boolean = True

        ' Grab Password List Settings
        Dim PasswordListColumns As New List(Of PasswordListColumnSettings)
        ' Only the first item of this list is read, and it supplies the visibility flags checked
        ' below.
        PasswordListColumns = Common.QueryPasswordListColumnSettings(PasswordListID)

        ' This query works only as an existence check on the settings table; its columns are never
        ' read. Each row returned repeats the whole set of checks.
        Using SQLConnect As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnect.Open()

            SQLQuery = "SELECT * "
            SQLQuery += "FROM [PasswordListColumnSettings] "
            SQLQuery += "WHERE (PasswordListID = @PasswordListID) "

            Dim cmd As New SqlCommand(SQLQuery, SQLConnect)
            cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim reader As SqlDataReader = cmd.ExecuteReader()

            If reader.HasRows Then
                Do While reader.Read

                    ' Visibility flags are compared with the text "False", and any other value
                    ' passes. Checks do not stop at the first failure, so one call can report
                    ' several messages.
                    If PasswordListColumns.Item(0).AccountType_Visible = "False" Then
                        Ready = False
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Account Type field not visible"), False)
                    End If

                    If PasswordListColumns.Item(0).UserName_Visible = "False" Then
                        Ready = False
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("UserName field not visible"), False)
                    End If

                    ' A second connection is needed because the first one still has its reader
                    ' open. A SqlConnection cannot run another command while a reader is active on
                    ' it unless multiple active result sets are enabled.
                    Using SQLConnect2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        SQLConnect2.Open()

                        ' The FULL OUTER JOIN still returns the password row when its
                        ' AccountTypeID matches no account type. AccountType is then NULL, which
                        ' converts to an empty string and fails the type check.
                        SQLQuery = "SELECT Passwords.PasswordResetEnabled, Passwords.UserName, AccountTypes.AccountType "
                        SQLQuery += "FROM [Passwords] "
                        SQLQuery += "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
                        SQLQuery += "WHERE (PasswordID = @PasswordID) "

                        Dim cmd2 As New SqlCommand(SQLQuery, SQLConnect2)
                        cmd2.Parameters.AddWithValue("@PasswordID", PasswordID)
                        Dim reader2 As SqlDataReader = cmd2.ExecuteReader()

                        If reader2.HasRows Then
                            Do While reader2.Read

                                ' The column value is compared with "False" through late binding,
                                ' so a bit column reading false fails this check.
                                If reader2("PasswordResetEnabled") = "False" Then
                                    Ready = False
                                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Password Reset Not Enabled"), False)
                                End If

                                ' The user name must contain a backslash. For example, CORP\svc01
                                ' passes and svc01 fails.
                                If reader2("UserName").ToString.Contains("\") = False Then
                                    Ready = False
                                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("UserName in wrong format"), False)
                                End If

                                ' The account type match ignores case. Windows or Active Directory
                                ' passes, in any letter case; any other name fails.
                                If Not (reader2("AccountType").ToString.ToLower = "windows" Or reader2("AccountType").ToString.ToLower = "active directory") Then
                                    Ready = False
                                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Account Type Value Not corrct"), False)
                                End If

                            Loop
                        Else
                            Ready = False
                            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordID '{0}' Not Found in the database table Passwords.", PasswordID), False)
                        End If

                        reader2.Dispose()

                    End Using

                Loop

            Else
                ' This branch passes True as the last ShowHttpResponseMessage argument, unlike
                ' every other report in this method.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordListID '{0}' Not Found in the the database table PasswordListColumnSettings.", PasswordListID), True)
            End If

            reader.Dispose()

        End Using

        ' Ready is False if any check failed on any row read, and True if every check passed.
        Return Ready

    End Function

End Class
