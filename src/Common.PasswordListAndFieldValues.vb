' Shared helpers for the Web API that read password lists, passwords and system settings from SQL
' Server, decrypt stored values and check them before returning them. Stored secrets decrypt via
' AES_Decrypt to text joined by '¿', whose first part is a control value (the owning record's ID
' or a fixed marker) that the Extract and Validate helpers compare before handing out the part
' after it. ValidateSystemSettingsAPIKey sets the SystemSettings.SystemWideAPIKeyInUse flag that
' QueryPasswordList then reads to decide whether private lists are hidden, so the order of those
' calls matters. Lookup failures are reported through ShowHttpResponseMessage with an HTTP status,
' and each lookup uses its own connection built from the configured connection string.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Web
Imports System.Web.Http
Imports System.Web.UI.WebControls

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Checks APIKey against each system-wide key row: each stored value is decrypted and passed to
    ''' ValidateAPIKeyConstruct with a fixed control value. Both the return value and
    ''' SystemSettings.SystemWideAPIKeyInUse are overwritten on every row, so the last row read
    ''' decides; with two rows where only the first matches, the result is False. With no rows both
    ''' end up False.
    ''' </summary>
    Public Shared Function ValidateSystemSettingsAPIKey(ByVal APIKey As String) As Boolean

        Dim myValidateAPIKeyBool As Boolean = False
        Dim mySqlQuery As String = ""

        Using mySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            mySqlConnection.Open()

            mySqlQuery = "SELECT APIKey "
            mySqlQuery &= "FROM [SystemSettings] "
            ' Rows whose stored APIKey is blank are skipped, so when no system-wide key has been
            ' saved the query returns nothing and the Else branch sets the flag to False.
            mySqlQuery &= "WHERE APIKey <> ''"
            Dim mySqlCommand As New SqlCommand(mySqlQuery, mySqlConnection)
            Dim myDataReader As SqlDataReader = mySqlCommand.ExecuteReader
            If myDataReader.HasRows Then
                While myDataReader.Read()
                    If ValidateAPIKeyConstruct("APIKey", "GodMode", APIKey, PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myDataReader("APIKey")))) = 1 Then
                        SystemSettings.SystemWideAPIKeyInUse = True
                        myValidateAPIKeyBool = True
                    Else
                        SystemSettings.SystemWideAPIKeyInUse = False
                        myValidateAPIKeyBool = False
                    End If
                End While
            Else
                SystemSettings.SystemWideAPIKeyInUse = False
                myValidateAPIKeyBool = False
            End If
            myDataReader.Dispose()
        End Using

        Return myValidateAPIKeyBool

    End Function

    ''' <summary>
    ''' Finds which password list owns a password. The result stays 0 when the ID has no row, which
    ''' is reported as 404 through ShowHttpResponseMessage; if several rows came back, the last one
    ''' read would win.
    ''' </summary>
    Public Shared Function QueryPasswordListID(ByVal PasswordID As Integer) As Integer

        Dim myPasswordListID As Integer = 0
        Dim mySqlQuery As String = ""

        Using mySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            mySqlConnection.Open()

            mySqlQuery = "SELECT PasswordListID "
            mySqlQuery &= "FROM [Passwords] "
            mySqlQuery &= "WHERE (Passwords.PasswordID = @PasswordID)"
            Dim mySqlCommand As New SqlCommand(mySqlQuery, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@PasswordID", PasswordID)
            Dim myDataReader As SqlDataReader = mySqlCommand.ExecuteReader
            If myDataReader.HasRows Then
                While myDataReader.Read()
                    myPasswordListID = myDataReader("PasswordListID")
                End While
            Else
                ShowHttpResponseMessage(Net.HttpStatusCode.NotFound, String.Format("PasswordID '{0}' Not Found in Database.", PasswordID), True)
            End If
            myDataReader.Dispose()
        End Using

        Return myPasswordListID

    End Function

    ''' <summary>
    ''' Returns 1 only when both parts of the decrypted construct match: the text before the first
    ''' '¿' must equal ControlFieldValue and the text after it must equal APIKey, both compared
    ''' case-sensitively. For example, constructAPIKey "X¿abc" with control "X" and key "abc" gives
    ''' 1, while key "ABC" gives 0. The construct must hold at least one '¿', since element 1 is
    ''' read without a length check; text after a second '¿' is ignored.
    ''' </summary>
    Public Shared Function ValidateAPIKeyConstruct(ByVal ControlFieldName As String, ByVal ControlFieldValue As String, ByVal APIKey As String, constructAPIKey As String) As Integer

        Dim myEncryptedAPIKey As String = ""
        Dim myEncryptedControlFieldValue As String = ""
        Dim myValidateAPIKeyInt As Integer = 0

        Dim myEncryptedFieldValuesArr As String() = constructAPIKey.Split("¿"c)
        myEncryptedControlFieldValue = myEncryptedFieldValuesArr(0)
        myEncryptedAPIKey = myEncryptedFieldValuesArr(1)

        If ControlFieldValue.ToString = myEncryptedControlFieldValue.ToString Then
            myValidateAPIKeyInt = 1
            If APIKey = myEncryptedAPIKey Then
                myValidateAPIKeyInt = 1
            Else
                myValidateAPIKeyInt = 0
            End If
        Else
            myValidateAPIKeyInt = 0
        End If

        Return myValidateAPIKeyInt

    End Function

    ''' <summary>
    ''' Splits an already decrypted value into its control prefix and secret and returns the secret.
    ''' An empty input returns "" without splitting; any other input must contain a '¿' or indexing
    ''' element 1 throws. A prefix that differs from ControlFieldValue is reported as 400 through
    ''' ShowHttpResponseMessage; myPassword already holds the split-off secret at that point.
    ''' </summary>
    Public Shared Function ExtractPasswordValue(ByVal Table As String, ByVal ControlFieldName As String, ByVal ControlFieldValue As String, ByVal PasswordFieldName As String, ByVal PasswordFieldValue As String) As String

        Dim myPassword As String = ""
        Dim myEncryptedControlFieldValue As String = ""

        If Len(PasswordFieldValue.ToString) = 0 Then
            myPassword = ""
        Else
            Dim myEncryptedFieldValuesArr As String() = PasswordFieldValue.Split("¿"c)
            myEncryptedControlFieldValue = myEncryptedFieldValuesArr(0)
            myPassword = myEncryptedFieldValuesArr(1)

            ' Both sides are lowercased, so a prefix "ABC" matches a control value "abc";
            ' ExtractGenericFieldValue, by contrast, compares its prefix exactly.
            If ControlFieldValue.ToString.ToLower <> myEncryptedControlFieldValue.ToString.ToLower Then
                ShowHttpResponseMessage(Net.HttpStatusCode.BadRequest, String.Format("A data integrity issue has occurred when trying decrypt the Password value for PasswordID '{0}'. Please contact Northwind Labs to investigate.", ControlFieldValue), True)
            End If
        End If

        Return myPassword

    End Function

    ''' <summary>
    ''' Returns a password's column value, decrypting it when needed. Blank values come back as
    ''' Nothing rather than "". EncryptedField is compared with the exact text "False", so only that
    ''' spelling returns the raw value; any other text, including "false", takes the decrypt path,
    ''' which converts the value with ToHexBytes, decrypts it and splits on '¿'. For example
    ''' "17¿value" with PasswordID "17" returns "value".
    ''' </summary>
    Public Shared Function ExtractGenericFieldValue(ByVal PasswordID As String, ByVal GenericFieldValue As Object, ByVal GenericFieldName As String, ByVal EncryptedField As String) As String

        Dim myGenericFieldValue As String = ""
        Dim myEncryptedControlFieldValue As String = ""
        Dim myGenericFieldDecryptedValue As String = ""

        If GenericFieldValue.ToString = "" Then
            myGenericFieldValue = Nothing
        ElseIf EncryptedField = "False" Then
            myGenericFieldValue = GenericFieldValue.ToString
        Else
            Dim myDecryptedValueArr As String() = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(PasswordstateAPI.Passwordstate.Crypto.ToHexBytes(GenericFieldValue))).Split("¿"c)
            myEncryptedControlFieldValue = myDecryptedValueArr(0)
            myGenericFieldDecryptedValue = myDecryptedValueArr(1)

            ' The prefix must equal PasswordID exactly; on a mismatch the 400 is reported and
            ' myGenericFieldValue keeps its initial empty string.
            If myEncryptedControlFieldValue = PasswordID Then
                myGenericFieldValue = myGenericFieldDecryptedValue
            Else
                ShowHttpResponseMessage(Net.HttpStatusCode.BadRequest, String.Format("A data integrity issue has occurred when retrieving the value of '{0}' for PasswordID '{1}'. Please contact Northwind Labs to investigate.", GenericFieldName, PasswordID), True)
            End If
        End If

        Return myGenericFieldValue

    End Function

    ''' <summary>
    ''' Decrypts the Password column and returns the third '¿'-separated part of its text; for
    ''' example "5¿5¿abc" yields "abc". The decrypted text must hold at least two separators, or
    ''' indexing element 2 throws. An unknown ID is reported as 404 and leaves the result as "".
    ''' </summary>
    Public Shared Function ExtractPasswordGUID(ByVal id As Integer) As String

        Dim mySqlQuery As String = ""
        Dim myPasswordGUID As String = ""

        Using mySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            mySqlConnection.Open()

            mySqlQuery = "SELECT Password FROM [Passwords] WHERE PasswordID = @PasswordID"
            Dim mySqlCommand As New SqlCommand(mySqlQuery, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@PasswordID", id)
            Dim myDataReader As SqlDataReader = mySqlCommand.ExecuteReader
            If myDataReader.HasRows Then
                While myDataReader.Read()
                    Dim myPasswordValuesArr As String() = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myDataReader("Password"))).Split("¿"c)
                    Dim myEncryptedControlFieldValue As String = myPasswordValuesArr(0)
                    Dim myEncryptedPasswordID As String = myPasswordValuesArr(1)
                    myPasswordGUID = myPasswordValuesArr(2)
                End While
            Else
                ShowHttpResponseMessage(Net.HttpStatusCode.NotFound, String.Format("PasswordID '{0}' Not Found in Database.", id), True)
            End If
            myDataReader.Dispose()
        End Using

        Return myPasswordGUID

    End Function

    ''' <summary>
    ''' Builds the PasswordList objects the API returns for one list ID. When ValidateAPIKey is
    ''' False the system-wide check is skipped, so the private-list filter depends on whatever value
    ''' the flag was left at by an earlier call. For each matching row the list-level key and
    ''' allowed IP ranges are checked, the fields are copied into a new PasswordList, and an audit
    ''' entry is written if AddAudit is True.
    ''' </summary>
    Public Shared Function QueryPasswordList(ByVal id As Integer, ByVal APIKey As String, ByVal AddAudit As Boolean, ByVal ValidateAPIKey As Boolean, ByVal AddingPasswordList As Boolean, ByVal MyReason As String) As IEnumerable(Of PasswordList)

        Dim mySqlQuery As String = ""
        Dim myAuthenticationType As String = ""
        Dim myIsIPAddressValid As Boolean = True
        ' Defaults to "Internal" and is replaced only for rows whose SiteID is not "0"; it is
        ' declared outside the loop, so a later row without a site would keep an earlier row's
        ' location.
        Dim mySiteLocation = "Internal"
        Dim myAPIAllowedIPRanges As String = ""
        Dim myPasswordListList As New List(Of PasswordList)
        Dim myPasswordList As PasswordList

        Using mySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            mySqlConnection.Open()

            ' TotalPasswords is a correlated subquery that counts only the list's non-deleted
            ' passwords. The LEFT OUTER JOINs keep the list even when no generator, policy or site
            ' row matches, in which case GeneratorName, PolicyName and SiteLocation come back
            ' NULL.
            mySqlQuery = "SELECT PasswordLists.*, (SELECT COUNT(PasswordID) FROM [Passwords] PSSWD WHERE (PSSWD.PasswordListID = PasswordLists.PasswordListID) AND (PSSWD.Deleted = 0)) As TotalPasswords, PasswordGenerators.GeneratorName, PasswordStrengthPolicies.PolicyName, SiteLocations.SiteLocation "
            mySqlQuery &= "FROM [PasswordLists] "
            mySqlQuery &= "LEFT OUTER JOIN [PasswordGenerators] ON PasswordGenerators.PasswordGeneratorID = PasswordLists.PasswordGeneratorID "
            mySqlQuery &= "LEFT OUTER JOIN [PasswordStrengthPolicies] ON PasswordStrengthPolicies.PasswordStrengthPolicyID = PasswordLists.PasswordStrengthPolicyID "
            mySqlQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "

            ' Do not return any folders from the Password Lists API
            mySqlQuery &= "WHERE (PasswordLists.PasswordListID = @PasswordListID) AND (PasswordLists.Folder <> 1) "

            ' The private-list filter applies only while ValidateSystemSettingsAPIKey has left
            ' SystemWideAPIKeyInUse True, so that check must run before this query is built.
            If ValidateAPIKey = True Then ValidateSystemSettingsAPIKey(APIKey)
            ' Callers adding a list pass AddingPasswordList = True, which skips the filter.
            If SystemSettings.SystemWideAPIKeyInUse = True AndAlso AddingPasswordList = False Then
                ' Only the literal 0 is appended, so no caller input reaches the SQL text; the
                ' list ID stays a bound parameter.
                mySqlQuery &= "AND (PasswordLists.PrivatePasswordList = " & 0 & ") "
            End If

            Dim mySqlCommand As New SqlCommand(mySqlQuery, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@PasswordListID", id)
            Dim myDataReader As SqlDataReader = mySqlCommand.ExecuteReader
            If myDataReader.HasRows Then
                While myDataReader.Read()

                    If ValidateAPIKey = True Then
                        ' The per-list key check runs inside the loop, after the row was found, so
                        ' an unknown ID is reported as 404 before any key failure could be. A
                        ' return of 0 from Common.ValidateAPIKey is treated as a failed key and
                        ' reported as 401.
                        If Common.ValidateAPIKey(id, APIKey) = 0 Then
                            ShowHttpResponseMessage(Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", id), True)
                        End If
                    End If

                    ' The allowed IP ranges are stored encrypted; when the decrypted text is blank
                    ' the feature is treated as off for this list and the address passes.
                    myAPIAllowedIPRanges = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myDataReader("APIAllowedIPRanges")))

                    ' Only perform a Allowed IP Addresses check if the feature has been configured for this PasswordListID
                    If myAPIAllowedIPRanges <> "" Then

                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(myAPIAllowedIPRanges) = True Then
                            myIsIPAddressValid = True
                        Else
                            myIsIPAddressValid = False
                        End If
                    Else
                        myIsIPAddressValid = True
                    End If

                    If myIsIPAddressValid = False Then
                        ShowHttpResponseMessage(Net.HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    If myDataReader("SiteID") <> "0" Then
                        mySiteLocation = myDataReader("SiteLocation").ToString
                    End If

                    ' Bit and numeric columns are copied through ToString, so the properties
                    ' receive the text form of each value; CodePage is translated through
                    ' GetCodePageName before it is stored.
                    myPasswordList = New PasswordList : myPasswordList.PasswordListID = myDataReader("PasswordListID") : myPasswordList.PasswordList = myDataReader("PasswordList").ToString : myPasswordList.Description = myDataReader("Description").ToString : myPasswordList.ImageFileName = myDataReader("ImageFileName").ToString : myPasswordList.Guide = myDataReader("Guide").ToString : myPasswordList.AllowExport = myDataReader("AllowExport").ToString : myPasswordList.PrivatePasswordList = myDataReader("PrivatePasswordList").ToString : myPasswordList.TimeBasedAccessRequired = myDataReader("TimeBasedAccessRequired").ToString
                    myPasswordList.NoApprovers = myDataReader("NoApprovers").ToString
                    myPasswordList.DisableNotifications = myDataReader("DisableNotifications").ToString
                    myPasswordList.PasswordStrengthPolicyID = myDataReader("PasswordStrengthPolicyID").ToString
                    myPasswordList.PasswordGeneratorID = myDataReader("PasswordGeneratorID").ToString : myPasswordList.CodePage = GetCodePageName(myDataReader("CodePage").ToString) : myPasswordList.PreventPasswordReuse = myDataReader("PreventPasswordReuse").ToString

                    ' Maps the stored authentication code 0 to 11 to a display label; for example
                    ' a stored 1 yields "Use Separate Password" and 0 yields "None Required". A
                    ' code outside that range matches no Case and leaves myAuthenticationType at
                    ' its earlier value, which is "" on the first row.
                    Select Case myDataReader("AuthenticationType").ToString
                        Case 0
                            myAuthenticationType = "None Required"
                        Case 1
                            myAuthenticationType = "Use Separate Password"
                        Case 2
                            myAuthenticationType = "Use Active Directory Authentication"
                        Case 3
                            myAuthenticationType = "Use ScramblePad Authentication"
                        Case 4
                            myAuthenticationType = "Use Forms Based Authentication"
                        Case 5
                            myAuthenticationType = "Use Google Authenticator"
                        Case 6
                            myAuthenticationType = "Use RSA SecurID Authentication"
                        Case 7
                            myAuthenticationType = "Use Email Temporary Pin Code"
                        Case 8
                            myAuthenticationType = "Use AuthAnvil Authentication"
                        Case 9
                            myAuthenticationType = "Use Duo Security"
                        Case 10
                            myAuthenticationType = "Use One-Time Password"
                        Case 11
                            myAuthenticationType = "Use RADIUS Authentication"
                    End Select
                    myPasswordList.AuthenticationType = myAuthenticationType : myPasswordList.AuthenticationPerSession = myDataReader("AuthenticationPerSession").ToString : myPasswordList.PreventExpiryDateModification = myDataReader("PreventExpiryDateModification").ToString : myPasswordList.SetExpiryDate = myDataReader("SetExpiryDate").ToString : myPasswordList.ResetExpiryDate = myDataReader("ResetExpiryDate").ToString : myPasswordList.PreventDragDrop = myDataReader("PreventDragDrop").ToString : myPasswordList.PasswordResetEnabled = myDataReader("PasswordResetEnabled").ToString
                    myPasswordList.ForcePasswordGenerator = myDataReader("ForcePasswordGenerator").ToString : myPasswordList.HidePasswords = myDataReader("HidePasswords").ToString : myPasswordList.ShowGuide = myDataReader("ShowGuide").ToString : myPasswordList.PreventBadPasswordUse = myDataReader("PreventBadPasswordUse").ToString : myPasswordList.ProvideAccessReason = myDataReader("ProvideAccessReason").ToString : myPasswordList.TreePath = myDataReader("TreePath").ToString : myPasswordList.TotalPasswords = myDataReader("TotalPasswords").ToString

                    ' A list with no generator gets a NULL GeneratorName from the outer join,
                    ' whose ToString is "", so the fallback text about each user's own generator
                    ' options is returned instead.
                    If myDataReader("GeneratorName").ToString = "" Then
                        myPasswordList.GeneratorName = "Using user's personal Password Generator Options"
                    Else
                        myPasswordList.GeneratorName = myDataReader("GeneratorName").ToString
                    End If

                    myPasswordList.PolicyName = myDataReader("PolicyName").ToString
                    myPasswordList.EnablePasswordResetSchedule = myDataReader("EnablePasswordResetSchedule") : myPasswordList.PasswordResetSchedule = myDataReader("PasswordResetSchedule").ToString : myPasswordList.AddDaysToExpiryDate = myDataReader("AddDaysToExpiryDate")

                    ' SiteID is kept as text alongside SiteLocation, which holds either the joined
                    ' site name or the "Internal" default chosen above.
                    myPasswordList.SiteID = myDataReader("SiteID").ToString
                    myPasswordList.SiteLocation = mySiteLocation

                    myPasswordList.OneTimePasswords = myDataReader("OneTimePasswords")

                    myPasswordListList.Add(myPasswordList)

                    ' The audit note names the list and appends the caller's reason only when one
                    ' is given; a reason of "maintenance" ends the note with " Reason =
                    ' maintenance.".
                    If AddAudit = True Then
                        Dim myNotes As String = "The Password List record '" & myDataReader("PasswordList").ToString & "' was retrieved via the API."
                        If MyReason <> "" Then
                            myNotes &= " Reason = " & MyReason & "."
                        End If
                        AddAuditing("Password List Retrieved", myNotes, id, 0, 2, "", "WebAPI", "Web API", "Account")
                    End If

                End While
            Else
                ' No row means the ID is unknown, is a folder, or is a private list hidden by the
                ' filter above; all three give the same 404 message.
                ShowHttpResponseMessage(Net.HttpStatusCode.NotFound, String.Format("PasswordListID '{0}' Not Found in the Database.", id), True)
            End If
            myDataReader.Dispose()
        End Using

        Return myPasswordListList

    End Function

    ''' <summary>
    ''' Returns a list's SiteID as text, defaulting to "0" when the ID has no row, which is also
    ''' reported as 404. Unlike QueryPasswordList, this lookup does not exclude folders or private
    ''' lists.
    ''' </summary>
    Public Shared Function GetPasswordListSiteID(ByVal PasswordListID As Integer) As String

        Dim mySqlQuery As String = ""
        Dim mySiteID = "0"

        Using mySqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            mySqlConnection.Open()

            mySqlQuery = "SELECT SiteID "
            mySqlQuery &= "FROM [PasswordLists] "
            mySqlQuery &= "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim mySqlCommand As New SqlCommand(mySqlQuery, mySqlConnection)
            mySqlCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim myDataReader As SqlDataReader = mySqlCommand.ExecuteReader
            If myDataReader.HasRows Then
                While myDataReader.Read()
                    mySiteID = myDataReader("SiteID").ToString
                End While
            Else
                ShowHttpResponseMessage(Net.HttpStatusCode.NotFound, String.Format("PasswordListID '{0}' Not Found in the Database.", PasswordListID), True)
            End If
            myDataReader.Dispose()
        End Using

        Return mySiteID

    End Function

    ''' <summary>
    ''' Returns one list's settings as a DataTable, with the three encrypted columns
    ''' AuthenticationPassword, APIKey and AuthorisedAPICalls decrypted and stripped of their
    ''' control prefix. This overload applies no folder, private-list, API key or IP check of its
    ''' own. The SqlDataSource select yields a DataView that is copied row by row into a table whose
    ''' schema is built by hand.
    ''' </summary>
    Public Shared Function QueryPasswordList(ByVal PasswordListID As Integer) As System.Data.DataTable

        Dim mySqlQuery As String = ""
        ' Empty select arguments, so no paging, sorting or row count is requested from the data
        ' source.
        Dim myGetDataView As New System.Web.UI.DataSourceSelectArguments(Nothing)
        Dim myReturnDataView As System.Data.DataView = Nothing
        Dim SQLDataSource As New System.Web.UI.WebControls.SqlDataSource()
        SQLDataSource.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString

        Dim ReturnDataTable As New DataTable

        ' Every selected column is also listed in GROUP BY, so the grouping and DISTINCT only
        ' merge rows that are identical in all of these columns.
        mySqlQuery = "SELECT DISTINCT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.TimeBasedAccessRequired, PasswordLists.Folder, PasswordLists.PrivatePasswordList, PasswordLists.PasswordStrengthPolicyID, "
        mySqlQuery &= "PasswordLists.PasswordGeneratorID, PasswordLists.CodePage, PasswordLists.PreventPasswordReuse, PasswordLists.AuthenticationType, PasswordLists.AuthenticationPassword, PasswordLists.AuthenticationPerSession, PasswordLists.PreventExpiryDateModification, PasswordLists.ResetExpiryDate, PasswordLists.PreventDragDrop, PasswordLists.PreventBadPasswordUse, PasswordLists.ProvideAccessReason, "
        mySqlQuery &= "PasswordLists.ManualFolderPermissions, PasswordLists.SetExpiryDate, PasswordLists.ShowActiveDirectoryActions, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordResetEnabled, PasswordLists.ForcePasswordGenerator, "
        mySqlQuery &= "PasswordLists.HidePasswords, PasswordLists.ShowGuide, PasswordLists.APIKey, PasswordLists.AuthorisedAPICalls, PasswordLists.OneTimePasswords, PasswordLists.NoApprovers, PasswordLists.DisableNotifications "
        mySqlQuery &= "FROM [PasswordLists] "
        mySqlQuery &= "WHERE (PasswordLists.PasswordListID = @PasswordListID) "
        mySqlQuery &= "GROUP BY PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.TimeBasedAccessRequired, PasswordLists.Folder, PasswordLists.PrivatePasswordList, PasswordLists.PasswordStrengthPolicyID, PasswordLists.PasswordGeneratorID, "
        mySqlQuery &= "PasswordLists.CodePage, PasswordLists.PreventPasswordReuse, PasswordLists.AuthenticationType, PasswordLists.AuthenticationPassword, PasswordLists.AuthenticationPerSession, PasswordLists.PreventExpiryDateModification, PasswordLists.ResetExpiryDate, PasswordLists.PreventDragDrop, PasswordLists.PreventBadPasswordUse, PasswordLists.ProvideAccessReason, PasswordLists.ManualFolderPermissions, "
        mySqlQuery &= "PasswordLists.SetExpiryDate, PasswordLists.ShowActiveDirectoryActions, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordResetEnabled, PasswordLists.ForcePasswordGenerator, PasswordLists.HidePasswords, "
        mySqlQuery &= "PasswordLists.ShowGuide, PasswordLists.APIKey, PasswordLists.AuthorisedAPICalls, PasswordLists.OneTimePasswords, PasswordLists.NoApprovers, PasswordLists.DisableNotifications"

        SQLDataSource.SelectCommand = mySqlQuery
        ' The ID is bound as a select parameter matching @PasswordListID, so it never enters the
        ' SQL text.
        SQLDataSource.SelectParameters.Add("PasswordListID", PasswordListID)

        ' The cast to DataView holds because SqlDataSource.Select returns a DataView while the
        ' source is in its default DataSet mode.
        myReturnDataView = CType(SQLDataSource.Select(myGetDataView), DataView)

        ' Need to add all the column names to the datatable
        ReturnDataTable = New DataTable
        ' Columns are added in the same order as the values passed to Rows.Add below, which
        ' assigns them by position; adding, removing or reordering a column here without changing
        ' that call shifts every later value into the wrong column and can fail the typed
        ' conversions. Columns given no DataType default to String.
        ReturnDataTable.Columns.Add("PasswordListID").DataType = GetType(Integer)
        ReturnDataTable.Columns.Add("PasswordList")
        ReturnDataTable.Columns.Add("Description")
        ReturnDataTable.Columns.Add("ImageFileName")
        ReturnDataTable.Columns.Add("Guide")
        ReturnDataTable.Columns.Add("AllowExport").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("TimeBasedAccessRequired").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("Folder").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Int16)
        ReturnDataTable.Columns.Add("PasswordGeneratorID").DataType = GetType(Int16)
        ReturnDataTable.Columns.Add("CodePage")
        ReturnDataTable.Columns.Add("PreventPasswordReuse").DataType = GetType(Int16)
        ReturnDataTable.Columns.Add("AuthenticationType").DataType = GetType(Int16)
        ReturnDataTable.Columns.Add("AuthenticationPassword")
        ReturnDataTable.Columns.Add("AuthenticationPerSession").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("PreventExpiryDateModification").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("ResetExpiryDate").DataType = GetType(Int16)
        ReturnDataTable.Columns.Add("PreventDragDrop").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("PreventBadPasswordUse").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("ProvideAccessReason").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("ManualFolderPermissions").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("SetExpiryDate")
        ReturnDataTable.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("PasswordResetSchedule")
        ReturnDataTable.Columns.Add("AddDaysToExpiryDate")
        ReturnDataTable.Columns.Add("PasswordResetEnabled").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("ForcePasswordGenerator").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("HidePasswords").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("ShowGuide").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("APIKey")
        ReturnDataTable.Columns.Add("AuthorisedAPICalls")
        ReturnDataTable.Columns.Add("OneTimePasswords").DataType = GetType(Boolean)
        ReturnDataTable.Columns.Add("NoApprovers")
        ReturnDataTable.Columns.Add("DisableNotifications").DataType = GetType(Boolean)

        ' Each encrypted column is decrypted with AES_Decrypt and passed to ExtractPasswordValue,
        ' which checks its prefix against the row's PasswordListID, ignoring case, and returns the
        ' part after '¿'; text that decrypts to empty becomes "".
        For Each row As DataRowView In myReturnDataView
            ReturnDataTable.Rows.Add(
                row("PasswordListID"),
                row("PasswordList"),
                row("Description"),
                row("ImageFileName"),
                row("Guide"),
                row("AllowExport"),
                row("TimeBasedAccessRequired"),
                row("Folder"),
                row("PrivatePasswordList"),
                row("PasswordStrengthPolicyID"),
                row("PasswordGeneratorID"),
                row("CodePage"),
                row("PreventPasswordReuse"),
                row("AuthenticationType"),
                ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "AuthenticationPassword", PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(row("AuthenticationPassword")))),
                row("AuthenticationPerSession"),
                row("PreventExpiryDateModification"),
                row("ResetExpiryDate"),
                row("PreventDragDrop"),
                row("PreventBadPasswordUse"),
                row("ProvideAccessReason"),
                row("ManualFolderPermissions"),
                row("SetExpiryDate"),
                row("ShowActiveDirectoryActions"),
                row("EnablePasswordResetSchedule"),
                row("PasswordResetSchedule"),
                row("AddDaysToExpiryDate"),
                row("PasswordResetEnabled"),
                row("ForcePasswordGenerator"),
                row("HidePasswords"),
                row("ShowGuide"),
                ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "APIKey", PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(row("APIKey")))),
                ExtractPasswordValue("PasswordLists", "PasswordListID", row("PasswordListID"), "AuthorisedAPICalls", PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(CheckNullByte(row("AuthorisedAPICalls")))),
                row("OneTimePasswords"),
                row("NoApprovers"),
                row("DisableNotifications"))
        Next

        ' The rows were copied into ReturnDataTable, so disposing the view and the data source
        ' leaves the returned table usable.
        myReturnDataView.Dispose()
        SQLDataSource.Dispose()

        Return ReturnDataTable

    End Function

End Class
