' Serves a remote agent's heartbeat work over HTTP. Each request names a site; ValidateAPICall
' authenticates it first and returns that site's in-transit key. The GET actions select the
' accounts or hosts whose heartbeat is due, serialise them to JSON, encrypt the JSON with that key
' and return it as hex. The POST actions decrypt the agent's hex-encoded results with the same
' key. They then write each status to the database, audit account checks and push the next
' schedule forward by one day. Either way, the site's progress fields are updated through Common.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Public Class RemoteAgentHeartbeatController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Authenticates a call for SiteID and returns that site's decrypted in-transit key as bytes.
    ''' The key is the shared secret both for the checksum check here and for the payload encryption
    ''' in every action, so every action calls this before touching data.
    ''' </summary>
    Function ValidateAPICall(SiteID As String) As Byte()
        Dim strAgentChecksum, strSQL, strAllowedIPRanges As String
        strAgentChecksum = ""
        strSQL = ""
        strAllowedIPRanges = ""

        ' Stays Nothing when no SiteLocations row matches SiteID, and is then passed on as the key
        ' for the checksum decryption below.
        Dim bytInTransitKey As Byte() = Nothing

        ' An empty SiteID is reported as Unauthorized before the maintenance check or any database
        ' access.
        If SiteID = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No SiteID was specified."), True)
        End If

        Common.CheckMaintenanceMode()

        ' Get the InTransit Key from the database
        Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConn.Open()

            Dim sqlCmd As New SqlCommand
            strSQL = "SELECT SiteID, InTransitKey, AllowedIPRanges "
            strSQL = strSQL & "FROM [SiteLocations] "
            strSQL = strSQL & "WHERE (SiteID = @SiteID)"

            Dim iCmd As New SqlCommand(strSQL, sqlConn)
            iCmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim iDr As SqlDataReader = iCmd.ExecuteReader()
            ' If more than one row matched, each Read overwrites both values, so the last row's
            ' key and ranges are the ones used.
            If iDr.HasRows Then
                While iDr.Read
                    ' The stored key is AES-decrypted to a hex string and then turned into raw
                    ' bytes, e.g. the hex text "0A1B" becomes the two bytes 0x0A, 0x1B.
                    bytInTransitKey = Passwordstate.Crypto.ToHexBytes(Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(iDr.Item("InTransitKey"))))
                    ' The allowed ranges are stored encrypted too; a NULL column goes through
                    ' Common.CheckNullByte before decryption.
                    strAllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(iDr.Item("AllowedIPRanges")))
                End While
            End If
        End Using

        ' The agent must send an APIChecksum header. When several values are present, only the
        ' first is read.
        If Request.Headers.Contains("APIChecksum") = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - No APIChecksum Header was found.", New Object() {}), True)
        Else
            strAgentChecksum = Request.Headers.GetValues("APIChecksum").FirstOrDefault()
        End If

        ' Check if Allowed IP Ranges were specified for the Remote Site Location, and if so, is the calling IP Address in the allowed range
        Dim blnIsValidIP As Boolean = True

        ' An empty range list, including the case where no site row was found, skips the IP
        ' restriction and leaves the call allowed.
        If strAllowedIPRanges <> "" Then
            If Common.IsIpAddressValidForSiteLocation(strAllowedIPRanges) = True Then
                blnIsValidIP = True
            Else
                blnIsValidIP = False
            End If
        Else
            blnIsValidIP = True
        End If

        If blnIsValidIP = False Then
            ' No need for auditing here, as this would have been already performed within function "IsIpAddressValidForSiteLocation" above
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address for Remote Site Location was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' Now time to check the checksum to validate this was authorised call
        Dim strAgentChecksumMatch As String
        strAgentChecksumMatch = ""
        ' The agent proves it holds the key by encrypting its own SiteID. For example, site "5"
        ' sends hex ciphertext that must decrypt with this site's key back to exactly "5", or the
        ' call is rejected as Unauthorized.
        strAgentChecksumMatch = Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(strAgentChecksum), bytInTransitKey)

        If SiteID <> strAgentChecksumMatch Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred validating the Remote Agent call for ValidateAPICall() - Checksum did not match.", New Object() {}), True)
        End If

        ' Callers keep this key to decrypt request bodies and encrypt responses for the same site.
        Return bytInTransitKey

    End Function

    ' GET API/RemoteAgentHeartbeat/Accounts
    <ActionName("Accounts")>
    Function GetAccountHeartbeats(ByVal id As String) As HttpResponseMessage
        ' Returns the accounts at this site whose heartbeat check is due, with decrypted
        ' credentials and connection details, as an encrypted hex JSON table.
        Dim strSQL, strSiteID As String
        strSQL = ""
        strSiteID = id

        Dim bytInTransitKey As Byte() = Nothing

        ' Authentication runs before the table is built or the database is queried.
        bytInTransitKey = ValidateAPICall(strSiteID)

        Dim dt As New DataTable
        dt = New DataTable
        ' Columns are added in the exact order the values are passed to dt.Rows.Add below. That
        ' call fills by position, so a new column needs its value at the same index.
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("CombinedTreePath")
        dt.Columns.Add("AccountType")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Password")
        dt.Columns.Add("ScriptID")
        dt.Columns.Add("ADDomainNetBIOS")
        dt.Columns.Add("FQDN")
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostName")
        dt.Columns.Add("SQLInstanceName")
        dt.Columns.Add("DatabasePortNumber")
        dt.Columns.Add("RemoteConnectionPortNumber")
        dt.Columns.Add("Title")
        dt.Columns.Add("URL")
        dt.Columns.Add("GenericField1")
        dt.Columns.Add("GenericField2")
        dt.Columns.Add("GenericField3")
        dt.Columns.Add("GenericField4")
        dt.Columns.Add("GenericField5")
        dt.Columns.Add("GenericField6")
        dt.Columns.Add("GenericField7")
        dt.Columns.Add("GenericField8")
        dt.Columns.Add("GenericField9")
        dt.Columns.Add("GenericField10")
        dt.Columns.Add("PrivilegedAccountUserName")
        dt.Columns.Add("PrivilegedAccountPassword")
        dt.Columns.Add("EnablePassword")
        dt.Columns.Add("KeyType")
        dt.Columns.Add("PassPhrase")
        dt.Columns.Add("PrivateKey")
        dt.Columns.Add("LDAP")
        dt.Columns.Add("Inbuilt")

        Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConn.Open()

            Dim sqlCmd As New SqlCommand
            ' DISTINCT and the wildcard selects pull in every Passwords and
            ' PasswordListColumnSettings column. These include the GenericFieldN_Settings,
            ' ValidatewithPrivAccount and ValidationScriptID values read per row below.
            strSQL = "SELECT DISTINCT Passwords.*, PasswordListColumnSettings.*, AccountTypes.AccountType, PasswordLists.PasswordList, PasswordLists.TreePath, ValidationScripts.ScriptName, ValidationScripts.Inbuilt, ADDomains.ADDomainNetBIOS, ADDomains.FQDN, ADDomains.LDAP, "
            strSQL = strSQL & "Hosts.HostID, Hosts.HostName, Hosts.HostType, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber, PrivilegedAccounts.UserName As PrivilegedAccountUserName, PrivilegedAccounts.Password AS PrivilegedAccountPassword, PrivilegedAccounts.EnablePassword, PrivilegedAccounts.KeyType, PrivilegedAccounts.PassPhrase, PrivilegedAccounts.PrivateKey "
            strSQL = strSQL & "FROM [Passwords] "
            strSQL = strSQL & "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            strSQL = strSQL & "FULL OUTER JOIN [PasswordListColumnSettings] ON Passwords.PasswordListID = PasswordListColumnSettings.PasswordListID "
            ' Both INNER JOINs drop any password whose validation script or password list row does
            ' not exist.
            strSQL = strSQL & "INNER JOIN [ValidationScripts] ON ValidationScripts.ScriptID = Passwords.ValidationScriptID "
            strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQL = strSQL & "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            strSQL = strSQL & "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            strSQL = strSQL & "LEFT OUTER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = Passwords.PrivilegedAccountID "
            ' These filters all test Passwords or PasswordLists columns, which are NULL on rows
            ' the FULL OUTER JOINs add without a password. A comparison with NULL is not true, so
            ' such rows never pass. Only due, undeleted, heartbeat-enabled passwords that have a
            ' script and belong to this site's lists are returned.
            strSQL = strSQL & "WHERE (Passwords.NextAgentSchedule <= GetDate()) AND ((Passwords.Deleted = 0) AND (Passwords.ValidationScriptID <> '0') AND (Passwords.HeartbeatEnabled = 1) AND (PasswordLists.SiteID = @SiteID)) "
            ' Rows reach the agent grouped by account type name.
            strSQL = strSQL & "ORDER BY AccountTypes.AccountType "

            sqlCmd = New SqlCommand(strSQL, sqlConn)
            sqlCmd.Parameters.AddWithValue("@SiteID", strSiteID)
            Dim sqlDR As SqlDataReader = sqlCmd.ExecuteReader()

            ' With no due accounts, the table stays empty but is still encrypted and returned, and
            ' the progress fields are not touched.
            If sqlDR.HasRows Then

                While sqlDR.Read

                    Dim arrGenericField1 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField2 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField3 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField4 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField5 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField6 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField7 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField8 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField9 As String() = New String() {"", "", "", "", "", "", "", ""}
                    Dim arrGenericField10 As String() = New String() {"", "", "", "", "", "", "", ""}

                    ' Each settings string is split on ";" and element 7, the eighth part, is
                    ' passed on. For example, "a;b;c;d;e;f;g;h" gives "h". A string with fewer
                    ' than eight parts makes the index below throw IndexOutOfRangeException.
                    arrGenericField1 = sqlDR.Item("GenericField1_Settings").ToString().Split(";")
                    arrGenericField2 = sqlDR.Item("GenericField2_Settings").ToString().Split(";")
                    arrGenericField3 = sqlDR.Item("GenericField3_Settings").ToString().Split(";")
                    arrGenericField4 = sqlDR.Item("GenericField4_Settings").ToString().Split(";")
                    arrGenericField5 = sqlDR.Item("GenericField5_Settings").ToString().Split(";")
                    arrGenericField6 = sqlDR.Item("GenericField6_Settings").ToString().Split(";")
                    arrGenericField7 = sqlDR.Item("GenericField7_Settings").ToString().Split(";")
                    arrGenericField8 = sqlDR.Item("GenericField8_Settings").ToString().Split(";")
                    arrGenericField9 = sqlDR.Item("GenericField9_Settings").ToString().Split(";")
                    arrGenericField10 = sqlDR.Item("GenericField10_Settings").ToString().Split(";")

                    Dim strCombinedTreePath As String = ""

                    ' Joins the list's folder path and list name without doubling the root
                    ' separator. TreePath "\" with list "Servers" gives "\Servers", while "\IT"
                    ' gives "\IT\Servers".
                    If sqlDR.Item("TreePath").ToString() = "\" Then
                        strCombinedTreePath = sqlDR.Item("TreePath").ToString() & sqlDR.Item("PasswordList").ToString()
                    Else
                        strCombinedTreePath = sqlDR.Item("TreePath").ToString() & "\" & sqlDR.Item("PasswordList").ToString()
                    End If

                    Dim strPriviledgedAccountUN As String = ""
                    Dim strPrivilegedAccountPW As String = ""
                    Dim strPrivilegedAccountEnablePW As String = ""
                    Dim strKeyType As String = ""
                    Dim strPassPhrase As String = ""
                    Dim strPrivateKey As String = ""

                    ' The stored password is AES-decrypted, and that text plus the table, key and
                    ' column names go to Common.ExtractPasswordValue. Its return value is what the
                    ' agent receives.
                    Dim strPW As String = Common.ExtractPasswordValue("Passwords", "PasswordID", sqlDR.Item("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlDR.Item("Password"))))

                    ' Privileged-account values are only filled when the flag's text is "True".
                    ' Otherwise the six fields go out as empty strings, whatever the join
                    ' returned.
                    If sqlDR.Item("ValidatewithPrivAccount").ToString() = "True" Then
                        strPriviledgedAccountUN = CStr(sqlDR.Item("PrivilegedAccountUserName").ToString())
                        strPrivilegedAccountPW = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlDR.Item("PrivilegedAccountPassword")))
                        strPrivilegedAccountEnablePW = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlDR.Item("EnablePassword")))
                        strKeyType = sqlDR.Item("KeyType").ToString()
                        strPassPhrase = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlDR.Item("PassPhrase")))
                        strPrivateKey = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlDR.Item("PrivateKey")))
                    End If

                    ' Exactly 34 values for the 34 columns, in column order. ScriptID receives
                    ' ValidationScriptID, and each generic field value is resolved through
                    ' Common.ExtractGenericFieldValue using element 7 of its settings.
                    dt.Rows.Add(sqlDR.Item("PasswordID"), _
                                sqlDR.Item("PasswordListID"), _
                                strCombinedTreePath, _
                                sqlDR.Item("AccountType").ToString(), _
                                sqlDR.Item("UserName").ToString(), _
                                strPW, _
                                sqlDR.Item("ValidationScriptID").ToString(), _
                                sqlDR.Item("ADDomainNetBIOS"), _
                                sqlDR.Item("FQDN").ToString(), _
                                sqlDR.Item("HostID").ToString(), _
                                sqlDR.Item("HostName").ToString(), _
                                sqlDR.Item("SQLInstanceName").ToString(), _
                                sqlDR.Item("DatabasePortNumber").ToString(), _
                                sqlDR.Item("RemoteConnectionPortNumber").ToString(), _
                                sqlDR.Item("Title").ToString(), _
                                sqlDR.Item("URL").ToString(), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField1").ToString(), "Generic Field 1", arrGenericField1(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField2").ToString(), "Generic Field 2", arrGenericField2(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField3").ToString(), "Generic Field 3", arrGenericField3(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField4").ToString(), "Generic Field 4", arrGenericField4(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField5").ToString(), "Generic Field 5", arrGenericField5(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField6").ToString(), "Generic Field 6", arrGenericField6(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField7").ToString(), "Generic Field 7", arrGenericField7(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField8").ToString(), "Generic Field 8", arrGenericField8(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField9").ToString(), "Generic Field 9", arrGenericField9(7)), _
                                Common.ExtractGenericFieldValue(sqlDR.Item("PasswordID"), sqlDR.Item("GenericField10").ToString(), "Generic Field 10", arrGenericField10(7)), _
                                strPriviledgedAccountUN, _
                                strPrivilegedAccountPW, _
                                strPrivilegedAccountEnablePW, _
                                strKeyType, _
                                strPassPhrase, _
                                strPrivateKey, _
                                sqlDR.Item("LDAP"), _
                                sqlDR.Item("Inbuilt").ToString())

                End While

                ' Runs once after all rows are read, with True and no elapsed time, and only when
                ' at least one row was found.
                Common.UpdateSiteLocationProgressFields(strSiteID, True, "Account Heartbeat", "")

            End If

            sqlDR.Close()
            sqlCmd.Dispose()

        End Using

        ' Now serialise the data table and return it in the response back to the SMS
        Dim strJson As String
        ' The whole table becomes JSON, is encrypted with the site's key and is hex-encoded, so
        ' the response body is plain hex text.
        strJson = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(Newtonsoft.Json.JsonConvert.SerializeObject(dt), bytInTransitKey))

        dt.Dispose()

        Return New HttpResponseMessage(HttpStatusCode.OK) With {
            .Content = New StringContent(strJson)
        }

    End Function

    ' POST API/RemoteAgentHeartbeat/Accounts/:id
    <ActionName("Accounts")>
    Function PostAccountHearbeats(<FromUri()> ByVal id As String, <FromBody()> Result As AgentPostResults) As HttpResponseMessage
        ' Accepts the agent's account heartbeat results for a site and records each one through
        ' UpdateHeartbeatStatusForAccount.
        Dim strSiteID As String = ""
        strSiteID = id

        Dim bytInTransitKey As Byte() = Nothing

        ' Validation runs outside the Try, so its failures do not produce the 500 response built
        ' in the Catch below.
        bytInTransitKey = ValidateAPICall(strSiteID)

        Try

            Dim strDecryptedResult As String
            ' Result.EncryptedData is hex ciphertext made with the same key used for the GET
            ' response.
            strDecryptedResult = Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(Result.EncryptedData), bytInTransitKey)

            Dim dt As New DataTable
            dt = New DataTable
            dt.Columns.Add("PasswordID").DataType = GetType(Integer)
            dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
            dt.Columns.Add("UserName")
            dt.Columns.Add("CombinedTreePath")
            dt.Columns.Add("HeartbeatStatus")
            dt.Columns.Add("ScriptResults")
            dt.Columns.Add("HostID")
            dt.Columns.Add("HostName")
            dt.Columns.Add("AccountType")
            dt.Columns.Add("UnknownError")
            ' The deserialised table replaces the one defined above, so its columns come from the
            ' agent's JSON. Every column named in the loop must be present there.
            dt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(strDecryptedResult)

            For Each dr As DataRow In dt.Rows

                ' The UnknownError text is converted to Boolean when passed, so "True"/"False" are
                ' accepted. Text that cannot convert throws and ends in the 500 response.
                UpdateHeartbeatStatusForAccount(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), dr("HeartBeatStatus").ToString(), dr("ScriptResults").ToString(), dr("HostID").ToString(), dr("HostName").ToString(), dr("AccountType").ToString(), dr("UnknownError").ToString(), strSiteID)

            Next

            ' Called with False and the agent's reported elapsed time once every row has been
            ' written.
            Common.UpdateSiteLocationProgressFields(strSiteID, False, "Account Heartbeat", Result.ElapsedTime)

            dt.Dispose()

        Catch ex As Exception
            ' Any failure during decryption, deserialisation or the updates returns 500 with the
            ' exception message in the reason phrase. Rows already processed stay updated.
            Dim resp As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.InternalServerError)
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp
        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function

    ''' <summary>
    ''' Stores one account's heartbeat outcome, advances its schedule and writes an audit entry. The
    ''' entry's wording and host depend on the account type.
    ''' </summary>
    Public Shared Sub UpdateHeartbeatStatusForAccount(ByVal PasswordID As String, ByVal PasswordListID As String, ByVal UserName As String, ByVal CombinedTreePath As String, ByVal HeartBeatStatus As String, ByVal ScriptResults As String, ByVal HostID As String, ByVal HostName As String, ByVal AccountType As String, ByVal UnknownError As Boolean, ByVal SiteID As String)

        Dim strSQL As String = ""

        ' OLE DB needs a provider, so SQLNCLI11 is prefixed to the shared connection string.
        Using oleDbConn As New OleDbConnection("Provider=SQLNCLI11;" + System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Advancing from the old schedule, not from now, keeps the time of day. A check due
            ' Monday 09:00 moves to Tuesday 09:00, while one overdue by three days is still
            ' overdue after this update and is picked up again.
            strSQL = "UPDATE [Passwords] SET HeartbeatStatus = ?, HeartbeatPoll = ?, NextAgentSchedule = DATEADD(day,1,NextAgentSchedule) WHERE (PasswordID = ?)"
            Dim oleDbCmd As New OleDbCommand(strSQL, oleDbConn)

            ' OLE DB parameters are matched by position to the ? markers, not by name. The three
            ' AddWithValue calls must stay in the order status, poll time, PasswordID.
            oleDbCmd.Parameters.AddWithValue("HeartbeatStatus", HeartBeatStatus)

            ' The poll time is only set when no unknown error was reported; otherwise
            ' HeartbeatPoll is cleared to NULL.
            If UnknownError = "False" Then
                oleDbCmd.Parameters.AddWithValue("HeartBeatPoll", Common.GetCurrentDateTime())
            Else
                oleDbCmd.Parameters.AddWithValue("HeartBeatPoll", DBNull.Value)
            End If

            oleDbCmd.Parameters.AddWithValue("PasswordID", PasswordID)

            ' The connection opens only after the command is fully built, and the update completes
            ' before auditing starts.
            oleDbConn.Open()
            oleDbCmd.ExecuteNonQuery()
            oleDbConn.Close()
            oleDbCmd.Dispose()

        End Using

        ' Add Auditing here
        If AccountType = "Active Directory" Then

            ' Success needs the status text to equal "True" exactly. Any other value, including an
            ' empty one, is audited as a failure with the script output appended.
            If HeartBeatStatus = "True" Then
                ' Active Directory entries name no host and pass "0" as the host ID.
                Common.AddAuditingForAgent("Password Validation Successful", _
                                            "A scheduled Account Heartbeat check successfully validated the password for the Active Directory account " & UserName & " (" & CombinedTreePath & ").", _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            "0", _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)

            Else

                Common.AddAuditingForAgent("Password Validation Failed", _
                                            "A scheduled Account Heartbeat check failed to validated the password for the Active Directory account " & UserName & " (" & CombinedTreePath & "). Error = " & ScriptResults, _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            "0", _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)

            End If

        ElseIf AccountType = "Office 365" Or AccountType = "Azure Active Directory" Then

            ' Office 365 and Azure Active Directory entries also pass "0" as the host ID, but
            ' include the account type in the message.
            If HeartBeatStatus = "True" Then
                Common.AddAuditingForAgent("Password Validation Successful", _
                                            "A scheduled Account Heartbeat check successfully validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "'.", _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            "0", _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)
            Else

                Common.AddAuditingForAgent("Password Validation Failed", _
                                            "A scheduled Account Heartbeat check failed to validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "'. Error = " & ScriptResults, _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            "0", _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)

            End If
        Else

            ' Every other account type is audited against the host that ran the check, using its
            ' HostID and HostName.
            If HeartBeatStatus = "True" Then
                Common.AddAuditingForAgent("Password Validation Successful", _
                                            "A scheduled Account Heartbeat check successfully validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "' on Host " & HostName & ".", _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            HostID, _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)
            Else

                Common.AddAuditingForAgent("Password Validation Failed", _
                                            "A scheduled Account Heartbeat check failed to validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "' on Host " & HostName & ". Error = " & ScriptResults, _
                                            PasswordListID, _
                                            PasswordID, _
                                            2, _
                                            HostID, _
                                            "WebAPI", _
                                            "Web API", _
                                            "Account", _
                                            SiteID)

            End If

        End If

    End Sub

    ' GET API/RemoteAgentHeartbeat/Hosts
    <ActionName("Hosts")>
    Function GetHostHeartbeats(ByVal id As String) As HttpResponseMessage
        ' Returns this site's due, non-folder hosts as an encrypted hex JSON table of ID, name and
        ' remote connection port.
        Dim strSQL, strSiteID As String
        strSQL = ""
        strSiteID = id

        Dim bytInTransitKey As Byte() = Nothing

        bytInTransitKey = ValidateAPICall(strSiteID)


        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("HostID").DataType = GetType(Integer)
        dt.Columns.Add("HostName")
        dt.Columns.Add("RemoteConnectionPortNumber")


        Using sqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConn.Open()

            Dim sqlCmd As New SqlCommand
            strSQL = "SELECT HostID, HostName, RemoteConnectionPortNumber "
            strSQL = strSQL & "FROM [Hosts] "
            ' Only rows whose schedule has passed by the database server's clock, that are not
            ' folders and that belong to the calling site are sent.
            strSQL = strSQL & "WHERE (Hosts.NextAgentSchedule <= GetDate()) AND (Hosts.Folder = 0) AND (Hosts.SiteID = @SiteID) "

            sqlCmd = New SqlCommand(strSQL, sqlConn)
            sqlCmd.Parameters.AddWithValue("@SiteID", strSiteID)
            Dim sqlDR As SqlDataReader = sqlCmd.ExecuteReader()

            ' No due hosts means an empty encrypted table and no progress update.
            If sqlDR.HasRows Then

                While sqlDR.Read

                    ' Values fill HostID, HostName and RemoteConnectionPortNumber by position.
                    dt.Rows.Add(sqlDR.Item("HostID"), _
                                sqlDR.Item("HostName"), _
                                sqlDR.Item("RemoteConnectionPortNumber").ToString())

                End While

                ' Marks the host heartbeat run for the site with True and no elapsed time, only
                ' when hosts were found.
                Common.UpdateSiteLocationProgressFields(strSiteID, True, "Host Heartbeat", "")

            End If

            sqlDR.Close()
            sqlCmd.Dispose()

        End Using

        ' Now serialise the data table and return it in the response back to the SMS
        Dim strJson As String = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_Agent(Newtonsoft.Json.JsonConvert.SerializeObject(dt), bytInTransitKey))

        dt.Dispose()

        Return New HttpResponseMessage(HttpStatusCode.OK) With {
            .Content = New StringContent(strJson)
        }

    End Function

    ' POST API/RemoteAgentHeartbeat/Hosts/:id
    <ActionName("Hosts")>
    Function PostHostHearbeats(<FromUri()> ByVal id As String, <FromBody()> Result As AgentPostResults) As HttpResponseMessage
        ' Accepts the agent's host heartbeat results and records success or failure for each host.
        Dim strSiteID As String = ""
        strSiteID = id

        Dim bytInTransitKey As Byte() = Nothing

        bytInTransitKey = ValidateAPICall(strSiteID)

        Try

            Dim strDecryptedResult As String
            strDecryptedResult = Passwordstate.Crypto.AES_Decrypt_Agent(Passwordstate.Crypto.ToHexBytes(Result.EncryptedData), bytInTransitKey)

            Dim dt As New DataTable
            dt = New DataTable
            dt.Columns.Add("HostID").DataType = GetType(Integer)
            dt.Columns.Add("Results")
            ' The deserialised table replaces the one defined above, so HostID and Results must
            ' exist in the agent's JSON.
            dt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(strDecryptedResult)

            For Each dr As DataRow In dt.Rows

                ' Only the exact text "Success" counts as success; every other value records a
                ' failed heartbeat.
                If dr("Results") = "Success" Then
                    ReportSuccessfulHeartbeat(dr("HostID").ToString())
                Else
                    ReportFailedHeartbeat(dr("HostID").ToString())
                End If

            Next

            ' Called once after all hosts are written, with False and the agent's elapsed time.
            Common.UpdateSiteLocationProgressFields(strSiteID, False, "Host Heartbeat", Result.ElapsedTime)

            dt.Dispose()

        Catch ex As Exception
            ' Errors inside the Try become a 500 whose reason phrase carries the exception
            ' message.
            Dim resp As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.InternalServerError)
            resp.ReasonPhrase = "Message = '" & ex.Message.ToString() & "'."
            Return resp
        End Try

        Return Request.CreateResponse(HttpStatusCode.OK)

    End Function

    ''' <summary>
    ''' Records a successful host heartbeat and pushes the host's next schedule forward one day.
    ''' </summary>
    Public Shared Sub ReportSuccessfulHeartbeat(ByVal HostID As String)
        Dim strSQL As String = ""

        Using oleDbConn As New OleDbConnection("Provider=SQLNCLI11;" + System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' HeartbeatSuccess and HeartbeatPoll both take the database server's current time,
            ' while NextAgentSchedule moves one day from its previous value.
            strSQL = "UPDATE [Hosts] SET HeartbeatStatus = 1, HeartbeatSuccess = GetDate(), HeartbeatPoll = GetDate(), NextAgentSchedule = DATEADD(day,1,NextAgentSchedule) WHERE (HostID = ?)"
            Dim oleDbCmd As New OleDbCommand(strSQL, oleDbConn)

            oleDbCmd.Parameters.AddWithValue("HostID", HostID)

            oleDbConn.Open()
            oleDbCmd.ExecuteNonQuery()
            oleDbConn.Close()
            oleDbCmd.Dispose()

        End Using
    End Sub

    ''' <summary>
    ''' Records a failed host heartbeat and pushes the host's next schedule forward one day.
    ''' </summary>
    Public Shared Sub ReportFailedHeartbeat(ByVal HostID As String)
        Dim strSQL As String = ""

        Using oleDbConn As New OleDbConnection("Provider=SQLNCLI11;" + System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' HeartbeatSuccess is left unchanged, so it keeps the time of the last successful
            ' check while the status drops to 0.
            strSQL = "UPDATE [Hosts] SET HeartbeatStatus = 0, HeartbeatPoll = GetDate(), NextAgentSchedule = DATEADD(day,1,NextAgentSchedule) WHERE (HostID = ?)"
            Dim oleDbCmd As New OleDbCommand(strSQL, oleDbConn)

            oleDbCmd.Parameters.AddWithValue("HostID", HostID)

            oleDbConn.Open()
            oleDbCmd.ExecuteNonQuery()
            oleDbConn.Close()
            oleDbCmd.Dispose()

        End Using
    End Sub

End Class
