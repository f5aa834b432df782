' Updates one stored password record through the Web API and returns the record as it reads back
' afterwards. UpdatePassword first loads the record's password list, that list's column settings
' and the current record. It then builds a parameterised UPDATE in two passes: the first appends a
' SET clause for each property the request supplies or asks to generate, and the second binds a
' matching parameter, encrypting the password and some generic fields with the record's PasswordID
' prefixed. A supplied password is checked against the list's bad-password, strength and reuse
' rules before it is bound. After the write the method may refresh the last-updated field and
' remove password access, then writes an audit entry, notifies subscribers and adds a history row.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Net
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Http
Imports System.Web.Security.AntiXss
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq
Imports PasswordstateAPI.Passwordstate
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.Protocols
Imports System.DirectoryServices.Protocols.LdapConnection
Imports System.ComponentModel
Imports Moserware.SecretSplitter
Imports OATH.Net
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Configuration
Imports System.Linq
Imports System.Collections.Generic
Imports System.Web.Http.Filters
Imports System.ServiceModel
Imports System.Security.Principal
Imports BSIDAPI

Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Update Methods"

    ''' <summary>
    ''' MyReason is used only in the audit text. ExcludePassword and HashType are passed only to the
    ''' read-back after the update, so they shape what is returned and never what is written.
    ''' </summary>
    Public Shared Function UpdatePassword(ByVal MyPassword As PasswordPut, ByVal MyReason As String, ByVal ExcludePassword As Boolean, ByVal HashType As String) As IEnumerable(Of Password)

        ' Counts the SET clauses added. When it stays at zero, no UPDATE runs and there is no
        ' last-updated refresh, access removal, notification or history row, but the audit entry
        ' is still written.
        Dim PropertyCount As Integer = 0

        Dim SqlCmdText As String = ""
        ' True when the Password column is in the SET list, either because a value was supplied or
        ' because generation was requested. It drives the expiry reset and the last-updated
        ' refresh.
        Dim PasswordSupplied As Boolean = False

        ' A single holder reused by every generation call below. Each generic field and the main
        ' password get their own GetRandomPassword call, so each generated value is independent,
        ' and only element 0 of each result is read.
        Dim GeneratedPassword2 As New List(Of GeneratePassword)

        ' The list ID is resolved from the record itself and feeds the column settings, the
        ' generators, the audit, the notification and the history.
        Dim PasswordListID As Integer = QueryPasswordListID(MyPassword.PasswordID)
        ' Only element 0 of the settings list is ever read, so this lookup must return at least
        ' one row.
        Dim GenericFieldSettings As List(Of PasswordListColumnSettings) = QueryPasswordListColumnSettings(PasswordListID)
        ' Element 0 supplies the list's default generator, its expiry-reset days, its
        ' bad-password, strength-policy and reuse settings, and the list name used in the audit
        ' and history text.
        Dim PasswordListFromDB As List(Of PasswordList) = QueryPasswordList(PasswordListID, MyPassword.APIKey, False, False, False, "")
        ' This holds the record as it was before the update. Its stored Password and ExpiryDate
        ' decide whether the expiry date is reset, and its Password is what goes to history when
        ' no new password is written.
        Dim PasswordFromDB As List(Of Password) = QueryPassword(MyPassword.PasswordID, MyPassword.APIKey, False, False, False, "", False, "")

        ' The statement starts with no columns. The passes below append "column = @param,"
        ' fragments, and the trailing comma is trimmed before the WHERE clause is added.
        SqlCmdText = "UPDATE [Passwords] SET "

        ' The connection is created here but opened only inside the Using block near the end, and
        ' only when at least one column is being set.
        Dim MySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' For each plain property, Nothing means the column is left unchanged. An empty string is
        ' not Nothing, so it is written and overwrites the stored value.
        If Not IsNothing(MyPassword.Title) Then
            SqlCmdText = SqlCmdText & " Title = @Title,"
            PropertyCount = PropertyCount + 1
        End If

        If Not IsNothing(MyPassword.UserName) Then
            SqlCmdText = SqlCmdText & " UserName = @UserName,"
            PropertyCount = PropertyCount + 1
        End If

        If Not IsNothing(MyPassword.Description) Then
            SqlCmdText = SqlCmdText & " Description = @Description,"
            PropertyCount = PropertyCount + 1
        End If

        ' Each generic field is set when the request supplies a value, or when the column is of
        ' type "3" and GenerateGenFieldPassword is true. In the second case a generated value is
        ' written even though the request sent nothing.
        If Not IsNothing(MyPassword.GenericField1) Then
            SqlCmdText = SqlCmdText & " GenericField1 = @GenericField1,"
            PropertyCount = PropertyCount + 1
        Else
            ' VB's And evaluates both sides. The type code is compared as the string "3", and the
            ' same test must be used in the parameter pass below so that @GenericField1 is always
            ' bound when it appears in the SQL.
            If GenericFieldSettings(0).GenericField1_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField1 = @GenericField1,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        ' Fields 2 to 10 repeat the field 1 rule, each with its own settings columns. Any new
        ' field needs a matching block here and in the parameter pass.
        If Not IsNothing(MyPassword.GenericField2) Then
            SqlCmdText = SqlCmdText & " GenericField2 = @GenericField2,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField2_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField2 = @GenericField2,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField3) Then
            SqlCmdText = SqlCmdText & " GenericField3 = @GenericField3,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField3_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField3 = @GenericField3,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField4) Then
            SqlCmdText = SqlCmdText & " GenericField4 = @GenericField4,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField4_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField4 = @GenericField4,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField5) Then
            SqlCmdText = SqlCmdText & " GenericField5 = @GenericField5,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField5_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField5 = @GenericField5,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField6) Then
            SqlCmdText = SqlCmdText & " GenericField6 = @GenericField6,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField6_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField6 = @GenericField6,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField7) Then
            SqlCmdText = SqlCmdText & " GenericField7 = @GenericField7,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField7_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField7 = @GenericField7,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField8) Then
            SqlCmdText = SqlCmdText & " GenericField8 = @GenericField8,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField8_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField8 = @GenericField8,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField9) Then
            SqlCmdText = SqlCmdText & " GenericField9 = @GenericField9,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField9_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField9 = @GenericField9,"
                PropertyCount = PropertyCount + 1
            End If
        End If

        If Not IsNothing(MyPassword.GenericField10) Then
            SqlCmdText = SqlCmdText & " GenericField10 = @GenericField10,"
            PropertyCount = PropertyCount + 1
        Else
            If GenericFieldSettings(0).GenericField10_FieldType = "3" And MyPassword.GenerateGenFieldPassword = True Then
                SqlCmdText = SqlCmdText & " GenericField10 = @GenericField10,"
                PropertyCount = PropertyCount + 1
            End If
        End If


        ' AccountTypeID, Notes and URL follow the same rule: they are written only when not
        ' Nothing.
        If Not IsNothing(MyPassword.AccountTypeID) Then
            SqlCmdText = SqlCmdText & " AccountTypeID = @AccountTypeID,"
            PropertyCount = PropertyCount + 1
        End If

        If Not IsNothing(MyPassword.Notes) Then
            SqlCmdText = SqlCmdText & " Notes = @Notes,"
            PropertyCount = PropertyCount + 1
        End If

        If Not IsNothing(MyPassword.URL) Then
            SqlCmdText = SqlCmdText & " URL = @URL,"
            PropertyCount = PropertyCount + 1
        End If

        ' A supplied password wins over GeneratePassword. When both are given, the parameter pass
        ' binds the supplied value, and no generated password is made for this column.
        If Not IsNothing(MyPassword.Password) Then
            SqlCmdText = SqlCmdText & " Password = @Password,"
            PropertyCount = PropertyCount + 1
            PasswordSupplied = True
        Else
            If MyPassword.GeneratePassword = True Then
                SqlCmdText = SqlCmdText & " Password = @Password,"
                PropertyCount = PropertyCount + 1
                PasswordSupplied = True
            End If
        End If

        ' An explicit ExpiryDate is always written. Otherwise the date is reset only when all four
        ' conditions below hold.
        If Not IsNothing(MyPassword.ExpiryDate) Then
            SqlCmdText = SqlCmdText & " ExpiryDate = @ExpiryDate,"
            PropertyCount = PropertyCount + 1
        Else
            ' The reset needs a non-zero ResetExpiryDate on the list, a password column being
            ' written, a stored expiry date that is not Nothing, and either generation or a
            ' supplied password that differs from the stored one. Re-sending the stored password
            ' unchanged therefore leaves the expiry date alone.
            If PasswordListFromDB(0).ResetExpiryDate <> 0 And PasswordSupplied = True And PasswordFromDB(0).ExpiryDate <> Nothing And (MyPassword.GeneratePassword = True Or PasswordFromDB(0).Password <> MyPassword.Password) Then
                SqlCmdText = SqlCmdText & " ExpiryDate = @ExpiryDate,"
                PropertyCount = PropertyCount + 1
            End If
        End If


        ' AllowExport is the last optional column, and the same Nothing rule applies to it.
        If Not IsNothing(MyPassword.AllowExport) Then
            SqlCmdText = SqlCmdText & " AllowExport = @AllowExport,"
            PropertyCount = PropertyCount + 1
        End If

        ' This removes the trailing comma and any spaces. For example, "UPDATE [Passwords] SET
        ' Title = @Title, URL = @URL," becomes "UPDATE [Passwords] SET  Title = @Title, URL =
        ' @URL" before the WHERE is appended.
        SqlCmdText = SqlCmdText.TrimEnd(","c, " "c)
        SqlCmdText = SqlCmdText & " WHERE (PasswordID = @PasswordID)"

        ' The command text is now fixed. Every parameter added below must match a fragment added
        ' above, and the conditions mirror the first pass branch for branch.
        Dim MySqlCommand As New SqlCommand(SqlCmdText, MySqlConnection)

        ' Plain text properties are bound as given, without encryption.
        If Not IsNothing(MyPassword.Title) Then
            MySqlCommand.Parameters.AddWithValue("@Title", MyPassword.Title)
        End If

        If Not IsNothing(MyPassword.UserName) Then
            MySqlCommand.Parameters.AddWithValue("@UserName", MyPassword.UserName)
        End If

        If Not IsNothing(MyPassword.Description) Then
            MySqlCommand.Parameters.AddWithValue("@Description", MyPassword.Description)
        End If


        ' Type "3" generic fields are always stored encrypted, whatever their EncryptedField flag
        ' says. When generation is requested, a supplied value for the field is ignored and the
        ' generated one is written instead.
        If GenericFieldSettings(0).GenericField1_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                ' An empty per-field generator ID falls back to the list's default generator.
                ' Otherwise the field's own generator is used.
                If GenericFieldSettings(0).GenericField1_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField1_PasswordGeneratorID, 1, PasswordListID)
                End If

                ' The plaintext is the PasswordID, the "¿" separator and the value. The encrypted
                ' bytes are stored as a hex string in the generic field column.
                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField1) Then

                ' A supplied value for a type "3" field is encrypted the same way as a generated
                ' one.
                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField1)
                MySqlCommand.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyGenericFieldValue))

            End If


        Else

            ' For other field types, a value is bound only when supplied, and the column's
            ' EncryptedField flag decides between encrypted hex and the value as sent.
            If Not IsNothing(MyPassword.GenericField1) Then

                If GenericFieldSettings(0).GenericField1_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField1)
                    MySqlCommand.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    ' A non-encrypted field is stored exactly as the request sent it.
                    MySqlCommand.Parameters.AddWithValue("@GenericField1", MyPassword.GenericField1)
                End If
            End If

        End If

        ' Field 2 uses the same binding rules as field 1. The branches must keep matching the
        ' first-pass conditions for this field.
        If GenericFieldSettings(0).GenericField2_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField2_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField2_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField2) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField2)
                MySqlCommand.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField2) Then

                If GenericFieldSettings(0).GenericField2_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField2)
                    MySqlCommand.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField2", MyPassword.GenericField2)
                End If
            End If

        End If

        ' Field 3 follows the same pattern as field 1, keyed to its own type, generator and
        ' encryption settings.
        If GenericFieldSettings(0).GenericField3_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField3_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField3_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField3) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField3)
                MySqlCommand.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField3) Then

                If GenericFieldSettings(0).GenericField3_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField3)
                    MySqlCommand.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField3", MyPassword.GenericField3)
                End If
            End If

        End If

        ' Field 4 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField4_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField4_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField4_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField4) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField4)
                MySqlCommand.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField4) Then

                If GenericFieldSettings(0).GenericField4_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField4)
                    MySqlCommand.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField4", MyPassword.GenericField4)
                End If

            End If

        End If

        ' Field 5 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField5_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField5_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField5_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField5) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField5)
                MySqlCommand.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField5) Then

                If GenericFieldSettings(0).GenericField5_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField5)
                    MySqlCommand.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField5", MyPassword.GenericField5)
                End If

            End If

        End If

        ' Field 6 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField6_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField6_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField6_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField6) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField6)
                MySqlCommand.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField6) Then

                If GenericFieldSettings(0).GenericField6_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField6)
                    MySqlCommand.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField6", MyPassword.GenericField6)
                End If

            End If

        End If

        ' Field 7 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField7_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField7_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField7_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField7) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField7)
                MySqlCommand.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField7) Then

                If GenericFieldSettings(0).GenericField7_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField7)
                    MySqlCommand.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField7", MyPassword.GenericField7)
                End If

            End If

        End If

        ' Field 8 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField8_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField8_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField8_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField8) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField8)
                MySqlCommand.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField8) Then

                If GenericFieldSettings(0).GenericField8_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField8)
                    MySqlCommand.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField8", MyPassword.GenericField8)
                End If

            End If

        End If

        ' Field 9 follows the same pattern as field 1.
        If GenericFieldSettings(0).GenericField9_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField9_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField9_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField9) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField9)
                MySqlCommand.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField9) Then

                If GenericFieldSettings(0).GenericField9_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField9)
                    MySqlCommand.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField9", MyPassword.GenericField9)
                End If

            End If

        End If

        ' Field 10 is the last generic field. With generation on, it gets its own fresh generated
        ' value, separate from those for fields 1 to 9.
        If GenericFieldSettings(0).GenericField10_FieldType = "3" Then

            If MyPassword.GenerateGenFieldPassword = True Then

                If GenericFieldSettings(0).GenericField10_PasswordGeneratorID = "" Then
                    GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)
                Else
                    GeneratedPassword2 = GetRandomPassword(GenericFieldSettings(0).GenericField10_PasswordGeneratorID, 1, PasswordListID)
                End If

                Dim MyPasswordEncryptedAsBytes As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password)
                MySqlCommand.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyPasswordEncryptedAsBytes))

            ElseIf Not IsNothing(MyPassword.GenericField10) Then

                Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField10)
                MySqlCommand.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyGenericFieldValue))

            End If

        Else

            If Not IsNothing(MyPassword.GenericField10) Then

                If GenericFieldSettings(0).GenericField10_EncryptedField = True Then

                    Dim MyGenericFieldValue As Byte() = Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.GenericField10)
                    MySqlCommand.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyGenericFieldValue))

                Else
                    MySqlCommand.Parameters.AddWithValue("@GenericField10", MyPassword.GenericField10)
                End If

            End If

        End If

        ' These bindings mirror the AccountTypeID, Notes and URL clauses in the first pass.
        If Not IsNothing(MyPassword.AccountTypeID) Then
            MySqlCommand.Parameters.AddWithValue("@AccountTypeID", MyPassword.AccountTypeID)
        End If

        If Not IsNothing(MyPassword.Notes) Then
            MySqlCommand.Parameters.AddWithValue("@Notes", MyPassword.Notes)
        End If

        If Not IsNothing(MyPassword.URL) Then
            MySqlCommand.Parameters.AddWithValue("@URL", MyPassword.URL)
        End If

        ' Only a supplied password goes through the bad-password, strength and reuse checks. A
        ' generated password in the Else branch is bound without them.
        If Not IsNothing(MyPassword.Password) Then
            ' All three flags start true, so a check that is switched off on the list counts as
            ' passed.
            Dim ComplianceCheck As Boolean = True
            Dim BadPasswordCheck As Boolean = True
            Dim CheckReusePolicy As Boolean = True

            ' The bad-password lookup runs only when the list enables it and the system-wide
            ' BadPasswordStrengthIndicator is not 5.
            If PasswordListFromDB(0).PreventBadPasswordUse = True AndAlso SystemSettings.BadPasswordStrengthIndicator <> 5 Then
                BadPasswordCheck = QueryBadPassword(MyPassword.Password)
            End If

            '** Validate the password against any password strength policies on the Password List **'
            Dim PasswordPolicyFromDB As List(Of PasswordStrengthPolicy) = QueryPasswordStrengthPolicy(PasswordListFromDB(0).PasswordStrengthPolicyID)

            ' Element 0 of the policy list is read, so the list's PasswordStrengthPolicyID must
            ' resolve to a row. Strength is tested only when ComplianceMandatory is set.
            If PasswordPolicyFromDB(0).ComplianceMandatory = True Then

                ' A score below the policy threshold fails. For example, a score of 60 against a
                ' PasswordStrengthCompliance of 70 sets ComplianceCheck to False, while a score of
                ' exactly 70 passes.
                If (Common.GetPasswordStrength(MyPassword.Password, PasswordPolicyFromDB(0).CalculationWeightings, PasswordPolicyFromDB(0).PreferredPasswordLength, PasswordPolicyFromDB(0).MinimumLowerCaseCharacters, PasswordPolicyFromDB(0).MinimumNumericCharacters, PasswordPolicyFromDB(0).MinimumSymbolCharacters, PasswordPolicyFromDB(0).MinimumUpperCaseCharacters, PasswordPolicyFromDB(0).RequiresUpperAndLowerCase) < PasswordPolicyFromDB(0).PasswordStrengthCompliance) Then
                    ComplianceCheck = False
                Else
                    ComplianceCheck = True
                End If
            End If

            ' PreventPasswordReuse is passed to OldPasswordMatch as its first argument, together
            ' with the record ID and the new password. Any non-zero result marks the password as
            ' reused.
            If PasswordListFromDB(0).PreventPasswordReuse <> 0 Then
                If OldPasswordMatch(PasswordListFromDB(0).PreventPasswordReuse, MyPassword.PasswordID, MyPassword.Password) <> 0 Then
                    CheckReusePolicy = False
                Else
                    CheckReusePolicy = True
                End If
            End If

            ' The failures are reported in a fixed order: bad password, then strength, then reuse.
            ' Each is a 403 Forbidden message that includes the submitted password and the
            ' PasswordID.
            If BadPasswordCheck = False Then
                ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("The Password '" & MyPassword.Password & "' for PasswordID {0} is deemed to be a 'Bad Password' and cannot be updated.", MyPassword.PasswordID), True)
            End If

            If ComplianceCheck = False Then
                ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("The Password '" & MyPassword.Password & "' for PasswordID {0} did not meet the minimum Password Strength Policy settings and cannot be updated.", MyPassword.PasswordID), True)
            End If

            If CheckReusePolicy = False Then
                ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("The Password '" & MyPassword.Password & "' for PasswordID {0} has been previously used, preventing the record from being updated.", MyPassword.PasswordID), True)
            End If

            ' Unlike the generic fields, the password is bound as the raw encrypted byte array,
            ' not as a hex string.
            MySqlCommand.Parameters.AddWithValue("@Password", Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & MyPassword.Password))

        Else
            If MyPassword.GeneratePassword = True Then

                ' The main password always uses the list's default generator and never a per-field
                ' one.
                GeneratedPassword2 = GetRandomPassword(PasswordListFromDB(0).PasswordGeneratorID, 1, PasswordListID)

                MySqlCommand.Parameters.AddWithValue("@Password", Crypto.AES_Encrypt(MyPassword.PasswordID & "¿" & GeneratedPassword2(0).Password))
                ' The generated value is written back into the request object. The read-back, the
                ' access check and the history row below then see the new password as if it had
                ' been supplied.
                MyPassword.Password = GeneratedPassword2(0).Password

            End If
        End If

        If Not IsNothing(MyPassword.ExpiryDate) Then
            ' CDate converts the supplied value to a Date before it is bound.
            MySqlCommand.Parameters.AddWithValue("@ExpiryDate", CDate(MyPassword.ExpiryDate))
        Else
            ' This is the same test as in the first pass. With GeneratePassword true, its last
            ' clause holds whether or not MyPassword.Password was just filled in, so both passes
            ' agree.
            If PasswordListFromDB(0).ResetExpiryDate <> 0 And PasswordSupplied = True And PasswordFromDB(0).ExpiryDate <> Nothing And (MyPassword.GeneratePassword = True Or PasswordFromDB(0).Password <> MyPassword.Password) Then
                ' The new expiry is today's date at midnight plus ResetExpiryDate days. For
                ' example, with ResetExpiryDate = 90, a change made at any time today expires at
                ' the start of the day 90 days from today.
                MySqlCommand.Parameters.AddWithValue("@ExpiryDate", GetCurrentDateTime.Date.AddDays(PasswordListFromDB(0).ResetExpiryDate))
            End If
        End If

        If Not IsNothing(MyPassword.AllowExport) Then
            MySqlCommand.Parameters.AddWithValue("@AllowExport", MyPassword.AllowExport)
        End If

        ' The WHERE parameter is always bound, even when no SET clause was added.
        MySqlCommand.Parameters.AddWithValue("@PasswordID", MyPassword.PasswordID)

        ' With no SET clauses the statement would have nothing to set, so it is executed only when
        ' at least one column was added.
        If PropertyCount > 0 Then
            ' The Using block opens the connection for this single statement and disposes of it
            ' afterwards.
            Using MySqlConnection
                MySqlConnection.Open()
                MySqlCommand.ExecuteNonQuery()
            End Using
        End If


        If PropertyCount > 0 Then
            ' The last-updated field is refreshed only when the password column itself was
            ' written, not for edits to other fields alone.
            If PasswordSupplied = True Then
                UpdatePasswordLastUpdatedField(MyPassword.PasswordID)
            End If
        End If

        Dim NewPasswordDetails As New List(Of Password)
        ' The record is read back after the write, so the returned data, the audit text and the
        ' history row reflect the stored result. ExcludePassword and HashType control how the
        ' password appears in this read-back.
        NewPasswordDetails = QueryPasswordForPasswordUpdate(MyPassword.PasswordID, ExcludePassword, HashType)

        ' Because a generated password was copied into MyPassword.Password above, a generated
        ' password reaches the Else branch just as a supplied one does. Access is removed there
        ' when QueryAccessExpiresOnPasswordChange reports true for the record.
        If PropertyCount > 0 Then
            If IsNothing(MyPassword.Password) Then

                If MyPassword.GeneratePassword = True Then
                    If QueryAccessExpiresOnPasswordChange(MyPassword.PasswordID) = True Then
                        ' The three trailing empty strings are passed unchanged to
                        ' RemovePasswordAccess.
                        RemovePasswordAccess(MyPassword.PasswordID, NewPasswordDetails(0).Title, PasswordListID, PasswordListFromDB(0).PasswordList, "", "", "")
                    End If
                End If

            Else

                If QueryAccessExpiresOnPasswordChange(MyPassword.PasswordID) = True Then
                    RemovePasswordAccess(MyPassword.PasswordID, NewPasswordDetails(0).Title, PasswordListID, PasswordListFromDB(0).PasswordList, "", "", "")
                End If

            End If
        End If


        ' The audit text always starts with the title and list name read back after the update.
        ' UserName and Description are appended only when the request sent non-empty values.
        Dim AuditDescription As String = ""
        Dim ExtendedAuditDescription As String = ""

        ' For example, a Title of "Web" on list "Servers" with UserName "admin" and reason
        ' "rotation" gives "The Web API (WebAPI) updated the Password 'Web' (Servers). (Title =
        ' Web, UserName = admin). Reason = rotation."
        AuditDescription = "The Web API (WebAPI) updated the Password '" & NewPasswordDetails(0).Title & "' (" & PasswordListFromDB(0).PasswordList & "). "

        ExtendedAuditDescription = "(Title = " & NewPasswordDetails(0).Title

        ' In VB, a Nothing string compares equal to "", so an omitted UserName is skipped the same
        ' way as an empty one. The value shown comes from the read-back, not from the request.
        If MyPassword.UserName <> "" Then
            ExtendedAuditDescription = ExtendedAuditDescription & ", UserName = " & NewPasswordDetails(0).UserName
        End If

        If MyPassword.Description <> "" Then
            ExtendedAuditDescription = ExtendedAuditDescription & ", Description = " & NewPasswordDetails(0).Description
        End If

        AuditDescription = AuditDescription & ExtendedAuditDescription & ")."

        ' The reason is appended only when one is given, after the closing parenthesis and period.
        If MyReason <> "" Then
            AuditDescription = AuditDescription & " Reason = " & MyReason & "."
        End If

        ' The audit entry is written even when PropertyCount is zero and nothing was changed.
        AddAuditing("Password Updated", AuditDescription, PasswordListID, MyPassword.PasswordID, 2, "", "WebAPI", "Web API", "Account")

        ' Subscribers are notified only when an UPDATE actually ran, using the ID and title from
        ' the read-back.
        If PropertyCount > 0 Then
            NotifySubscribers("Password Updated", PasswordListID, PasswordListFromDB(0).PasswordList, NewPasswordDetails(0).PasswordID, NewPasswordDetails(0).Title, "Passwordstate", "Web API")
        End If

        If PropertyCount > 0 Then
            ' The password passed to history is prefixed with the PasswordID and "¿", the same
            ' shape used as encryption input above. It is the written value, or the stored one
            ' when the password was not changed, whatever ExcludePassword and HashType say.
            Dim HistoryPassword As String = If(IsNothing(MyPassword.Password), PasswordFromDB(0).Password, MyPassword.Password)
            ' The arguments are positional, with the field values taken from the read-back record
            ' and the list name and three source labels at the end. Any change to
            ' AddPasswordHistory's signature must keep this order.
            AddPasswordHistory(PasswordListID, NewPasswordDetails(0).Title, NewPasswordDetails(0).UserName, NewPasswordDetails(0).Description, NewPasswordDetails(0).GenericField1, NewPasswordDetails(0).GenericField2, NewPasswordDetails(0).GenericField3, NewPasswordDetails(0).GenericField4, NewPasswordDetails(0).GenericField5, NewPasswordDetails(0).GenericField6, NewPasswordDetails(0).GenericField7, NewPasswordDetails(0).GenericField8, NewPasswordDetails(0).GenericField9, NewPasswordDetails(0).GenericField10, NewPasswordDetails(0).AccountTypeID, NewPasswordDetails(0).Notes, NewPasswordDetails(0).URL, NewPasswordDetails(0).PasswordID & "¿" & HistoryPassword, NewPasswordDetails(0).ExpiryDate, PasswordListFromDB(0).PasswordList, NewPasswordDetails(0).PasswordID, "WebAPI", "Passwordstate", "Web API")
        End If

        ' The caller receives the record as stored after the update, shaped by ExcludePassword and
        ' HashType, or as it already stood when nothing was set.
        Return NewPasswordDetails

    End Function

#End Region

End Class
