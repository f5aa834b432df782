' Searches stored password records and returns the matches to a Web API caller as a list of
' SearchPasswordsResults. SearchPasswords builds one SELECT that joins passwords with their list,
' column settings, account type, domain, host and site location, and binds every filter value as a
' parameter. BuildSearchPhrase supplies the word-by-word WHERE fragment, and its parameter names
' must match the ones SearchPasswords binds, index for index. Each row then goes through HMAC
' checks, the list's allowed IP ranges, its hash-type and reason requirements and its API call
' flags before its fields are copied into a result. A row is returned only for the system-wide key
' or a matching list key, and returned rows are audited unless auditing or the password is
' excluded.
Imports System.Net
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Linq
Imports PasswordstateAPI.Passwordstate.Crypto
Imports System.Configuration
Imports System.Globalization


Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Public Methods"

    ''' <summary>
    ''' An empty PasswordListID searches every list. SearchCriteria wrapped in double quotes is
    ''' matched exactly against single columns; otherwise each space-separated word must appear
    ''' somewhere in the record. The returned list keeps the query's title order and can be empty
    ''' when every row is filtered out.
    ''' </summary>
    Public Shared Function SearchPasswords(ByVal PasswordListID As String, ByVal SearchCriteria As String, ByVal APIKey As String, ByVal ExcludePassword As Boolean, ByVal PreventAuditing As Boolean, ByVal SiteID As String, ByVal SiteLocation As String, ByVal MyReason As String, ByVal HashType As String) As IEnumerable(Of SearchPasswordsResults)

        Dim strSQL As String = ""
        ' This flag holds the outcome of the current row's allowed-IP check, not of the HMAC
        ' calls. It is reassigned on every row, so one list's result never carries over to the
        ' next.
        Dim FlagHMACSuccess As Boolean = True
        ' This is reassigned per row from the decrypted column of the row's own list.
        Dim APIAllowedIPRanges As String = ""
        Dim ReturnedResults As New List(Of SearchPasswordsResults)

        ' VB string equality treats Nothing as equal to "", so a missing key takes this branch as
        ' well as an empty one.
        If APIKey = "" Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key. Please check the API Key value has been specified, and is correct."), True)
        End If

        ' Check to see if the API Key is the System Wide API Key
        Dim SystemWideAPIKey As Boolean = ValidateSystemSettingsAPIKey(APIKey)


        Dim ExactStringSearch As Boolean = False
        ' For example, the input "web server" with its quotes sets exact mode and leaves the text
        ' web server. Without the quotes, the two words are searched separately.
        If Left(SearchCriteria, 1) = Chr(34) And Right(SearchCriteria, 1) = Chr(34) Then
            ' This signifies that if the search phrase passed has quotes around the entire phrase (i.e. "Passwordstate Search"), don't treat each word as separate, just search for the whole search phrase
            ExactStringSearch = True
            ' TrimStart and TrimEnd strip every quote at each end, not just one, so ""x"" becomes
            ' x. A lone " passes both tests and trims to an empty string, which is then compared
            ' exactly.
            SearchCriteria = SearchCriteria.TrimStart(Chr(34))
            SearchCriteria = SearchCriteria.TrimEnd(Chr(34))
        End If


        ' Single quotes in the search criteria are kept as they are, because every value is bound as a parameter below

        Dim GenericField1_Settings() As String = {"", "", "", "", "", "", "", ""}
        ' These ten arrays, with the one above, start as eight empty slots. Each is replaced per
        ' row by the split settings column, and only indices 3 and 7 are read.
        Dim GenericField2_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField3_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField4_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField5_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField6_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField7_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField8_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField9_Settings() As String = {"", "", "", "", "", "", "", ""}
        Dim GenericField10_Settings() As String = {"", "", "", "", "", "", "", ""}

        ' The Using block closes the connection even when a later step throws; the reader is
        ' disposed separately near the end.
        Using conn1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn1.Open()

            ' PasswordLists.GUID is aliased PLGUID so it does not clash with the GUID column from
            ' Passwords.*, which the per-row HMAC check reads. PasswordListID comes from several
            ' tables, but the INNER JOIN condition makes the values equal.
            strSQL = "SELECT Passwords.*, AccountTypes.AccountType, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.APIKey, PasswordLists.PrivatePasswordList, PasswordLists.AuthenticationType, PasswordLists.GUID AS PLGUID, PasswordLists.AuthorisedAPICalls, PasswordLists.APIAllowedIPRanges, PasswordListColumnSettings.*, ADDomains.ADDomainNetBIOS, Hosts.HostName "
            strSQL += "FROM [Passwords] "
            strSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            ' Because the WHERE clause tests Passwords and PasswordLists columns, rows with no
            ' password or no list drop out. These outer joins therefore only add columns to
            ' existing password rows.
            strSQL += "FULL OUTER JOIN [PasswordListColumnSettings] ON PasswordListColumnSettings.PasswordListID = Passwords.PasswordListID "
            strSQL += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            strSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            strSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            strSQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Folder entries and deleted passwords are never returned, whatever the other filters
            ' are.
            strSQL += "WHERE (PasswordLists.Folder = 0 ) AND (Passwords.Deleted = 0) "
            ' This tests the global setting, not the key the caller sent, so private lists are
            ' left out of every search while that setting is on.
            If SystemSettings.SystemWideAPIKeyInUse = True Then
                strSQL += "AND (PasswordLists.PrivatePasswordList = 0) "
            End If
            ' This placeholder and the other optional ones are bound further down under the same
            ' conditions. A placeholder without its parameter makes ExecuteReader fail, so each
            ' condition must stay in step.
            If PasswordListID <> "" Then
                strSQL += "AND (Passwords.PasswordListID = @PasswordListID) "
            End If
            ' In exact mode one @SearchCriteria parameter is compared by equality with each
            ' column, so a record matches only when some single column equals the whole phrase.
            If ExactStringSearch = True Then
                strSQL += "AND ((Passwords.Title = @SearchCriteria) OR (Passwords.UserName = @SearchCriteria) OR (Passwords.Description = @SearchCriteria) OR (Passwords.GenericField1 = @SearchCriteria) "
                strSQL += "OR (Passwords.GenericField2 = @SearchCriteria) OR (Passwords.GenericField3 = @SearchCriteria) OR (Passwords.GenericField4 = @SearchCriteria) OR (Passwords.GenericField5 = @SearchCriteria) "
                strSQL += "OR (Passwords.GenericField6 = @SearchCriteria) OR (Passwords.GenericField7 = @SearchCriteria) OR (Passwords.GenericField8 = @SearchCriteria) OR (Passwords.GenericField9 = @SearchCriteria) "
                strSQL += "OR (Passwords.GenericField10 = @SearchCriteria) OR (Passwords.Notes = @SearchCriteria) OR (Passwords.URL = @SearchCriteria) OR (PasswordLists.TreePath = @SearchCriteria) OR (AccountTypes.AccountType = @SearchCriteria) OR (ADDomains.ADDomainNetBIOS = @SearchCriteria) OR (Hosts.HostName = @SearchCriteria)) "
            Else
                ' BuildSearchPhrase names its placeholders @SearchCriteria0, @SearchCriteria1 and
                ' so on. When the criteria are empty or only spaces it returns "", and no text
                ' filter is added.
                Dim SearchPhrase As String = BuildSearchPhrase(SearchCriteria)
                If SearchPhrase <> "" Then
                    strSQL &= "AND (" & SearchPhrase & ") "
                End If
            End If
            If SiteID <> "" Then
                strSQL &= " AND (PasswordLists.SiteID = @SiteID) "
            End If
            If SiteLocation <> "" Then
                ' "Internal" selects lists with no matching SiteLocations row, which the LEFT JOIN
                ' leaves as NULL. Any other value is matched as a substring through LIKE.
                If SiteLocation <> "Internal" Then
                    strSQL &= " AND (SiteLocations.SiteLocation LIKE @SiteLocation) "
                Else
                    strSQL &= " AND (SiteLocations.SiteLocation IS NULL) "
                End If
            End If

            ' The result list is built in this order, so callers receive records sorted by title.
            strSQL &= "ORDER BY Passwords.Title"

            Dim sqlCmd As New SqlCommand(strSQL, conn1)
            ' Parameters are added under exactly the conditions that added their placeholders
            ' above.
            If PasswordListID <> "" Then
                sqlCmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            End If
            If ExactStringSearch = True Then
                sqlCmd.Parameters.AddWithValue("@SearchCriteria", SearchCriteria)
            Else
                ' Split each word up and build parameters for each search creteria, with appropriate wildcards as well
                Dim SplitString() As String = SearchCriteria.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                ' Splitting with the same separator and options as BuildSearchPhrase keeps the
                ' indexes aligned. For example, "web prod" binds @SearchCriteria0 = %web% and
                ' @SearchCriteria1 = %prod%. Characters such as % or _ inside a word keep their
                ' LIKE meaning.
                For i As Integer = 0 To SplitString.Length - 1
                    Dim MyParamName As String = ""
                    MyParamName = "@SearchCriteria" & i.ToString
                    sqlCmd.Parameters.AddWithValue(MyParamName, "%" + SplitString(i) + "%")
                Next
            End If
            If SiteID <> "" Then
                sqlCmd.Parameters.AddWithValue("@SiteID", SiteID)
            End If
            ' "Internal" gets no parameter because its branch uses IS NULL and has no placeholder.
            If SiteLocation <> "" AndAlso SiteLocation <> "Internal" Then
                sqlCmd.Parameters.AddWithValue("@SiteLocation", "%" + SiteLocation + "%")
            End If

            Dim sqlData As SqlDataReader
            sqlData = sqlCmd.ExecuteReader()

            ' When the query matches nothing, a NotFound message is issued instead of reading
            ' rows.
            If sqlData.HasRows Then
                Do While sqlData.Read()

                    ' The row's HMAC input is PasswordID followed by PasswordListID as text. For
                    ' example, IDs 12 and 3 give "123", which is checked against the row's GUID
                    ' bytes.
                    If ValidateHMACHash(sqlData("PasswordID").ToString + sqlData("PasswordListID").ToString, DirectCast(sqlData("GUID"), Byte())) = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' With &, the reader values are turned into text, and a bit column read as
                    ' Boolean becomes "True" or "False". For example, list 3, not private, gives
                    ' text starting "3False", followed by the authentication type. This is checked
                    ' against the list's PLGUID.
                    If ValidateHMACHash(sqlData("PasswordListID") & sqlData("PrivatePasswordList") & sqlData("AuthenticationType"), DirectCast(sqlData("PLGUID"), Byte())) = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' The list's own key is decrypted on every row. It is compared with the
                    ' caller's key only when it is not empty.
                    Dim APIKey_PL As String = AES_Decrypt(CheckNullByte(sqlData("APIKey")))

                    ' Spilt out 6 possible API access methods for checking authorization
                    Dim APICallMethods() As String = ExtractPasswordValue("PasswordLists", "PasswordListID", sqlData("PasswordListID"), "AuthorisedAPICalls", AES_Decrypt(CheckNullByte(sqlData("AuthorisedAPICalls")))).ToString.Split(New Char() {":"c})

                    ' The decrypted setting must have at least six colon-separated parts, each
                    ' acceptable to CBool, for example "True:False:False:False:False:True". Fewer
                    ' parts make the index lookups throw.
                    Dim FlagSearchPasswords As Boolean = CBool(APICallMethods(0)) ' index 0 = Search Passwords API call
                    Dim FlagAPICallMethod1 As Boolean = CBool(APICallMethods(1))
                    Dim FlagAPICallMethod2 As Boolean = CBool(APICallMethods(2))
                    Dim FlagAPICallMethod3 As Boolean = CBool(APICallMethods(3))
                    ' ExcludeNotes controls the Password value further down, not the Notes field,
                    ' which is always copied.
                    Dim ExcludeNotes As Boolean = CBool(APICallMethods(4))
                    ' The blanking it controls applies only to generic fields whose settings index
                    ' 3 is "3".
                    Dim ExcludeGenericFields As Boolean = CBool(APICallMethods(5)) ' index 5 = Call will not return any of the Generic Fields values

                    ' When the list has no ranges set, the IP check below is skipped and the row
                    ' is allowed.
                    APIAllowedIPRanges = AES_Decrypt(CheckNullByte(sqlData("APIAllowedIPRanges")))

                    If APIAllowedIPRanges <> "" Then
                        ' Check Allowed IP Ranges feature for Password List specific API Key
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(APIAllowedIPRanges) = True Then
                            FlagHMACSuccess = True
                        Else
                            FlagHMACSuccess = False
                        End If

                    Else
                        FlagHMACSuccess = True
                    End If
                    ' The Forbidden message is issued only when a single list was requested. In an
                    ' all-list search, a row whose list rejects the IP is just skipped by the
                    ' check at the FlagHMACSuccess test further down.
                    If PasswordListID <> "" And FlagHMACSuccess = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    ' Check to see if HashType specified is required or not
                    If sqlData("APIHashRequired").ToString = "True" And HashType = "" Then
                        ' The column is compared with "True", the text of a Boolean true. The
                        ' requirement is checked per row, so it applies to every list that appears
                        ' in the results.
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", sqlData("PasswordListID").ToString), True)
                    End If

                    ' Check to see if Reason paramater is required or not
                    If sqlData("APIReasonRequired").ToString = "True" And MyReason = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", sqlData("PasswordListID").ToString), True)
                    End If

                    ' Rows whose list rejected the caller's IP produce no result and no audit
                    ' entry.
                    If FlagHMACSuccess = True Then

                        ' Index 0 of the list's API call settings must allow searching; otherwise
                        ' the row is dropped without any message.
                        If FlagSearchPasswords = True Then

                            ' The configured culture decides the short date pattern used for
                            ' date-typed generic fields and the expiry date.
                            Dim oCultureInfo As New CultureInfo(SystemSettings.CultureInfo)
                            Dim oSearchPasswordsResults As New SearchPasswordsResults

                            ' Get all the current settings for the columns first ...
                            GenericField1_Settings = sqlData("GenericField1_Settings").Split(New Char() {";"c})
                            ' Each settings column is split on ';'. Index 3 holds the field type
                            ' code compared below, and index 7 is passed through to
                            ' ExtractGenericFieldValue.
                            GenericField2_Settings = sqlData("GenericField2_Settings").Split(New Char() {";"c})
                            GenericField3_Settings = sqlData("GenericField3_Settings").Split(New Char() {";"c})
                            GenericField4_Settings = sqlData("GenericField4_Settings").Split(New Char() {";"c})
                            GenericField5_Settings = sqlData("GenericField5_Settings").Split(New Char() {";"c})
                            GenericField6_Settings = sqlData("GenericField6_Settings").Split(New Char() {";"c})
                            GenericField7_Settings = sqlData("GenericField7_Settings").Split(New Char() {";"c})
                            GenericField8_Settings = sqlData("GenericField8_Settings").Split(New Char() {";"c})
                            GenericField9_Settings = sqlData("GenericField9_Settings").Split(New Char() {";"c})
                            GenericField10_Settings = sqlData("GenericField10_Settings").Split(New Char() {";"c})

                            ' Now build up the Password List output ...

                            oSearchPasswordsResults.PasswordID = CInt(sqlData("PasswordID"))
                            oSearchPasswordsResults.Title = sqlData("Title").ToString

                            ' These come from LEFT JOINs. For a record with no domain or host, the
                            ' DBNull value turns into "" through ToString.
                            oSearchPasswordsResults.Domain = sqlData("ADDomainNetBIOS").ToString
                            oSearchPasswordsResults.HostName = sqlData("HostName").ToString

                            oSearchPasswordsResults.UserName = sqlData("UserName").ToString
                            oSearchPasswordsResults.Description = sqlData("Description").ToString

                            ' An empty field stays "". Type "6" is converted to Date and written
                            ' in the culture's short date pattern ("d"). Any other type is copied
                            ' as extracted, then blanked when ExcludeGenericFields is set and the
                            ' type is "3".
                            If sqlData("GenericField1").ToString <> "" Then
                                If GenericField1_Settings(3) = "6" Then
                                    ' The value returned by ExtractGenericFieldValue is converted
                                    ' implicitly to Date. It must therefore be date-convertible
                                    ' whenever the field's type is "6".
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField1").ToString, "Generic Field 1", GenericField1_Settings(7))
                                    oSearchPasswordsResults.GenericField1 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField1 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField1").ToString, "Generic Field 1", GenericField1_Settings(7))
                                    If ExcludeGenericFields = True And GenericField1_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField1 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField1 = ""
                            End If

                            ' Fields 2 to 10 repeat the field 1 steps, each with its own settings
                            ' array and label. A change to one block has to be made to all ten.
                            If sqlData("GenericField2").ToString <> "" Then
                                If GenericField2_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField2").ToString, "Generic Field 2", GenericField2_Settings(7))
                                    oSearchPasswordsResults.GenericField2 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField2 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField2").ToString, "Generic Field 2", GenericField2_Settings(7))
                                    If ExcludeGenericFields = True And GenericField2_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField2 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField2 = ""
                            End If

                            If sqlData("GenericField3").ToString <> "" Then
                                If GenericField3_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField3").ToString, "Generic Field 3", GenericField3_Settings(7))
                                    oSearchPasswordsResults.GenericField3 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField3 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField3").ToString, "Generic Field 3", GenericField3_Settings(7))
                                    If ExcludeGenericFields = True And GenericField3_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField3 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField3 = ""
                            End If

                            If sqlData("GenericField4").ToString <> "" Then
                                If GenericField4_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField4").ToString, "Generic Field 4", GenericField4_Settings(7))
                                    oSearchPasswordsResults.GenericField4 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField4 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField4").ToString, "Generic Field 4", GenericField4_Settings(7))
                                    If ExcludeGenericFields = True And GenericField4_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField4 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField4 = ""
                            End If

                            If sqlData("GenericField5").ToString <> "" Then
                                If GenericField5_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField5").ToString, "Generic Field 5", GenericField5_Settings(7))
                                    oSearchPasswordsResults.GenericField5 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField5 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField5").ToString, "Generic Field 5", GenericField5_Settings(7))
                                    If ExcludeGenericFields = True And GenericField5_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField5 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField5 = ""
                            End If

                            If sqlData("GenericField6").ToString <> "" Then
                                If GenericField6_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField6").ToString, "Generic Field 6", GenericField6_Settings(7))
                                    oSearchPasswordsResults.GenericField6 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField6 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField6").ToString, "Generic Field 6", GenericField6_Settings(7))
                                    If ExcludeGenericFields = True And GenericField6_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField6 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField6 = ""
                            End If

                            If sqlData("GenericField7").ToString <> "" Then
                                If GenericField7_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField7").ToString, "Generic Field 7", GenericField7_Settings(7))
                                    oSearchPasswordsResults.GenericField7 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField7 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField7").ToString, "Generic Field 7", GenericField7_Settings(7))
                                    If ExcludeGenericFields = True And GenericField7_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField7 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField7 = ""
                            End If

                            If sqlData("GenericField8").ToString <> "" Then
                                If GenericField8_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField8").ToString, "Generic Field 8", GenericField8_Settings(7))
                                    oSearchPasswordsResults.GenericField8 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField8 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField8").ToString, "Generic Field 8", GenericField8_Settings(7))
                                    If ExcludeGenericFields = True And GenericField8_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField8 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField8 = ""
                            End If

                            If sqlData("GenericField9").ToString <> "" Then
                                If GenericField9_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField9").ToString, "Generic Field 9", GenericField9_Settings(7))
                                    oSearchPasswordsResults.GenericField9 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField9 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField9").ToString, "Generic Field 9", GenericField9_Settings(7))
                                    If ExcludeGenericFields = True And GenericField9_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField9 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField9 = ""
                            End If

                            ' This is the last of the ten identical generic-field blocks.
                            If sqlData("GenericField10").ToString <> "" Then
                                If GenericField10_Settings(3) = "6" Then
                                    Dim MyValue As Date = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField10").ToString, "Generic Field 10", GenericField10_Settings(7))
                                    oSearchPasswordsResults.GenericField10 = MyValue.ToString("d", oCultureInfo)
                                Else
                                    oSearchPasswordsResults.GenericField10 = ExtractGenericFieldValue(sqlData("PasswordID"), sqlData("GenericField10").ToString, "Generic Field 10", GenericField10_Settings(7))
                                    If ExcludeGenericFields = True And GenericField10_Settings(3) = "3" Then
                                        oSearchPasswordsResults.GenericField10 = ""
                                    End If
                                End If
                            Else
                                oSearchPasswordsResults.GenericField10 = ""
                            End If

                            ' A missing account type reads as DBNull, whose text is "", and is
                            ' reported as 0.
                            If sqlData("AccountTypeID").ToString = "" Then
                                oSearchPasswordsResults.AccountTypeID = 0
                            Else
                                oSearchPasswordsResults.AccountTypeID = CInt(sqlData("AccountTypeID").ToString)
                            End If

                            oSearchPasswordsResults.Notes = sqlData("Notes").ToString
                            oSearchPasswordsResults.URL = sqlData("URL").ToString

                            If ExcludeNotes = False Then
                                ' The password is decrypted and then passed through
                                ' ComputeHash with the caller's HashType before being returned
                                ' as Password.
                                oSearchPasswordsResults.Password = ComputeHash(ExtractPasswordValue("Passwords", "PasswordID", sqlData("PasswordID"), "Password", AES_Decrypt(CheckNullByte(sqlData("Password")))), HashType)
                            Else
                                ' With ExcludeNotes set, the password is never decrypted or hashed
                                ' for this row.
                                oSearchPasswordsResults.Password = ""
                            End If

                            ' This check is to determine if we exclude the password record in the output, via the API call, as from PWDSv8.6 it is no longer mandatory to always return the Password
                            If ExcludePassword = True Then
                                ' ExcludePassword is applied after Password is set, so it blanks Password
                                ' regardless of ExcludeNotes.
                                oSearchPasswordsResults.Password = ""
                            End If

                            ' A null expiry date is returned as "". Otherwise it is formatted with
                            ' the same short date pattern as the generic fields.
                            If sqlData("ExpiryDate").ToString <> "" Then
                                Dim MyValue As Date = sqlData("ExpiryDate")
                                oSearchPasswordsResults.ExpiryDate = MyValue.ToString("d", oCultureInfo)
                            Else
                                oSearchPasswordsResults.ExpiryDate = ""
                            End If
                            ' AllowExport is turned into text and then into Boolean, so a bit
                            ' value arrives as "True" or "False".
                            oSearchPasswordsResults.AllowExport = CBool(sqlData("AllowExport").ToString)
                            oSearchPasswordsResults.AccountType = sqlData("AccountType").ToString
                            oSearchPasswordsResults.PasswordList = sqlData("PasswordList").ToString
                            oSearchPasswordsResults.PasswordListID = sqlData("PasswordListID").ToString

                            Dim MyPasswordList As String = sqlData("PasswordList").ToString
                            Dim MyPasswordListID As String = sqlData("PasswordListID").ToString

                            ' This flag records whether the row was actually added. Only added
                            ' rows can be audited.
                            Dim FlagAPIAuth As Boolean = False
                            ' Now add record to the list
                            If SystemWideAPIKey = True Then
                                ' With the system-wide key, every row that passed the checks above
                                ' is returned, whatever the list's own key is.
                                ReturnedResults.Add(oSearchPasswordsResults)
                                FlagAPIAuth = True
                            Else
                                ' A list with no key of its own never returns rows to a caller
                                ' without the system-wide key.
                                If APIKey_PL <> "" Then
                                    ' Only a result of 1 counts as a match. Any other value drops
                                    ' the row without a message.
                                    If ValidateAPIKeyConstruct("PasswordListID", sqlData("PasswordListID").ToString, APIKey, APIKey_PL) = 1 Then
                                        ReturnedResults.Add(oSearchPasswordsResults)
                                        FlagAPIAuth = True
                                    End If
                                End If
                            End If

                            ' Finally add an auditing record for access to API Search
                            If PreventAuditing = False AndAlso (ExcludePassword = False And FlagAPIAuth = True) Then
                                ' The entry names the record title and list, with the caller's
                                ' reason appended when given. Rows returned with ExcludePassword
                                ' set are not audited.
                                Dim MyAuditEvent As String = "The Password record '" & sqlData("Title").ToString & "' from the Password List '" & sqlData("PasswordList").ToString & "' was retrieved via a API search."
                                If MyReason <> "" Then
                                    MyAuditEvent &= " Reason = " & MyReason & "."
                                End If
                                ' The list and password IDs are passed as integers so the entry is
                                ' tied to this exact record; the other arguments are fixed
                                ' literals.
                                AddAuditing("Password Retrieved", MyAuditEvent, CInt(sqlData("PasswordListID")), CInt(sqlData("PasswordID")), 2, "", "WebAPI", "Web API", "Account")
                            End If

                        End If

                    End If

                Loop

            Else
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("Your search for Password records return zero results."), False)
            End If

            ' The reader is disposed before the Using block closes the connection.
            sqlData.Dispose()

        End Using

        ' If every row was filtered out by the HMAC, IP, call-flag or key checks, this list is
        ' empty.
        Return ReturnedResults

    End Function

    Public Shared Function BuildSearchPhrase(ByVal SearchCriteria As String) As String

        Dim FullSQLString As String = ""

        ' The split must match the one in SearchPasswords exactly, or the placeholder indexes and
        ' bound parameters will not line up.
        Dim SplitString() As String = SearchCriteria.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
        ' Split each word up and build parameters for each search creteria, with appropriate wildcards as well
        For i As Integer = 0 To SplitString.Length - 1
            ' Title is the only column not wrapped in ISNULL, so a NULL title makes the whole
            ' concatenation NULL and the LIKE test not true. The single-space separators stop a
            ' word, which has no spaces, from matching across two columns.
            FullSQLString &= "((Passwords.Title + ' ' + ISNULL(Passwords.UserName, '') + ' ' + ISNULL(Passwords.Description, '') + ' ' + ISNULL(Passwords.GenericField1, '') + ' ' + ISNULL(Passwords.GenericField2, '') + ' ' + ISNULL(Passwords.GenericField3, '') + ' ' + ISNULL(Passwords.GenericField4, '') + ' ' + ISNULL(Passwords.GenericField5, '') + ' ' + ISNULL(Passwords.GenericField6, '') + ' ' + ISNULL(Passwords.GenericField7, '') + ' ' "
            FullSQLString &= "+ ISNULL(Passwords.GenericField8, '') + ' ' + ISNULL(Passwords.GenericField9, '') + ' ' + ISNULL(Passwords.GenericField10, '') + ' ' + ISNULL(Passwords.Notes, '') + ' ' + ISNULL(Passwords.URL, '') + ' ' + ISNULL(PasswordLists.TreePath, '') + ' ' + ISNULL(AccountTypes.AccountType, '') + ' ' + ISNULL(ADDomains.ADDomainNetBIOS, '') + ' ' + ISNULL(Hosts.HostName, ''))  LIKE @SearchCriteria" & i.ToString & ")"
            ' AND goes between terms only, so the last term has no trailing connector.
            If i < SplitString.Length - 1 Then
                FullSQLString &= " AND "
            End If
        Next

        ' The result is "" when the criteria hold no words, and the caller then adds no text
        ' filter.
        Return FullSQLString

    End Function

#End Region

End Class
