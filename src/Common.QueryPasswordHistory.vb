' Checks expiry-date filter text against a fixed set of characters, and builds the API's list of
' history records for one password. QueryPasswordHistory first looks up the password's list,
' because the API key check, the key's rights and the column settings are all keyed by list ID. It
' then loads that list's generic field settings and reads every history row for the password,
' newest first. For each row it applies the list's IP ranges and its hash and reason requirements,
' then turns the row's fields, dates and password into a PasswordHistory object. When AddAudit is
' True, one audit entry is written after all rows have been read.
Imports System.CodeDom
Imports System.Net
Imports System.Web.Mvc
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.Net.WebClient
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http.WebHost
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Configuration
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Http.Results

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns True only when every character of the lowercased input is a digit, one of - , &lt;
    ''' &gt; =, or one of the letters e x p i r y d a t. The input is judged character by character,
    ''' so the order of characters and the words they form are never checked.
    ''' </summary>
    Public Shared Function ValidateExpiryDateRangeSQLInClause(ByVal SQLString As String) As Boolean

        ' Starts as True, so an empty string passes because the loop body never runs.
        Dim ValidString As Boolean = True
        ' Lowercasing lets upper-case forms of the allowed letters pass, for example "ExpiryDate"
        ' becomes "expirydate".
        SQLString = SQLString.ToLower()

        For Each ch As Char In SQLString
            ' Example: "expirydate<=30" passes, because each character is in the set. "expirydate
            ' <= 30" fails on the space. Once a character fails, the loop keeps scanning, but the
            ' result stays False.
            If Not (ch = "-" Or ch = "," Or ch = "0" Or ch = "1" Or ch = "2" Or ch = "3" Or ch = "4" Or ch = "5" Or ch = "6" Or ch = "7" Or ch = "8" Or ch = "9" Or ch = "<" Or ch = ">" Or ch = "=" Or ch = "e" Or ch = "x" Or ch = "p" Or ch = "i" Or ch = "r" Or ch = "y" Or ch = "d" Or ch = "a" Or ch = "t" Or ch = "e") Then
                ValidString = False
            End If
        Next

        ' There is no early exit, so the cost grows with the length of the input even after a
        ' failure.
        Return ValidString

    End Function

    ''' <summary>
    ''' Returns one PasswordHistory per history row of PasswordID, newest first. ValidateAPIKey
    ''' decides whether APIKey is checked. ExcludePassword blanks every password. HashType is passed
    ''' to the hash routine, and MyReason is appended to the audit text.
    ''' </summary>
    Public Shared Function QueryPasswordHistory(ByVal PasswordID As Integer, ByVal APIKey As String, ByVal AddAudit As Boolean, ByVal ValidateAPIKey As Boolean, ByVal MyReason As String, ByVal ExcludePassword As Boolean, ByVal HashType As String) As IEnumerable(Of PasswordHistory)

        Dim SqlQuery As String = ""
        Dim ValidIPAddress As Boolean = True
        Dim PasswordListAllowedIPRanges As String = ""
        Dim PasswordListName As String = ""
        Dim strAuditDescription As String = ""
        Dim strPasswordName As String = ""
        Dim myPasswordHistory As List(Of PasswordHistory) = New List(Of PasswordHistory)()
        ' The list ID comes from the password record, so the key check, the key's rights and the
        ' column settings below all apply to the list that owns this password.
        Dim PasswordListID As Integer = QueryPasswordListID(PasswordID)

        If ValidateAPIKey = True Then

            ' A key that is Nothing is rejected before any lookup. Otherwise, a result of 0 from
            ' Common.ValidateAPIKey counts as a failure. The method is called through the class
            ' name because the Boolean parameter ValidateAPIKey hides it inside this method.
            If IsNothing(APIKey) Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, $"An error has occurred trying to validate the API Key for PasswordListID '{PasswordListID}'. Please check the PasswordListID and API Key values have been specified, and are correct.", True)
            ElseIf Common.ValidateAPIKey(PasswordListID, APIKey) = 0 Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, $"An error has occurred trying to validate the API Key for PasswordListID '{PasswordListID}'. Please check the PasswordListID and API Key values have been specified, and are correct.", True)
            End If

        End If

        'Check if the API Key Setting role allows getting history for Password Records in this Password List
        Dim APIKeyRights As String() = QueryAPIKeySettings(PasswordListID).Split(":")
        ' The settings string is split on colons into at least six parts, and each part is
        ' converted implicitly from String to Boolean. Fewer than six parts raises
        ' IndexOutOfRangeException, and text that is neither a boolean word nor a number raises
        ' InvalidCastException. Below, only the history, password reset and exclusion flags are
        ' used.
        Dim APIKeyAllowView As Boolean = APIKeyRights(0)
        Dim APIKeyAllowModify As Boolean = APIKeyRights(1)
        Dim APIKeyAllowExport As Boolean = APIKeyRights(2)
        Dim APIKeyAllowHistory As Boolean = APIKeyRights(3)
        Dim APIKeyAllowPassReset As Boolean = APIKeyRights(4)
        Dim APIKeyExcludePasswordIfExpiredPassRsetDisabled As Boolean = APIKeyRights(5)

        ' Even a valid key is refused history when the fourth flag of its settings is False.
        If APIKeyAllowHistory = False Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, $"The API Key Settings for the Password List with ID '{PasswordListID}' prevents retrieving history records for this Password List.", True)
        End If

        'Setup our generic field specific arrays for Date formatting
        Dim arrGenericField1_Settings As String() = {"", "", "", "", "", "", "", ""}
        ' The defaults hold eight empty strings, so indexes 3 and 7 exist when the list has no
        ' settings row. With these defaults no field matches type "6" or "3", and values pass
        ' through unchanged.
        Dim arrGenericField2_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField3_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField4_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField5_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField6_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField7_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField8_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField9_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim arrGenericField10_Settings As String() = {"", "", "", "", "", "", "", ""}

        'Load the Password List Column Settings records for the Generic Field types and date display formats
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' The settings are read on their own connection, and that connection is closed before
            ' the history query starts.
            conn.Open()
            SqlQuery = "SELECT * "
            SqlQuery = SqlQuery & "FROM [PasswordListColumnSettings] "
            SqlQuery = SqlQuery & "WHERE (PasswordListID = @PasswordListID)"

            Dim command As New SqlCommand(SqlQuery, conn)
            ' The list ID is passed as a parameter rather than concatenated into the SQL text.
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim dr As SqlDataReader = command.ExecuteReader()

            If dr.HasRows Then

                ' If several settings rows matched, the last row read wins. Each column is split
                ' on semicolons through late binding, so it must hold text. A string with fewer
                ' than eight parts makes the index 7 lookups below throw.
                While dr.Read()
                    arrGenericField1_Settings = dr("GenericField1_Settings").Split(New [Char]() {";"c}) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                    arrGenericField2_Settings = dr("GenericField2_Settings").Split(New [Char]() {";"c})
                    arrGenericField3_Settings = dr("GenericField3_Settings").Split(New [Char]() {";"c})
                    arrGenericField4_Settings = dr("GenericField4_Settings").Split(New [Char]() {";"c})
                    arrGenericField5_Settings = dr("GenericField5_Settings").Split(New [Char]() {";"c})
                    arrGenericField6_Settings = dr("GenericField6_Settings").Split(New [Char]() {";"c})
                    arrGenericField7_Settings = dr("GenericField7_Settings").Split(New [Char]() {";"c})
                    arrGenericField8_Settings = dr("GenericField8_Settings").Split(New [Char]() {";"c})
                    arrGenericField9_Settings = dr("GenericField9_Settings").Split(New [Char]() {";"c})
                    arrGenericField10_Settings = dr("GenericField10_Settings").Split(New [Char]() {";"c})
                End While

            End If

            ' The reader is disposed before the Using block closes the connection.
            dr.Dispose()
        End Using

        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            ' The LEFT OUTER JOIN keeps history rows whose password has no account type. For those
            ' rows AccountType comes back null, and ToString turns it into an empty string further
            ' down.
            SqlQuery = "SELECT PasswordHistory.*, PasswordLists.APIAllowedIPRanges, AccountTypes.AccountType, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired "
            SqlQuery = SqlQuery & "FROM [PasswordHistory] "
            SqlQuery = SqlQuery & "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordHistory.PasswordID "
            SqlQuery = SqlQuery & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SqlQuery = SqlQuery & "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            SqlQuery = SqlQuery & "WHERE (PasswordHistory.PasswordID = @PasswordID) "
            ' Sorting by descending history ID puts the newest entry first. The last row read,
            ' which is the oldest, is the one whose title and list name reach the audit text.
            SqlQuery = SqlQuery & "ORDER BY PasswordHistory.PasswordHistoryID DESC"

            Dim command As New SqlCommand(SqlQuery, conn)
            ' All rows share this PasswordID, so the list-level columns joined in are the same on
            ' every row.
            command.Parameters.AddWithValue("@PasswordID", PasswordID)
            Dim dr As SqlDataReader = command.ExecuteReader()

            If dr.HasRows Then

                While dr.Read()

                    ' The allowed ranges are stored encrypted, so they are decrypted before the IP
                    ' check. This is done again for every row, even though the value is the same
                    ' each time.
                    PasswordListAllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr("APIAllowedIPRanges")))

                    ' An empty range list means the caller's address is not restricted. Any other
                    ' value must contain the caller's IP for the row to proceed.
                    If Not PasswordListAllowedIPRanges = "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(PasswordListAllowedIPRanges) Then
                            ValidIPAddress = True
                        Else
                            ValidIPAddress = False
                        End If
                    Else
                        ValidIPAddress = True
                    End If

                    If ValidIPAddress = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, $"IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
                    End If

                    ' The list's bit column is compared through its text form, "True". An empty
                    ' HashType is rejected only when the list requires a hash.
                    If dr("APIHashRequired").ToString = "True" And HashType = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, $"PasswordListID '{dr("PasswordListID").ToString}' is configured so the HashType paramater is mandatory, but it has not been specified.", True)
                    End If

                    ' A reason is required only when the list's flag is set. An empty MyReason
                    ' fails that check.
                    If dr("APIReasonRequired").ToString = "True" And MyReason = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, $"PasswordListID '{dr("PasswordListID").ToString}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", True)
                    End If

                    ' The display culture comes from the system settings, so dates are shaped by
                    ' that culture rather than by the request.
                    Dim iCulture As CultureInfo = New CultureInfo(SystemSettings.CultureInfo)

                    Dim p As New PasswordHistory()

                    p.PasswordHistoryID = CInt(dr("PasswordHistoryID"))
                    p.Title = dr("Title").ToString()
                    ' This is overwritten on every row, so after the loop it holds the title of
                    ' the oldest history entry.
                    strPasswordName = dr("Title").ToString()
                    p.UserName = dr("UserName").ToString()
                    p.Description = dr("Description").ToString()

                    ' Each generic field follows the same pattern. An empty value stays empty.
                    ' Settings type "6" turns the extracted value into a Date and shows it as a
                    ' short date. Any other type keeps the extracted text. Example: type "6" with
                    ' a stored date gives the culture's short date, such as 3/1/2024 under en-US.
                    If Not dr("GenericField1").ToString() = "" Then
                        If arrGenericField1_Settings(3) = "6" Then
                            ' The value returned by ExtractGenericFieldValue is converted to Date
                            ' implicitly, so it must parse as a date. Index 7 of the settings is
                            ' passed along as the display format.
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField1").ToString(), "Generic Field 1", arrGenericField1_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField1 = d.ToString("d", iCulture)
                        Else
                            p.GenericField1 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField1").ToString(), "Generic Field 1", arrGenericField1_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            ' When the key's sixth flag is True, a field whose settings type is
                            ' "3" is blanked after extraction.
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField1_Settings(3) = "3" Then
                                p.GenericField1 = ""
                            End If
                        End If
                    Else
                        p.GenericField1 = ""
                    End If

                    ' Same pattern as Generic Field 1, read with the second settings array.
                    If Not dr("GenericField2").ToString() = "" Then
                        If arrGenericField2_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField2").ToString(), "Generic Field 2", arrGenericField2_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField2 = d.ToString("d", iCulture)
                        Else
                            p.GenericField2 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField2").ToString(), "Generic Field 2", arrGenericField2_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField2_Settings(3) = "3" Then
                                p.GenericField2 = ""
                            End If
                        End If
                    Else
                        p.GenericField2 = ""
                    End If

                    ' Same pattern, read with the third settings array.
                    If Not dr("GenericField3").ToString() = "" Then
                        If arrGenericField3_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField3").ToString(), "Generic Field 3", arrGenericField3_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField3 = d.ToString("d", iCulture)
                        Else
                            p.GenericField3 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField3").ToString(), "Generic Field 3", arrGenericField3_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField3_Settings(3) = "3" Then
                                p.GenericField3 = ""
                            End If
                        End If
                    Else
                        p.GenericField3 = ""
                    End If

                    ' Same pattern, read with the fourth settings array.
                    If Not dr("GenericField4").ToString() = "" Then
                        If arrGenericField4_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField4").ToString(), "Generic Field 4", arrGenericField4_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField4 = d.ToString("d", iCulture)
                        Else
                            p.GenericField4 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField4").ToString(), "Generic Field 4", arrGenericField4_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField4_Settings(3) = "3" Then
                                p.GenericField4 = ""
                            End If
                        End If
                    Else
                        p.GenericField4 = ""
                    End If

                    ' Same pattern, read with the fifth settings array.
                    If Not dr("GenericField5").ToString() = "" Then
                        If arrGenericField5_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField5").ToString(), "Generic Field 5", arrGenericField5_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField5 = d.ToString("d", iCulture)
                        Else
                            p.GenericField5 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField5").ToString(), "Generic Field 5", arrGenericField5_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField5_Settings(3) = "3" Then
                                p.GenericField5 = ""
                            End If
                        End If
                    Else
                        p.GenericField5 = ""
                    End If

                    ' Same pattern, read with the sixth settings array.
                    If Not dr("GenericField6").ToString() = "" Then
                        If arrGenericField6_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField6").ToString(), "Generic Field 6", arrGenericField6_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField6 = d.ToString("d", iCulture)
                        Else
                            p.GenericField6 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField6").ToString(), "Generic Field 6", arrGenericField6_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField6_Settings(3) = "3" Then
                                p.GenericField6 = ""
                            End If
                        End If
                    Else
                        p.GenericField6 = ""
                    End If

                    ' Same pattern, read with the seventh settings array.
                    If Not dr("GenericField7").ToString() = "" Then
                        If arrGenericField7_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField7").ToString(), "Generic Field 7", arrGenericField7_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField7 = d.ToString("d", iCulture)
                        Else
                            p.GenericField7 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField7").ToString(), "Generic Field 7", arrGenericField7_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField7_Settings(3) = "3" Then
                                p.GenericField7 = ""
                            End If
                        End If
                    Else
                        p.GenericField7 = ""
                    End If

                    ' Same pattern, read with the eighth settings array.
                    If Not dr("GenericField8").ToString() = "" Then
                        If arrGenericField8_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField8").ToString(), "Generic Field 8", arrGenericField8_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField8 = d.ToString("d", iCulture)
                        Else
                            p.GenericField8 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField8").ToString(), "Generic Field 8", arrGenericField8_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField8_Settings(3) = "3" Then
                                p.GenericField8 = ""
                            End If
                        End If
                    Else
                        p.GenericField8 = ""
                    End If

                    ' Same pattern, read with the ninth settings array.
                    If Not dr("GenericField9").ToString() = "" Then
                        If arrGenericField9_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField9").ToString(), "Generic Field 9", arrGenericField9_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField9 = d.ToString("d", iCulture)
                        Else
                            p.GenericField9 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField9").ToString(), "Generic Field 9", arrGenericField9_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField9_Settings(3) = "3" Then
                                p.GenericField9 = ""
                            End If
                        End If
                    Else
                        p.GenericField9 = ""
                    End If

                    ' Same pattern, read with the tenth settings array. Each field has its own
                    ' settings, so the date and exclusion decisions can differ per field.
                    If Not dr("GenericField10").ToString() = "" Then
                        If arrGenericField10_Settings(3) = "6" Then
                            Dim d As Date = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField10").ToString(), "Generic Field 10", arrGenericField10_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            p.GenericField10 = d.ToString("d", iCulture)
                        Else
                            p.GenericField10 = Common.ExtractGenericFieldValue(dr("PasswordID"), dr("GenericField10").ToString(), "Generic Field 10", arrGenericField10_Settings(7)) ' Index 3 Field Type. 6 = Date Field, Index 7 = Date Display Format
                            If APIKeyExcludePasswordIfExpiredPassRsetDisabled = True And arrGenericField10_Settings(3) = "3" Then
                                p.GenericField10 = ""
                            End If
                        End If
                    Else
                        p.GenericField10 = ""
                    End If

                    ' A null AccountTypeID becomes an empty string through ToString and is then
                    ' stored as 0. Otherwise the text is converted implicitly to the property's
                    ' type.
                    If dr("AccountTypeID").ToString() = "" Then
                        p.AccountTypeID = 0
                    Else
                        p.AccountTypeID = dr("AccountTypeID").ToString()
                    End If

                    p.Notes = dr("Notes").ToString()
                    p.URL = dr("URL").ToString()

                    'Determine if the Password value can be returned, and compute its hash
                    If APIKeyAllowPassReset = False Then
                        ' The password is filled only when the key's fifth flag is False. It is
                        ' decrypted, passed through ExtractPasswordValue, and then hashed with
                        ' HashType. When the flag is True, the password is left empty.
                        p.Password = Passwordstate.Crypto.ComputeHash(Common.ExtractPasswordValue("Passwords", "PasswordID", dr("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr("Password")))), HashType)
                    Else
                        p.Password = ""
                    End If

                    ' ExcludePassword wins over the step above, so it blanks the password whatever
                    ' the key's flags are.
                    If ExcludePassword Then
                        p.Password = ""
                    End If

                    ' The expiry date uses the short date pattern "d", while DateChanged below
                    ' uses "G", which adds the time. Null columns become empty strings instead of
                    ' failing the Date conversion.
                    If Not dr("ExpiryDate").ToString() = "" Then
                        Dim d As Date = dr("ExpiryDate")
                        p.ExpiryDate = d.ToString("d", iCulture)
                    Else
                        p.ExpiryDate = ""
                    End If

                    If Not dr("DateChanged").ToString() = "" Then
                        Dim d As Date = dr("DateChanged")
                        p.DateChanged = d.ToString("G", iCulture)
                    Else
                        p.DateChanged = ""
                    End If

                    p.PasswordList = dr("PasswordList").ToString()
                    ' Kept for the audit text. As with the title, the value from the last, oldest
                    ' row is the one used.
                    PasswordListName = dr("PasswordList").ToString()
                    p.UserID = dr("UserID").ToString()
                    p.FirstName = dr("FirstName").ToString()
                    p.Surname = dr("Surname").ToString()
                    ' PasswordID is read from the joined row and converted implicitly from the
                    ' column value.
                    p.PasswordID = dr("PasswordID")
                    p.AccountType = dr("AccountType").ToString()

                    ' Rows are added in reader order, so the returned list keeps the newest-first
                    ' order.
                    myPasswordHistory.Add(p)
                End While
            Else

                ' A password with no history rows produces a NotFound message that names the list
                ' ID, not the password ID.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, $"PasswordListID '{PasswordListID}' Not Found in Database.", True)

            End If

            If AddAudit = True Then
                ' The audit text names the password title and the list it belongs to, both taken
                ' from the last row read.
                strAuditDescription = "All the History for the Password record '" & strPasswordName & "' from the Password List '" & PasswordListName & "' was retrieved via the API."

                If Not MyReason = "" Then
                    ' The reason is added only when the caller gave one, so audits without a
                    ' reason carry no empty suffix.
                    strAuditDescription = strAuditDescription & " Reason = " & MyReason & "."
                End If

                ' The audit entry is tied to both the list ID and the password ID, which lets it
                ' be found from either record.
                AddAuditing("Password History Retrieved", strAuditDescription, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")
            End If

            ' The reader is disposed after the audit step, while the connection is still open. The
            ' Using block then closes the connection.
            dr.Dispose()
        End Using

        ' The list can hold several entries for the same password, one per history row, in
        ' descending history ID order.
        Return myPasswordHistory

    End Function


End Class
