' Serves a Web API password-list endpoint and two shared helpers. QueryPasswords checks the API
' key and the list's API key settings, loads the list's generic field settings, then reads the
' list's non-deleted passwords. For each row it checks HMAC hashes, allowed IP ranges and required
' request values, then builds Password objects and writes audit entries. CommonDeleteRoutine
' deletes the rows that match one column value through OLE DB. ConvertFileSize turns a byte count
' into a rounded size string by picking a 1024-based band and passing the division to
' ConvertBytes.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Hosting
Imports System.Security.Cryptography
Imports Ais.Net.Radius
Imports System.DirectoryServices.Protocols
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Globalization
Imports Moserware.SecretSplitter
Imports BSIDAPI
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.Optimization


Partial Public Class Common
    Inherits System.Web.Http.ApiController


#Region "QueryPasswords"
    ''' <summary>
    ''' Returns every non-deleted password of one list as Password objects. ExludePassword blanks
    ''' the Password field and skips the per-row audit, PreventAuditing suppresses all audit rows,
    ''' HashType is handed to ComputeHash, and MyReason is appended to the audit text. Access
    ''' problems are reported through ShowHttpResponseMessage with the matching HTTP status.
    ''' </summary>
    Public Shared Function QueryPasswords(ByVal PasswordListID As Integer, ByVal APIKey As String, ByVal PreventAuditing As Boolean, ByVal ValidateAPIKey As Boolean, ByVal ExludePassword As Boolean, ByVal MyReason As String, ByVal HashType As String) As IEnumerable(Of Password)

        Dim strSQL As String = ""
        Dim AllowThisPasswordList As Boolean = True
        Dim APIAllowedIPRanges As String = ""
        Dim PasswordList As String = ""
        Dim passwordData As New List(Of Password)()


        ' Key validation happens only when the caller asks for it, but the retrieval-permission
        ' check further down runs either way.
        If ValidateAPIKey = True Then
            ' A missing key is reported as Unauthorized without calling the validator.
            If IsNothing(APIKey) Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", PasswordListID), True)
            Else
                ' The validator receives the list ID as text, and a return value of 0 is treated
                ' as a failed match.
                If Common.ValidateAPIKey(CStr(PasswordListID), APIKey) = 0 Then
                    ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", PasswordListID), True)
                End If
            End If
        End If


        ' The settings come back as one colon-separated string whose positions 0 to 5 are read as
        ' Booleans. Fewer than six fields raise IndexOutOfRangeException, and each field must be
        ' convertible by CBool, such as "True" or "False".
        Dim APIKeySettings As String = QueryAPIKeySettings(PasswordListID)
        Dim arrAPIKeySettings() As String = APIKeySettings.Split(New Char() {":"c})

        Dim AllowRetrievalOfPasswords As Boolean = CBool(arrAPIKeySettings(0))
        Dim AllowSystemChangesUsingAPI As Boolean = CBool(arrAPIKeySettings(1))
        Dim AllowSystemChangesODBCLinking As Boolean = CBool(arrAPIKeySettings(2))
        Dim AllowResetAccountPassword As Boolean = CBool(arrAPIKeySettings(3))
        Dim PreventExportOfPasswords As Boolean = CBool(arrAPIKeySettings(4))
        Dim BlockAPIAccessToGenericFields As Boolean = CBool(arrAPIKeySettings(5))

        ' Position 0 gates the whole call, independent of whether the key itself was validated.
        If AllowRetrievalOfPasswords = False Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The API Key Settings for the Password List with ID '{0}' prevents Retrieval of Passwords.", PasswordListID), True)
        End If

        ' Each array starts with eight empty entries so that indexes 3 and 7 stay valid when the
        ' list has no column-settings row. In that case every generic field takes the non-date
        ' branch and gets an empty setting at index 7.
        Dim arrValue1() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue2() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue3() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue4() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue5() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue6() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue7() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue8() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue9() As String = {"", "", "", "", "", "", "", ""}
        Dim arrValue10() As String = {"", "", "", "", "", "", "", ""}

        ' The first connection only reads the column settings and is closed by End Using before
        ' the password query opens its own.
        Using sqlConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            strSQL = "SELECT * "
            strSQL += "FROM [PasswordListColumnSettings] "
            strSQL += "WHERE (PasswordListID = @PasswordListID)"

            Dim command As New SqlCommand(strSQL, sqlConnection1)

            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim myReader As SqlClient.SqlDataReader = command.ExecuteReader()
            If myReader.HasRows = True Then
                ' Each settings string is split on ';'. Index 3 selects how the field is handled
                ' and index 7 is passed to ExtractGenericFieldValue, so a stored string with fewer
                ' than eight segments fails at index 7. If several rows exist, the last one read
                ' wins.
                While myReader.Read

                    arrValue1 = myReader.Item("GenericField1_Settings").Split(New Char() {";"c})
                    arrValue2 = myReader.Item("GenericField2_Settings").Split(New Char() {";"c})
                    arrValue3 = myReader.Item("GenericField3_Settings").Split(New Char() {";"c})
                    arrValue4 = myReader.Item("GenericField4_Settings").Split(New Char() {";"c})
                    arrValue5 = myReader.Item("GenericField5_Settings").Split(New Char() {";"c})
                    arrValue6 = myReader.Item("GenericField6_Settings").Split(New Char() {";"c})
                    arrValue7 = myReader.Item("GenericField7_Settings").Split(New Char() {";"c})
                    arrValue8 = myReader.Item("GenericField8_Settings").Split(New Char() {";"c})
                    arrValue9 = myReader.Item("GenericField9_Settings").Split(New Char() {";"c})
                    arrValue10 = myReader.Item("GenericField10_Settings").Split(New Char() {";"c})

                End While
            End If
            ' The reader is not in a Using block, so it is disposed here while the connection is
            ' still open.
            myReader.Dispose()
        End Using


        Using sqlConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            ' PLGUID is aliased so the list's GUID does not collide with Passwords.GUID, which is
            ' needed for the row hash check. The outer joins leave AccountType, ADDomainNetBIOS
            ' and HostName as DBNull when unset, and ToString turns those into "".
            strSQL = "SELECT Passwords.*, AccountTypes.AccountType, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.PrivatePasswordList, PasswordLists.AuthenticationType, PasswordLists.GUID AS PLGUID, PasswordLists.APIAllowedIPRanges, ADDomains.ADDomainNetBIOS, Hosts.HostName "
            strSQL += "FROM [Passwords] "
            strSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQL += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            ' Only non-deleted rows are returned, and the ORDER BY fixes the order of the returned
            ' collection.
            strSQL += "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.Deleted = 0) "
            strSQL += "ORDER BY Passwords.Title"

            Dim command As New SqlCommand(strSQL, sqlConnection1)

            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim myReader As SqlClient.SqlDataReader = command.ExecuteReader()
            If myReader.HasRows = True Then
                While myReader.Read

                    ' The row is verified by hashing the PasswordID text followed by the
                    ' PasswordListID text and comparing the result with the row's GUID. For
                    ' example, password 15 in list 3 is checked against "153".
                    If Not Passwordstate.Crypto.ValidateHMACHash(myReader.Item("PasswordID").ToString & myReader.Item("PasswordListID").ToString, myReader.Item("GUID")) = True Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' The list-level check hashes the list ID, the private flag and the
                    ' authentication type concatenated as text, with Boolean columns contributing
                    ' "True" or "False", and compares it with PLGUID.
                    If Not Passwordstate.Crypto.ValidateHMACHash(myReader.Item("PasswordListID") & myReader.Item("PrivatePasswordList") & myReader.Item("AuthenticationType"), myReader.Item("PLGUID")) = True Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If


                    ' The allowed ranges are stored encrypted and decrypted on every row. Every
                    ' row comes from the same list, so the outcome is the same each time. An empty
                    ' value means no IP restriction.
                    APIAllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader.Item("APIAllowedIPRanges")))
                    If APIAllowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(APIAllowedIPRanges) Then
                            AllowThisPasswordList = True
                        Else
                            AllowThisPasswordList = False
                        End If
                    Else
                        AllowThisPasswordList = True
                    End If

                    If AllowThisPasswordList = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If


                    ' A private list rejects the system-wide key, but only when key validation was
                    ' requested.
                    If ValidateAPIKey AndAlso SystemSettings.SystemWideAPIKeyInUse AndAlso myReader.Item("PrivatePasswordList").ToString = "True" Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The System Wide API Key cannot be used with Private Password Lists."), True)
                    End If

                    ' Bit columns render as "True" through ToString. A Nothing string compares
                    ' equal to "" in Visual Basic, so an omitted HashType counts as missing here,
                    ' and the same applies to MyReason below.
                    If myReader.Item("APIHashRequired").ToString = "True" And HashType = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", myReader.Item("PasswordListID").ToString), True)
                    End If

                    If myReader.Item("APIReasonRequired").ToString = "True" And MyReason = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", myReader.Item("PasswordListID").ToString), True)
                    End If

                    ' The system culture is built once per row and used for the short-date ("d")
                    ' formatting of date-typed generic fields and of ExpiryDate.
                    Dim cultureInfo1 As CultureInfo = New System.Globalization.CultureInfo(SystemSettings.CultureInfo)
                    Dim myPassword As New Password

                    myPassword.PasswordID = CInt(myReader.Item("PasswordID"))
                    myPassword.Title = myReader.Item("Title").ToString
                    myPassword.Domain = myReader.Item("ADDomainNetBIOS").ToString
                    myPassword.HostName = myReader.Item("HostName").ToString
                    myPassword.UserName = myReader.Item("UserName").ToString
                    myPassword.Description = myReader.Item("Description").ToString


                    ' Generic fields 1 to 10 all follow this pattern, each with its own settings
                    ' array. An empty raw value yields "". A setting of "6" at index 3 makes the
                    ' extracted value a Date formatted as a short date. Otherwise the text is
                    ' used, and it is blanked when BlockAPIAccessToGenericFields is set and index
                    ' 3 is "3". Date fields are never blanked by the block flag.
                    If myReader.Item("GenericField1").ToString <> "" Then
                        If arrValue1(3) = "6" Then
                            ' The extracted value is converted implicitly to Date, so a date-typed
                            ' field must hold text that parses as a date.
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField1").ToString, "Generic Field 1", arrValue1(7))
                            myPassword.GenericField1 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField1 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField1").ToString, "Generic Field 1", arrValue1(7))

                            ' The block applies only after extraction, so the field is still read
                            ' before it is cleared.
                            If BlockAPIAccessToGenericFields And arrValue1(3) = "3" Then
                                myPassword.GenericField1 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField1 = ""
                    End If

                    If myReader.Item("GenericField2").ToString <> "" Then
                        If arrValue2(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField2").ToString, "Generic Field 2", arrValue2(7))
                            myPassword.GenericField2 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField2 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField2").ToString, "Generic Field 2", arrValue2(7))

                            If BlockAPIAccessToGenericFields And arrValue2(3) = "3" Then
                                myPassword.GenericField2 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField2 = ""
                    End If

                    If myReader.Item("GenericField3").ToString <> "" Then
                        If arrValue3(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField3").ToString, "Generic Field 3", arrValue3(7))
                            myPassword.GenericField3 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField3 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField3").ToString, "Generic Field 3", arrValue3(7))

                            If BlockAPIAccessToGenericFields And arrValue3(3) = "3" Then
                                myPassword.GenericField3 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField3 = ""
                    End If

                    If myReader.Item("GenericField4").ToString <> "" Then
                        If arrValue4(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField4").ToString, "Generic Field 4", arrValue4(7))
                            myPassword.GenericField4 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField4 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField4").ToString, "Generic Field 4", arrValue4(7))

                            If BlockAPIAccessToGenericFields And arrValue4(3) = "3" Then
                                myPassword.GenericField4 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField4 = ""
                    End If

                    If myReader.Item("GenericField5").ToString <> "" Then
                        If arrValue5(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField5").ToString, "Generic Field 5", arrValue5(7))
                            myPassword.GenericField5 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField5 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField5").ToString, "Generic Field 5", arrValue5(7))

                            If BlockAPIAccessToGenericFields And arrValue5(3) = "3" Then
                                myPassword.GenericField5 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField5 = ""
                    End If

                    If myReader.Item("GenericField6").ToString <> "" Then
                        If arrValue6(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField6").ToString, "Generic Field 6", arrValue6(7))
                            myPassword.GenericField6 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField6 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField6").ToString, "Generic Field 6", arrValue6(7))

                            If BlockAPIAccessToGenericFields And arrValue6(3) = "3" Then
                                myPassword.GenericField6 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField6 = ""
                    End If

                    If myReader.Item("GenericField7").ToString <> "" Then
                        If arrValue7(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField7").ToString, "Generic Field 7", arrValue7(7))
                            myPassword.GenericField7 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField7 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField7").ToString, "Generic Field 7", arrValue7(7))

                            If BlockAPIAccessToGenericFields And arrValue7(3) = "3" Then
                                myPassword.GenericField7 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField7 = ""
                    End If

                    If myReader.Item("GenericField8").ToString <> "" Then
                        If arrValue8(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField8").ToString, "Generic Field 8", arrValue8(7))
                            myPassword.GenericField8 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField8 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField8").ToString, "Generic Field 8", arrValue8(7))

                            If BlockAPIAccessToGenericFields And arrValue8(3) = "3" Then
                                myPassword.GenericField8 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField8 = ""
                    End If

                    If myReader.Item("GenericField9").ToString <> "" Then
                        If arrValue9(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField9").ToString, "Generic Field 9", arrValue9(7))
                            myPassword.GenericField9 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField9 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField9").ToString, "Generic Field 9", arrValue9(7))

                            If BlockAPIAccessToGenericFields And arrValue9(3) = "3" Then
                                myPassword.GenericField9 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField9 = ""
                    End If

                    If myReader.Item("GenericField10").ToString <> "" Then
                        If arrValue10(3) = "6" Then
                            Dim gfDate As Date = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField10").ToString, "Generic Field 10", arrValue10(7))
                            myPassword.GenericField10 = gfDate.ToString("d", cultureInfo1)
                        Else
                            myPassword.GenericField10 = ExtractGenericFieldValue(myReader.Item("PasswordID"), myReader.Item("GenericField10").ToString, "Generic Field 10", arrValue10(7))

                            If BlockAPIAccessToGenericFields And arrValue10(3) = "3" Then
                                myPassword.GenericField10 = ""
                            End If
                        End If
                    Else
                        myPassword.GenericField10 = ""
                    End If

                    ' A null AccountTypeID renders as "" and maps to 0. Any other value is
                    ' assigned from its text and converted implicitly.
                    If myReader.Item("AccountTypeID").ToString = "" Then
                        myPassword.AccountTypeID = 0
                    Else
                        myPassword.AccountTypeID = myReader.Item("AccountTypeID").ToString
                    End If

                    myPassword.Notes = myReader.Item("Notes").ToString
                    myPassword.URL = myReader.Item("URL").ToString

                    ' The stored password is decrypted, passed through ExtractPasswordValue with
                    ' its table, key and column names, and then hashed according to HashType. When
                    ' the list prevents export, nothing is decrypted and the field is left empty.
                    If PreventExportOfPasswords = False Then
                        myPassword.Password = Passwordstate.Crypto.ComputeHash(ExtractPasswordValue("Passwords", "PasswordID", myReader.Item("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader.Item("Password")))), HashType)
                    Else
                        myPassword.Password = ""
                    End If


                    ' This runs after the export check, so an excluded password is always empty
                    ' whatever the export setting.
                    If ExludePassword Then
                        myPassword.Password = ""
                    End If

                    ' A null expiry becomes ""; otherwise the column's date is shown as a culture
                    ' short date.
                    If myReader.Item("ExpiryDate").ToString <> "" Then
                        Dim gfDate As Date = myReader.Item("ExpiryDate")
                        myPassword.ExpiryDate = gfDate.ToString("d", cultureInfo1)
                    Else
                        myPassword.ExpiryDate = ""
                    End If

                    ' CBool is applied to the column's text, so the column must hold a value that
                    ' converts to Boolean.
                    myPassword.AllowExport = CBool(myReader.Item("AllowExport").ToString)

                    myPassword.AccountType = myReader.Item("AccountType").ToString
                    ' This is overwritten on every row, but every row comes from the same list, so
                    ' it ends up holding the list name for the summary audit. It stays "" when no
                    ' rows were found.
                    PasswordList = myReader.Item("PasswordList").ToString

                    passwordData.Add(myPassword)

                    ' The audit text always includes the title, and adds UserName and Description
                    ' only when non-empty. For title "Web", user "admin", no description and list
                    ' "Servers", it ends "...for 'Web' (Servers). (Title = Web, UserName =
                    ' admin)."
                    Dim strAuditLogAction As String = "The 'Retrieving all Passwords in a Password List' API call was made, resulting in the viewing of the password for '" & myReader.Item("Title").ToString & "' (" & myReader.Item("PasswordList").ToString & "). "
                    Dim strAuditRawData As String = "(Title = " & myReader.Item("Title").ToString
                    If myReader.Item("UserName").ToString <> "" Then strAuditRawData = strAuditRawData & ", UserName = " & myReader.Item("UserName").ToString
                    If myReader.Item("Description").ToString <> "" Then strAuditRawData = strAuditRawData & ", Description = " & myReader.Item("Description").ToString
                    strAuditLogAction = strAuditLogAction & strAuditRawData & ")."

                    If MyReason <> "" Then strAuditLogAction = strAuditLogAction & " Reason = " & MyReason & "."

                    ' When passwords are excluded, no per-row entry is written, because no
                    ' password value was disclosed. The list-level entry below still records the
                    ' call.
                    If Not PreventAuditing AndAlso Not ExludePassword Then
                        ' Each entry is tied to both the list and the individual password ID,
                        ' using the same action code 2 as the summary entries.
                        AddAuditing("Password Retrieved", strAuditLogAction, CInt(myReader.Item("PasswordListID")), CInt(myReader.Item("PasswordID")), 2, "", "WebAPI", "Web API", "Account")
                    End If

                End While
            Else
                ' An empty list is reported as NotFound rather than returning an empty collection.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("No Passwords found in the Password Lists for PasswordListID of '{0}'.", PasswordListID), True)
            End If

            ' The list-level entry uses a PasswordID of 0 because it covers the whole list. Its
            ' wording records whether the password field was deliberately left blank.
            If Not PreventAuditing Then

                If Not ExludePassword Then
                    Dim strAuditLogAction As String = "All the Passwords for the Password List '" & PasswordList & "' was retrieved via the API."
                    If MyReason <> "" Then strAuditLogAction = strAuditLogAction & " Reason = " & MyReason & "."
                    AddAuditing("Password Retrieved", strAuditLogAction, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")
                Else
                    Dim strAuditLogAction As String = "All the Passwords for the Password List '" & PasswordList & "' was retrieved via the API, but with the Password field being intentionally returned blank."
                    If MyReason <> "" Then strAuditLogAction = strAuditLogAction & " Reason = " & MyReason & "."
                    AddAuditing("Password Retrieved", strAuditLogAction, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")
                End If
            End If

            ' The reader is disposed before End Using closes the connection.
            myReader.Dispose()
        End Using

        ' The list is returned as-is through its IEnumerable interface.
        Return CType(passwordData, IEnumerable(Of Password))

    End Function
#End Region

#Region "CommonDeleteRoutine - Used to delete a record from most tables (not all tables)"
    ''' <summary>
    ''' Deletes every row of strTable whose strFieldName column equals strFieldValue, using OLE DB
    ''' with a positional parameter.
    ''' </summary>
    Public Shared Sub CommonDeleteRoutine(ByVal strTable As String, ByVal strFieldName As String, ByVal strFieldValue As String)

        Dim strSQL As String = ""
        ' The OLE DB connection string is formed by putting the SQL Native Client provider keyword
        ' in front of the same SQL connection string used elsewhere.
        Dim oleDbConnection1 As New Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' The table name is bracketed with each ']' doubled, so "a]b" becomes "[a]]b]". The column
        ' name is inserted as given, so callers must pass a real column name. The value travels
        ' only through the ? placeholder.
        strSQL = "DELETE FROM [" & Replace(strTable, "]", "]]") & "] WHERE (" & strFieldName & " = ?)"
        Dim oleDbCommand1 As New Data.OleDb.OleDbCommand(strSQL, oleDbConnection1)
        ' OLE DB binds parameters by position, so the parameter name has no effect. The value is
        ' sent as a string and converted by the server for comparison.
        oleDbCommand1.Parameters.AddWithValue(strFieldName, strFieldValue)
        Try
            ' The connection is opened inside Try so that the Finally block closes and disposes it
            ' even when opening or executing throws.
            oleDbConnection1.Open()
            oleDbCommand1.ExecuteNonQuery()
        Finally
            oleDbConnection1.Close()
            oleDbCommand1.Dispose()
            oleDbConnection1.Dispose()
        End Try

    End Sub
#End Region

#Region "ConvertFileSize"
    ''' <summary>
    ''' Turns a numeric byte count given as text into a readable size. Bytes and KB are shown as
    ''' whole numbers, MB to TB are shown to one decimal place, and the petabyte range or above
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function ConvertFileSize(ByVal passedFileSize As String) As String

        Dim strConvertedFileSize As String

        Dim numBytes As Long = 0
        Const numKB As Long = 1024
        Const numMB As Long = 1048576
        Const numGB As Long = 1073741824
        Const numTB As Long = 1099511627776
        Const numPB As Long = 1125899906842624
        Dim convertedBytes As Double
        Dim trimChars() As Char = New Char() {"0"c, "."c}

        ' Empty input yields an empty string rather than Nothing.
        If passedFileSize = "" Then
            strConvertedFileSize = ""
            Return strConvertedFileSize

        Else

            numBytes = CLng(Convert.ToDouble(passedFileSize))

            ' The band limits are successive powers of 1024. Anything below 1024, including
            ' negative values, lands in the plain-bytes branch.
            If numBytes < numKB Then
                convertedBytes = ConvertBytes(numBytes, convTo.B)

                If convertedBytes = -1 Then
                    Return Nothing
                Else
                    Dim output As String = Format(numBytes, "Standard").TrimEnd(trimChars)
                    ' Plain byte counts carry no unit suffix. Math.Round rounds half to even here
                    ' as well.
                    strConvertedFileSize = CStr(Math.Round(convertedBytes))
                End If

            ElseIf numBytes >= numKB And numBytes < numMB Then

                convertedBytes = ConvertBytes(numBytes, convTo.KB)

                If convertedBytes = -1 Then
                    Return Nothing
                Else
                    Dim output As String = Format(numBytes, "Standard").TrimEnd(trimChars)
                    ' The KB band rounds to a whole number, so 1536 bytes gives 1.5, which rounds
                    ' to "2 KB".
                    strConvertedFileSize = CStr(Math.Round(convertedBytes)) & " KB"
                End If

            ElseIf numBytes >= numMB And numBytes < numGB Then
                convertedBytes = ConvertBytes(numBytes, convTo.MB)
                If convertedBytes = -1 Then
                    Return Nothing
                Else
                    Dim output As String = Format(numBytes, "Standard").TrimEnd(trimChars)
                    ' From MB upward one decimal is kept, and CStr uses the current culture's
                    ' decimal separator. For example, 1572864 bytes divided by 1024 squared gives
                    ' "1.5 MB".
                    strConvertedFileSize = CStr(Math.Round(convertedBytes, 1)) & " MB"
                End If

            ElseIf numBytes >= numGB And numBytes < numTB Then

                convertedBytes = ConvertBytes(numBytes, convTo.GB)
                If convertedBytes = -1 Then
                    Return Nothing
                Else
                    Dim output As String = Format(numBytes, "Standard").TrimEnd(trimChars)
                    strConvertedFileSize = CStr(Math.Round(convertedBytes, 1)) & " GB"
                End If

            ElseIf numBytes >= numTB And numBytes < numPB Then
                convertedBytes = ConvertBytes(numBytes, convTo.TB)
                If convertedBytes = -1 Then
                    Return Nothing
                Else
                    Dim output As String = Format(numBytes, "Standard").TrimEnd(trimChars)
                    strConvertedFileSize = CStr(Math.Round(convertedBytes, 1)) & " TB"
                End If
            Else
                ' Sizes of a petabyte or more are not formatted.
                Return Nothing
            End If

            Return strConvertedFileSize

        End If

    End Function
#End Region

#Region "ConvertBytes"
    ''' <summary>
    ''' Divides the byte count by 1024 raised to the enum member's integer value. For example, 3072
    ''' with a member whose value is 1 gives 3. A value not defined in convTo returns -1, which
    ''' ConvertFileSize treats as failure and answers with Nothing.
    ''' </summary>
    Public Shared Function ConvertBytes(ByVal bytes As Long, ByVal convertTo As convTo) As Double

        If [Enum].IsDefined(GetType(convTo), convertTo) Then
            Return bytes / (Math.Pow(1024, CType(convertTo, Integer)))
        Else
            Return -1
        End If

    End Function
#End Region


End Class
