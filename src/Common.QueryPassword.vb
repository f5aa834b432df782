' Retrieves one non-deleted password record for the Web API and runs the access checks around it.
' The password's list ID is looked up first, and that ID drives API key validation, the key's
' permission flags and the list's generic field settings. The password row is then read, joined to
' its list, account type, domain and host. For each row the code checks the HMAC hashes, the
' allowed IP ranges, the system-wide key rule and the hash and reason requirements, and then
' builds a Password object from decrypted and formatted values. Each failed check goes to
' ShowHttpResponseMessage with an HTTP status, and the built records come back as a list.
Imports System.Net
Imports System.Net.Http
Imports System.Data.SqlClient
Imports Microsoft.SqlServer
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Http
Imports System.Configuration
Imports System.DirectoryServices
Imports System.Globalization

Imports BSIDAPI.webservice
Imports Ais.Net.Radius
Imports OathNet.OathHotp
Imports ServerToolkit
Imports System.ServiceModel
Imports System.Security.Principal
Imports SecretSplitter
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Web

Partial Public Class Common
    Inherits ApiController


    ''' <summary>
    ''' PasswordID selects the record. The three Boolean flags turn auditing, key validation and the
    ''' per-key restrictions on or off independently. MyReason is appended to the audit text.
    ''' ExcludePassword blanks the password in the result, and HashType is passed straight to
    ''' Passwordstate.Crypto.ComputeHash along with the password value.
    ''' </summary>
    Public Shared Function QueryPassword(PasswordID As Integer, APIKey As String, AddAudit As Boolean, ValidateAPIKey As Boolean, CheckAPIRestrictions As Boolean, MyReason As String, Optional ExcludePassword As Boolean = False, Optional HashType As String = "") As IEnumerable(Of Password)

        Dim sql As String = ""
        ' Starts as True so that a list with no allowed IP ranges is never blocked; it is only set
        ' False when ranges exist and the caller's address falls outside them.
        Dim IPAddressValidated As Boolean = True
        Dim AllowedIPRanges As String = ""

        ' Resolved from the password itself rather than taken from the caller, so the key check,
        ' key settings, column settings and audit entry all refer to the list that actually owns
        ' this password.
        Dim PasswordListID As Integer = QueryPasswordListID(PasswordID)
        Dim Passwords As List(Of Password) = New List(Of Password)

        If ValidateAPIKey Then
            ' A missing key and a key that fails validation produce the same Unauthorized message.
            ' The response therefore does not reveal which of the two was wrong.
            If IsNothing(APIKey) Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", PasswordID), True)
            Else
                If Common.ValidateAPIKey(PasswordListID, APIKey) = 0 Then    '//  We want to make sure we use the PasswordListID that is assigned to the PasswordID WITHIN the URL
                    ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", PasswordID), True)
                End If
            End If
        End If

        ' The settings string is expected to hold at least six colon-separated values. Each one is
        ' converted implicitly to Boolean, so the parts must read as True or False. With fewer
        ' than six parts, the indexing below throws IndexOutOfRangeException.
        Dim myArr() As String = QueryAPIKeySettings(PasswordListID).Split(":")
        Dim AK_RetrieveBy_PasswordID As Boolean = myArr(0)
        Dim AK_RetrieveBy_GetAllPasswords As Boolean = myArr(1)
        Dim AK_AddPasswords As Boolean = myArr(2)
        Dim AK_ModifyPasswords As Boolean = myArr(3)
        Dim AK_ResetPasswordOnly As Boolean = myArr(4)
        Dim AK_ExcludeExportedFieldFromAllCalls As Boolean = myArr(5)

        ' Retrieval by ID is the only key permission tested here. The add, modify and get-all
        ' flags are parsed but not consulted in this method.
        If CheckAPIRestrictions Then If AK_RetrieveBy_PasswordID = False Then ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The API Key Settings for the Password List with ID '{0}' prevents Retrieval of Passwords.", PasswordListID), True)


        ' Generic Field defaults
        Dim GF1 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF2 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF3 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF4 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF5 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF6 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF7 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF8 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF9 As String() = {"", "", "", "", "", "", "", ""}
        Dim GF10 As String() = {"", "", "", "", "", "", "", ""}


        '// First get the Generic Fields Setting for this password list
        Using conn2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' A settings row overwrites the eight-element defaults above; with no row, the
            ' defaults stay in place. In both cases, index 3 (field type) and index 7 (passed to
            ' ExtractGenericFieldValue) must exist for the extraction further down.
            conn2.Open()

            sql = "SELECT * "
            sql += "FROM [PasswordListColumnSettings] "
            sql += "WHERE (PasswordListID = @PasswordListID)"

            Dim cmd2 As New SqlCommand(sql, conn2)
            cmd2.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim rdr2 As SqlDataReader = cmd2.ExecuteReader()

            If rdr2.HasRows Then
                While rdr2.Read()

                    ' Each settings column is split on semicolons. For example, "a;b;c;6;d;e;f;g"
                    ' gives eight parts, with GF1(3) = "6" and GF1(7) = "g". A stored string with
                    ' fewer than eight parts would make GF1(7) throw when that field has a value.
                    GF1 = rdr2("GenericField1_Settings").Split(New Char() {";"c})
                    GF2 = rdr2("GenericField2_Settings").Split(New Char() {";"c})
                    GF3 = rdr2("GenericField3_Settings").Split(New Char() {";"c})
                    GF4 = rdr2("GenericField4_Settings").Split(New Char() {";"c})
                    GF5 = rdr2("GenericField5_Settings").Split(New Char() {";"c})
                    GF6 = rdr2("GenericField6_Settings").Split(New Char() {";"c})
                    GF7 = rdr2("GenericField7_Settings").Split(New Char() {";"c})
                    GF8 = rdr2("GenericField8_Settings").Split(New Char() {";"c})
                    GF9 = rdr2("GenericField9_Settings").Split(New Char() {";"c})
                    GF10 = rdr2("GenericField10_Settings").Split(New Char() {";"c})

                End While
            Else

            End If

            ' The reader is disposed before the connection closes at End Using. This first
            ' connection is only used for the column settings.
            rdr2.Dispose()

        End Using


        Using conn2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            conn2.Open()


            ' PasswordLists.GUID is aliased to PLGUID so it does not clash with the GUID column
            ' that Passwords.* already brings in. Both GUIDs are needed for the two HMAC checks.
            sql = "SELECT Passwords.*, AccountTypes.AccountType, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, "
            sql += "PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.PrivatePasswordList, PasswordLists.AuthenticationType, PasswordLists.GUID AS PLGUID, PasswordLists.APIAllowedIPRanges, ADDomains.ADDomainNetBIOS, Hosts.HostName "
            sql += "FROM [Passwords] "
            sql += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sql += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            sql += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            sql += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            ' Rows with Deleted set are excluded, so a password in the recycle bin falls into the
            ' NotFound branch below.
            sql += "WHERE (Passwords.PasswordID = @PasswordID) AND (Passwords.Deleted = 0)"

            Dim cmd As New SqlCommand(sql, conn2)
            cmd.Parameters.AddWithValue("@PasswordID", PasswordID)

            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()

                    ' The record hash covers PasswordID and PasswordListID joined as text. For
                    ' example, IDs 42 and 7 give "427", which is validated against the row's GUID.
                    ' A row moved to another list would therefore fail validation.
                    If Passwordstate.Crypto.ValidateHMACHash(rdr("PasswordID").ToString() & rdr("PasswordListID").ToString(), rdr("GUID")) = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' The list hash covers the list ID, its private flag and its authentication
                    ' type concatenated together. A change to any of these columns outside the
                    ' application would then no longer match PLGUID.
                    If Passwordstate.Crypto.ValidateHMACHash(rdr("PasswordListID") & rdr("PrivatePasswordList") & rdr("AuthenticationType"), rdr("PLGUID")) = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' The stored ranges are decrypted before use. After CheckNullByte, an empty
                    ' decrypted value means the list has no IP restriction configured.
                    AllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(rdr("APIAllowedIPRanges")))

                    If AllowedIPRanges <> "" Then

                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(AllowedIPRanges) Then
                            IPAddressValidated = True
                        Else
                            IPAddressValidated = False
                        End If
                    Else
                        IPAddressValidated = True
                    End If


                    If IPAddressValidated = False Then ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

                    ' This rule only applies when the key is being validated and the system-wide
                    ' key is active. A per-list key can still read private lists.
                    If ValidateAPIKey = True AndAlso SystemSettings.SystemWideAPIKeyInUse = True Then
                        If rdr("PrivatePasswordList").ToString() = "True" Then
                            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The System Wide API Key cannot be used with Private Password Lists."), True)
                        End If
                    End If


                    '// First check the API settings for the Password List (if they have value), which will override the global settings
                    If CheckAPIRestrictions = "True" Then
                        ' These per-list rules only apply when restrictions are checked. The
                        ' reason is only demanded when an audit entry will be written, because
                        ' that is the only place MyReason is used.
                        If rdr("APIHashRequired").ToString() = "True" And HashType = "" Then ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", rdr("PasswordListID").ToString()), True)
                        If AddAudit = "True" And rdr("APIReasonRequired").ToString() = "True" And MyReason = "" Then ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", rdr("PasswordListID").ToString()), True)
                    End If

                    '// Setup implicit date formatting by CultureInfo (based on Global Application Settings option)
                    Dim MyCultureInfo As New System.Globalization.CultureInfo(SystemSettings.CultureInfo)

                    ' MyCultureInfo, built just above from the global setting, decides how every
                    ' date below is printed. The same stored date comes out month-first under
                    ' en-US and day-first under en-GB.
                    Dim p As Password = New Password
                    p.PasswordID = rdr("PasswordID")
                    p.Title = rdr("Title").ToString()
                    ' The domain and host come from LEFT OUTER JOINs, so a password without them
                    ' gets DBNull, which ToString turns into an empty string.
                    p.Domain = rdr("ADDomainNetBIOS").ToString()
                    p.HostName = rdr("HostName").ToString()
                    p.UserName = rdr("UserName").ToString()
                    p.Description = rdr("Description").ToString()


                    '//      Extract Generic Fields, however check if the column value is enabled
                    If rdr("GenericField1").ToString() <> "" Then
                        ' A type value of "6" in slot 3 treats the extracted value as a Date and
                        ' reformats it with the short date pattern "d". Its value must therefore
                        ' convert to Date, or the assignment throws.
                        If GF1(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField1").ToString(), "Generic Field 1", GF1(7))
                            p.GenericField1 = theDate.ToString("d", MyCultureInfo)
                        Else
                            ' Non-date fields are returned as extracted. The export exclusion only
                            ' applies here, when the key flag is on and the field's type slot is
                            ' "3". Date fields are never cleared by it.
                            p.GenericField1 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField1").ToString(), "Generic Field 1", GF1(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF1(3) = "3" Then p.GenericField1 = ""
                        End If
                    Else
                        ' A NULL column also lands here, because DBNull.ToString() returns an
                        ' empty string.
                        p.GenericField1 = ""
                    End If

                    ' Generic fields 2 to 10 repeat the field 1 logic, each with its own settings
                    ' array and label text.
                    If rdr("GenericField2").ToString() <> "" Then
                        If GF2(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField2").ToString(), "Generic Field 2", GF2(7))
                            p.GenericField2 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField2 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField2").ToString(), "Generic Field 2", GF2(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF2(3) = "3" Then p.GenericField2 = ""
                        End If
                    Else
                        p.GenericField2 = ""
                    End If

                    If rdr("GenericField3").ToString() <> "" Then
                        If GF3(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField3").ToString(), "Generic Field 3", GF3(7))
                            p.GenericField3 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField3 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField3").ToString(), "Generic Field 3", GF3(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF3(3) = "3" Then p.GenericField3 = ""
                        End If
                    Else
                        p.GenericField3 = ""
                    End If

                    If rdr("GenericField4").ToString() <> "" Then
                        If GF4(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField4").ToString(), "Generic Field 4", GF4(7))
                            p.GenericField4 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField4 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField4").ToString(), "Generic Field 4", GF4(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF4(3) = "3" Then p.GenericField4 = ""
                        End If
                    Else
                        p.GenericField4 = ""
                    End If

                    If rdr("GenericField5").ToString() <> "" Then
                        If GF5(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField5").ToString(), "Generic Field 5", GF5(7))
                            p.GenericField5 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField5 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField5").ToString(), "Generic Field 5", GF5(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF5(3) = "3" Then p.GenericField5 = ""
                        End If
                    Else
                        p.GenericField5 = ""
                    End If

                    If rdr("GenericField6").ToString() <> "" Then
                        If GF6(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField6").ToString(), "Generic Field 6", GF6(7))
                            p.GenericField6 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField6 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField6").ToString(), "Generic Field 6", GF6(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF6(3) = "3" Then p.GenericField6 = ""
                        End If
                    Else
                        p.GenericField6 = ""
                    End If

                    If rdr("GenericField7").ToString() <> "" Then
                        If GF7(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField7").ToString(), "Generic Field 7", GF7(7))
                            p.GenericField7 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField7 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField7").ToString(), "Generic Field 7", GF7(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF7(3) = "3" Then p.GenericField7 = ""
                        End If
                    Else
                        p.GenericField7 = ""
                    End If

                    If rdr("GenericField8").ToString() <> "" Then
                        If GF8(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField8").ToString(), "Generic Field 8", GF8(7))
                            p.GenericField8 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField8 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField8").ToString(), "Generic Field 8", GF8(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF8(3) = "3" Then p.GenericField8 = ""
                        End If
                    Else
                        p.GenericField8 = ""
                    End If

                    If rdr("GenericField9").ToString() <> "" Then
                        If GF9(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField9").ToString(), "Generic Field 9", GF9(7))
                            p.GenericField9 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField9 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField9").ToString(), "Generic Field 9", GF9(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF9(3) = "3" Then p.GenericField9 = ""
                        End If
                    Else
                        p.GenericField9 = ""
                    End If

                    If rdr("GenericField10").ToString() <> "" Then
                        If GF10(3) = "6" Then
                            Dim theDate As Date = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField10").ToString(), "Generic Field 10", GF10(7))
                            p.GenericField10 = theDate.ToString("d", MyCultureInfo)
                        Else
                            p.GenericField10 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField10").ToString(), "Generic Field 10", GF10(7))
                            '//          Check if we are wanting to exclude Exported values from the query
                            If AK_ExcludeExportedFieldFromAllCalls = True And GF10(3) = "3" Then p.GenericField10 = ""
                        End If
                    Else
                        p.GenericField10 = ""
                    End If

                    ' A NULL account type is returned as 0 instead of an empty string. The string
                    ' value is converted implicitly to the property's type.
                    If rdr("AccountTypeID").ToString() = "" Then p.AccountTypeID = 0 Else p.AccountTypeID = rdr("AccountTypeID").ToString()
                    p.Notes = rdr("Notes").ToString()
                    p.URL = rdr("URL").ToString()

                    '// Extract Password Value
                    If AK_ResetPasswordOnly = False Then
                        ' The stored value is decrypted, passed through ExtractPasswordValue for
                        ' this PasswordID, and then given to ComputeHash with the caller's
                        ' HashType.
                        p.Password = Passwordstate.Crypto.ComputeHash(ExtractPasswordValue("Passwords", "PasswordID", rdr("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(rdr("Password")))), HashType)
                    Else
                        ' Keys limited to resetting passwords never receive the password value,
                        ' even when every other field is returned.
                        p.Password = ""
                    End If

                    '// We already know the password wasn't exported, so lets perform a simple check to see if we really do want this exported value to be returned as "".
                    If ExcludePassword = True Then p.Password = ""

                    ' As with the generic fields, a NULL expiry becomes an empty string rather
                    ' than a formatted date.
                    If rdr("ExpiryDate").ToString() <> "" Then
                        Dim theDate As Date = rdr("ExpiryDate")
                        p.ExpiryDate = theDate.ToString("d", MyCultureInfo)
                    Else
                        p.ExpiryDate = ""
                    End If
                    p.AllowExport = rdr("AllowExport").ToString()
                    p.AccountType = rdr("AccountType").ToString()

                    ' The record is added before auditing. The audit below therefore describes a
                    ' record that is already in the result.
                    Passwords.Add(p)

                    If AddAudit = True Then
                        Dim Details As String
                        ' The audit text is built from the row's title and list name. The reason
                        ' is appended with a trailing full stop only when one was supplied.
                        Details = "The Password record '" & rdr("Title").ToString() & "' from the Password List '" & rdr("PasswordList").ToString() & "' was retrieved via the API."
                        If MyReason <> "" Then Details = Details & " Reason = " & MyReason & "."
                        ' One audit entry is written for each row returned. It carries both the
                        ' list ID and the password ID so it can be found from either.
                        AddAuditing("Password Retrieved", Details, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")
                    End If

                End While
            Else
                ' The response covers both a wrong ID and a record held in the recycle bin,
                ' because the query cannot tell them apart.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordID '{0}' either not found in database, or could possibly be stored in Recycle Bin.", PasswordID), True)
            End If

            rdr.Dispose()

        End Using

        ' The list holds one Password for each row read.
        Return Passwords

    End Function


End Class
