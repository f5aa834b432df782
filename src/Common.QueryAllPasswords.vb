Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.ServiceModel.Channels
Imports System.Web.Http.Controllers
Imports System.Globalization

Partial Public Class Common
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns every live entry from all shared, non-folder lists that pass the per-list checks,
    ''' and writes audit records as it goes. It reads one joined query row by row, and each row goes
    ''' through integrity checks, permission flags, IP rules and mandatory-parameter checks before
    ''' it is turned into a PasswordsAll item. Rows that fail the IP or search checks are skipped
    ''' without an error reply.
    ''' </summary>
    Public Shared Function QueryAllPasswords(APIKey As String, PreventAuditing As Boolean, MyReason As String, ExcludePassword As Boolean, HashType As String) As IEnumerable(Of PasswordsAll)
        Dim sqlQuery As String = ""
        ' Starts True but is set again for every row from that row's list IP settings, so one
        ' row's result never carries over to the next.
        Dim APIAccessOK As Boolean = True
        ' Holds the decrypted IP rules of the current row's list and is overwritten on each row.
        Dim AllowedIPRanges As String = ""
        ' Collects the result items in query order: by list name, then by entry title.
        Dim PasswordListsAll As New List(Of PasswordsAll)

        ' A missing key and a key that ValidateAPIKey maps to 0 both get the same Unauthorized
        ' reply.
        If IsNothing(APIKey) Then
            ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
        Else
            Dim APIKeyID As Integer = ValidateAPIKey("", APIKey)
            If APIKeyID = 0 Then ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
        End If

        ' These eight-slot defaults keep indexes 3 and 7 valid, but for any row that passes the
        ' checks they are replaced from that row's settings before they are read.
        Dim GenericField1Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField2Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField3Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField4Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField5Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField6Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField7Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField8Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField9Values() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField10Values() As String = {"", "", "", "", "", "", "", ""}

        ' The connection is closed when the Using block ends, after the reader and both audit
        ' steps have finished.
        Using SQLConn2 = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConn2.Open()


            ' Private lists, folder rows and entries flagged Deleted are filtered out in SQL. The
            ' list GUID is aliased as PLGUID because Passwords.* already brings a GUID column for
            ' the entry's own integrity check.
            sqlQuery = "SELECT Passwords.*, AccountTypes.AccountType, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.PrivatePasswordList, PasswordLists.AuthenticationType, PasswordLists.GUID AS PLGUID, PasswordLists.AuthorisedAPICalls, PasswordLists.APIAllowedIPRanges, PasswordListColumnSettings.*, ADDomains.ADDomainNetBIOS, Hosts.HostName "
            ' The FULL OUTER JOIN to the column settings can leave the settings columns null for a
            ' list with no settings row. Those columns then read as "" and split into a single
            ' part.
            sqlQuery = sqlQuery +
                        "FROM [Passwords] " &
                        "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID " &
                        "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID " &
                        "FULL OUTER JOIN [PasswordListColumnSettings] ON PasswordLists.PasswordListID = PasswordListColumnSettings.PasswordListID " &
                        "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID " &
                        "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID " &
                        "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) " &
                        "ORDER BY PasswordLists.PasswordList, Passwords.Title"

            Dim SqlCmd As New SqlClient.SqlCommand(sqlQuery, SQLConn2)
            Dim DR As SqlClient.SqlDataReader = SqlCmd.ExecuteReader

            ' With no rows the result list stays empty, but the summary audit record after the
            ' loop is still written.
            If DR.HasRows Then
                Do While DR.Read

                    ' Validate the HMACHash to ensure record integrity
                    If Not Passwordstate.Crypto.ValidateHMACHash(DR.Item("PasswordID").ToString() & DR.Item("PasswordListID").ToString(), DR.Item("GUID")) Then ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    ' The list row is checked separately from the entry: its ID, private flag and
                    ' authentication type are joined and compared with PLGUID. So a changed list
                    ' setting fails here even when the entry row is intact.
                    If Not Passwordstate.Crypto.ValidateHMACHash(DR.Item("PasswordListID") & DR.Item("PrivatePasswordList") & DR.Item("AuthenticationType"), DR.Item("PLGUID")) Then ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)

                    ' The stored permission string is decrypted and passed through
                    ' ExtractPasswordValue. It must split on ':' into at least six parts that
                    ' CBool accepts, or the lookups below throw. For example,
                    ' "True:True:False:False:False:False" allows search and retrieval and nothing
                    ' else.
                    Dim AuthorisedAPICalls As String = ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(DR.Item("PasswordListID")), "AuthorisedAPICalls", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(DR.Item("AuthorisedAPICalls")))).ToString()
                    Dim APICallsArray() As String = AuthorisedAPICalls.Split(":"c)
                    Dim APISearchAllowed As Boolean = CBool(APICallsArray(0))
                    Dim APIPasswordRetrievalAllowed As Boolean = CBool(APICallsArray(1))
                    Dim APIPasswordListUpdatesAllowed As Boolean = CBool(APICallsArray(2))
                    Dim APIPasswordUpdatesAllowed As Boolean = CBool(APICallsArray(3))
                    Dim APIPasswordEditEntryAllowed As Boolean = CBool(APICallsArray(4))
                    Dim APIScriptedHostsAllowed As Boolean = CBool(APICallsArray(5))

                    ' An empty result here means the list has no IP restriction.
                    AllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(DR.Item("APIAllowedIPRanges")))

                    ' Only a non-empty rule set is checked against the caller. A failed check sets
                    ' APIAccessOK to False, and the row is then skipped without an error reply.
                    If AllowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(AllowedIPRanges) Then
                            APIAccessOK = True
                        Else
                            APIAccessOK = False
                        End If
                    Else
                        APIAccessOK = True
                    End If

                    ' These two checks run before the IP and search checks, so a list that demands
                    ' HashType or a reason triggers the reply even for rows that would be skipped
                    ' later. A bit column's ToString gives "True" or "False", which is why it is
                    ' compared with "True".
                    If DR.Item("APIHashRequired").ToString() = "True" And HashType = "" Then ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", DR.Item("PasswordListID").ToString()), True)
                    If DR.Item("APIReasonRequired").ToString() = "True" And MyReason = "" Then ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", DR.Item("PasswordListID").ToString()), True)


                    ' A row is returned only when the caller's IP passes and the list allows
                    ' search. Rows that fail either test are neither added nor audited.
                    If APIAccessOK Then
                        If APISearchAllowed = True Then

                            ' Each settings value must split on ';' into at least eight parts, or
                            ' the (3) and (7) lookups below throw. For example, "a;b;c;6;d;e;f;g"
                            ' gives eight parts, and part 3 is "6".
                            GenericField1Values = DR("GenericField1_Settings").ToString.Split(";"c)
                            GenericField2Values = DR("GenericField2_Settings").ToString.Split(";"c)
                            GenericField3Values = DR("GenericField3_Settings").ToString.Split(";"c)
                            GenericField4Values = DR("GenericField4_Settings").ToString.Split(";"c)
                            GenericField5Values = DR("GenericField5_Settings").ToString.Split(";"c)
                            GenericField6Values = DR("GenericField6_Settings").ToString.Split(";"c)
                            GenericField7Values = DR("GenericField7_Settings").ToString.Split(";"c)
                            GenericField8Values = DR("GenericField8_Settings").ToString.Split(";"c)
                            GenericField9Values = DR("GenericField9_Settings").ToString.Split(";"c)
                            GenericField10Values = DR("GenericField10_Settings").ToString.Split(";"c)

                            ' SystemSettings.CultureInfo must name a culture .NET knows, or this
                            ' throws. Every date in the item is written with that culture's short
                            ' date pattern ("d").
                            Dim thisCultureInfo As New CultureInfo(SystemSettings.CultureInfo)

                            Dim pa As New PasswordsAll()

                            ' Each row gets a new PasswordsAll, so no field values carry over
                            ' between rows.
                            pa.PasswordListID = CInt(DR("PasswordListID"))
                            pa.PasswordList = DR("PasswordList").ToString()
                            pa.TreePath = DR("TreePath").ToString()

                            pa.PasswordID = CInt(DR("PasswordID"))
                            pa.Title = DR("Title").ToString()
                            ' Domain and HostName come from LEFT OUTER JOINs; an entry with no
                            ' domain or host gets "" because DBNull.ToString() is empty.
                            pa.Domain = DR("ADDomainNetBIOS").ToString()
                            pa.HostName = DR("HostName").ToString()
                            pa.UserName = DR("UserName").ToString()
                            pa.Description = DR("Description").ToString()
                            ' An empty or null field is sent as "". When part 3 of the settings is
                            ' "6", the extracted text is converted to Date and sent as a short
                            ' date. Otherwise it is sent as extracted, except that it is blanked
                            ' when the scripted-hosts flag is on and part 3 is "3". Fields 2 to 10
                            ' repeat this pattern with their own settings array.
                            If DR("GenericField1").ToString() <> "" Then
                                If GenericField1Values(3) = "6" Then
                                    ' CDate parses the extracted text with the thread's current
                                    ' culture, so a value it cannot read as a date throws here
                                    ' rather than being sent as text.
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField1").ToString(), "Generic Field 1", GenericField1Values(7)))
                                    pa.GenericField1 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField1 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField1").ToString(), "Generic Field 1", GenericField1Values(7))
                                    ' For example, with settings "a;b;c;3;d;e;f;g" and the sixth
                                    ' permission flag True, this field is sent as "" even though a
                                    ' value was extracted.
                                    If APIScriptedHostsAllowed And GenericField1Values(3) = "3" Then pa.GenericField1 = ""
                                End If
                            Else
                                pa.GenericField1 = ""
                            End If
                            If DR("GenericField2").ToString() <> "" Then
                                If GenericField2Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField2").ToString(), "Generic Field 2", GenericField2Values(7)))
                                    pa.GenericField2 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField2 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField2").ToString(), "Generic Field 2", GenericField2Values(7))
                                    If APIScriptedHostsAllowed And GenericField2Values(3) = "3" Then pa.GenericField2 = ""
                                End If
                            Else
                                pa.GenericField2 = ""
                            End If
                            If DR("GenericField3").ToString() <> "" Then
                                If GenericField3Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField3").ToString(), "Generic Field 3", GenericField3Values(7)))
                                    pa.GenericField3 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField3 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField3").ToString(), "Generic Field 3", GenericField3Values(7))
                                    If APIScriptedHostsAllowed And GenericField3Values(3) = "3" Then pa.GenericField3 = ""
                                End If
                            Else
                                pa.GenericField3 = ""
                            End If
                            If DR("GenericField4").ToString() <> "" Then
                                If GenericField4Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField4").ToString(), "Generic Field 4", GenericField4Values(7)))
                                    pa.GenericField4 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField4 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField4").ToString(), "Generic Field 4", GenericField4Values(7))
                                    If APIScriptedHostsAllowed And GenericField4Values(3) = "3" Then pa.GenericField4 = ""
                                End If
                            Else
                                pa.GenericField4 = ""
                            End If
                            If DR("GenericField5").ToString() <> "" Then
                                If GenericField5Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField5").ToString(), "Generic Field 5", GenericField5Values(7)))
                                    pa.GenericField5 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField5 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField5").ToString(), "Generic Field 5", GenericField5Values(7))
                                    If APIScriptedHostsAllowed And GenericField5Values(3) = "3" Then pa.GenericField5 = ""
                                End If
                            Else
                                pa.GenericField5 = ""
                            End If
                            If DR("GenericField6").ToString() <> "" Then
                                If GenericField6Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField6").ToString(), "Generic Field 6", GenericField6Values(7)))
                                    pa.GenericField6 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField6 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField6").ToString(), "Generic Field 6", GenericField6Values(7))
                                    If APIScriptedHostsAllowed And GenericField6Values(3) = "3" Then pa.GenericField6 = ""
                                End If
                            Else
                                pa.GenericField6 = ""
                            End If
                            If DR("GenericField7").ToString() <> "" Then
                                If GenericField7Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField7").ToString(), "Generic Field 7", GenericField7Values(7)))
                                    pa.GenericField7 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField7 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField7").ToString(), "Generic Field 7", GenericField7Values(7))
                                    If APIScriptedHostsAllowed And GenericField7Values(3) = "3" Then pa.GenericField7 = ""
                                End If
                            Else
                                pa.GenericField7 = ""
                            End If
                            If DR("GenericField8").ToString() <> "" Then
                                If GenericField8Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField8").ToString(), "Generic Field 8", GenericField8Values(7)))
                                    pa.GenericField8 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField8 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField8").ToString(), "Generic Field 8", GenericField8Values(7))
                                    If APIScriptedHostsAllowed And GenericField8Values(3) = "3" Then pa.GenericField8 = ""
                                End If
                            Else
                                pa.GenericField8 = ""
                            End If
                            If DR("GenericField9").ToString() <> "" Then
                                If GenericField9Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField9").ToString(), "Generic Field 9", GenericField9Values(7)))
                                    pa.GenericField9 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField9 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField9").ToString(), "Generic Field 9", GenericField9Values(7))
                                    If APIScriptedHostsAllowed And GenericField9Values(3) = "3" Then pa.GenericField9 = ""
                                End If
                            Else
                                pa.GenericField9 = ""
                            End If
                            If DR("GenericField10").ToString() <> "" Then
                                If GenericField10Values(3) = "6" Then
                                    Dim mydate As Date = CDate(Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField10").ToString(), "Generic Field 10", GenericField10Values(7)))
                                    pa.GenericField10 = mydate.ToString("d", thisCultureInfo)
                                Else
                                    pa.GenericField10 = Common.ExtractGenericFieldValue(CStr(DR("PasswordID")), DR("GenericField10").ToString(), "Generic Field 10", GenericField10Values(7))
                                    If APIScriptedHostsAllowed And GenericField10Values(3) = "3" Then pa.GenericField10 = ""
                                End If
                            Else
                                pa.GenericField10 = ""
                            End If
                            ' A null AccountTypeID from the entry row reads as "" and is sent as
                            ' 0.
                            If DR("AccountTypeID").ToString() = "" Then
                                pa.AccountTypeID = 0
                            Else
                                pa.AccountTypeID = CInt(DR("AccountTypeID").ToString())
                            End If
                            pa.Notes = DR("Notes").ToString()
                            pa.URL = DR("URL").ToString()
                            ' The password is filled only when retrieval is allowed and edit-entry
                            ' is not. With flags "True:True:False:False:False:False" it is filled.
                            ' With "True:True:False:False:True:False" it is "".
                            If APIPasswordRetrievalAllowed = True And APIPasswordEditEntryAllowed = False Then
                                ' The stored bytes go through CheckNullByte, AES_Decrypt and
                                ' ExtractPasswordValue. Only the ComputeHash result for the
                                ' caller's HashType is stored on the item.
                                pa.Password = Passwordstate.Crypto.ComputeHash(Common.ExtractPasswordValue("Passwords", "PasswordID", CStr(DR("PasswordID")), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(DR("Password")))), HashType)
                            Else
                                pa.Password = ""
                            End If
                            ' ExcludePassword is applied last, so it blanks the password whatever
                            ' the list flags allowed.
                            If ExcludePassword = True Then pa.Password = ""

                            ' A null ExpiryDate is sent as ""; any other value is sent as a short
                            ' date in the site culture.
                            If DR("ExpiryDate").ToString <> "" Then
                                Dim mydate As Date = CDate(DR("ExpiryDate"))
                                pa.ExpiryDate = mydate.ToString("d", thisCultureInfo)
                            Else
                                pa.ExpiryDate = ""
                            End If

                            ' CBool needs the column text to be a Boolean string such as "True" or
                            ' "False".
                            pa.AllowExport = CBool(DR("AllowExport").ToString())
                            pa.AccountType = DR("AccountType").ToString()
                            Dim MyPasswordList As String = DR("PasswordList").ToString()

                            ' The item is added before its audit record is written.
                            PasswordListsAll.Add(pa)

                            ' For example, Title "Web", list "Infra", UserName "admin" and an
                            ' empty Description give "...for 'Web' (Infra). (Title = Web, UserName
                            ' = admin)." Empty user names and descriptions are left out of the
                            ' bracket.
                            Dim sAuditMsg As String = "The 'Retrieving all Passwords in all Password Lists' API call was made, resulting in the viewing of the password for '" & DR("Title").ToString() & "' (" & DR("PasswordList").ToString() & "). "
                            Dim sAppend As String = "(Title = " & DR("Title").ToString()
                            If DR("UserName").ToString() <> "" Then sAppend = sAppend + ", UserName = " & DR("UserName").ToString()
                            If DR("Description").ToString() <> "" Then sAppend = sAppend + ", Description = " & DR("Description").ToString()
                            sAuditMsg = sAuditMsg & sAppend & ")."
                            ' The reason is appended only when one was supplied, both here and in
                            ' the summary record.
                            If MyReason <> "" Then sAuditMsg = sAuditMsg + " Reason = " & MyReason & "."
                            ' One record is written per returned entry, with the row's list and
                            ' entry IDs. Skipped rows get none, and PreventAuditing suppresses it.
                            If PreventAuditing = False Then AddAuditing("Password Retrieved", sAuditMsg, CInt(DR("PasswordListID")), CInt(DR("PasswordID")), 2, "", "WebAPI", "Web API", "Account")

                        End If
                    End If
                Loop

            End If

            ' The summary record is written once per call after the loop, with 0 for both IDs,
            ' even when no entry was returned.
            If PreventAuditing = False Then
                Dim sAuditMsg As String = "All Passwords for all Password Lists was retrieved via the API."
                If MyReason <> "" Then sAuditMsg = sAuditMsg + " Reason = " & MyReason & "."
                AddAuditing("Password Retrieved", sAuditMsg, 0, 0, 2, "", "WebAPI", "Web API", "Account")
            End If
            ' The reader is disposed here, before the Using block closes the connection.
            DR.Dispose()
        End Using

        ' The caller receives only the rows that passed every check, in list-name then title
        ' order.
        Return PasswordListsAll
    End Function

End Class
