Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.ServiceModel
Imports PasswordstateAPI.Passwordstate
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Configuration

Partial Public Class Common
    Inherits ApiController

    ''' <summary>
    ''' Searches password records with the given criteria. Only rows that pass the integrity, IP,
    ''' permission and API-key checks are returned, and each returned row is audited unless
    ''' PreventAuditing or ExcludePassword is set.
    ''' </summary>
    Public Shared Function SearchPasswordsByCriteria(PasswordListID As String, SearchCriteria As SearchPasswordsCriteria, APIKey As String, ExcludePassword As Boolean, PreventAuditing As Boolean, SiteID As String, SiteLocation As String, MyReason As String, HashType As String) As IEnumerable(Of SearchPasswordsResults)
        ' The statement is built in three passes that must keep this order: the fixed SELECT,
        ' joins and base filters; then the caller's criteria as one parenthesised group; then the
        ' list, site and location filters followed by ORDER BY. Every @name written into the text
        ' has a matching AddWithValue call further down, guarded by the same test, so a term and
        ' its parameter are added or skipped together.
        Dim StrSqlStatement As String = ""
        ' Collects one term per supplied criterion, each followed by a space, the joiner and a
        ' space, for example "(Passwords.Title LIKE @Title) OR ". When no criterion is supplied it
        ' stays empty and no user group is added. The query then returns every non-folder,
        ' non-deleted record that the list, site and location filters allow.
        Dim WhereClauseStatement As String = ""
        ' Overwritten for every row from that row's own list setting, in both branches of the
        ' check inside the loop, so the True set here never carries from one row to the next.
        Dim IPRangeAuthorised As Boolean = True
        ' Holds the decrypted allowed-range text of the row currently being read, and is replaced
        ' on each pass of the loop.
        Dim AllowedIPRanges As String = ""
        ' Declared at method level because they link two stages. BuildExpiryDateRangeClause fills
        ' them through its ByRef argument while the SQL text is built, and the binding stage reads
        ' them afterwards to decide whether @ExpiryDateRangeStart and @ExpiryDateRangeEnd are
        ' bound.
        Dim ExpiryDateRangeStart As String = ""
        Dim ExpiryDateRangeEnd As String = ""

        ' Filled only by the API-key branch near the end of the loop and returned as is. A search
        ' whose rows all fail the IP, permission or key checks therefore returns an empty list.
        Dim SearchPasswordsResultsList As New List(Of SearchPasswordsResults)
        ' SearchCriteria is dereferenced here without a Nothing test, so a call with no criteria
        ' object raises a NullReferenceException before any other check runs. The joiner keeps the
        ' caller's casing, so "and" or "And" is written into the SQL as given, which SQL Server
        ' accepts because its keywords are case-insensitive.
        Dim Criteria As String = SearchCriteria.AndOr
        ' Criteria is put straight into the SQL text, so only OR or AND (in any case) are kept.
        ' Any other value, including none, becomes OR.
        If UCase(Criteria) <> "OR" AndAlso UCase(Criteria) <> "AND" Then
            ' Falling back to OR means an unrecognised AndOr value widens the search to records
            ' that match any single criterion rather than narrowing it.
            Criteria = "OR"
        End If


        ' An empty API key is rejected before any database work.
        If APIKey = "" Then
            ' Only emptiness is tested here. Whether the key is valid is decided per row near the
            ' end of the loop, either by the system-wide result below or by
            ' ValidateAPIKeyConstruct against the list's own decrypted key. Every failure in this
            ' method passes True as the last argument, while the zero-results message passes
            ' False.
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key. Please check the API Key value has been specified, and is correct."), True)
        End If

        ' Checked once before the loop. The result is compared to the string "True" for each row.
        Dim CheckSystemwideAPIKey = ValidateSystemSettingsAPIKey(APIKey)

        ' Eight elements cover the indexes 0 to 7 read below. Each row replaces these arrays with
        ' its own list settings.
        Dim csr_Password_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_Username_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_Description_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_Notes_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField1_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField2_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField3_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField4_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField5_SplitValues() As String = {"", "", "", "", "", "", "", ""}
        Dim csr_GenericField6_SplitValues() As String = {"", "", "", "", "", "", "", ""}

        ' The connection string is read by name from the application configuration on each call.
        ' The Using block closes the connection when the method leaves, including when a later
        ' step raises an exception.
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            StrSqlStatement = "SELECT "
            StrSqlStatement = StrSqlStatement + "Passwords.*, AccountTypes.AccountType, "
            ' PasswordListID is selected from PasswordLists here and also arrives through
            ' Passwords.* and PasswordListColumnSettings.*. A lookup by name on the reader returns
            ' the first matching column, which is the one from Passwords.*. The INNER JOIN makes
            ' it equal to the PasswordLists value anyway.
            StrSqlStatement = StrSqlStatement + "PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.APIKey, PasswordLists.AuthorisedAPICalls, PasswordLists.APIAllowedIPRanges, "
            StrSqlStatement = StrSqlStatement + "PasswordListColumnSettings.*, "
            StrSqlStatement = StrSqlStatement + "ADDomains.ADDomainNetBIOS, Hosts.HostName, "
            StrSqlStatement = StrSqlStatement + "PasswordLists.PrivatePasswordList, PasswordLists.AuthenticationType, "
            ' The alias keeps the list's GUID apart from any GUID column brought in by the
            ' wildcard selections. rdr("GUID") resolves to the first column named GUID in the
            ' select list, while PLGUID is the value read for the list-level HMAC check.
            StrSqlStatement = StrSqlStatement + "PasswordLists.GUID AS PLGUID "

            StrSqlStatement = StrSqlStatement + "FROM [Passwords] "
            ' The INNER JOIN drops any password whose PasswordListID has no list row. It also puts
            ' the list's key, allowed IP ranges, authorised calls and hash and reason flags on
            ' every result row, which is why those checks run per row inside the loop rather than
            ' once.
            StrSqlStatement = StrSqlStatement + "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            ' These FULL OUTER JOINs can also produce rows for settings or account types that have
            ' no password. Such rows carry NULL in Passwords.Deleted and PasswordLists.Folder and
            ' fail the WHERE below, so only password rows survive. A password with no settings row
            ' or no account type still comes back, with NULLs in those columns.
            StrSqlStatement = StrSqlStatement + "FULL OUTER JOIN [PasswordListColumnSettings] ON PasswordListColumnSettings.PasswordListID = Passwords.PasswordListID "
            StrSqlStatement = StrSqlStatement + "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            ' Left joins keep passwords that have no domain or host. Their NULL ADDomainNetBIOS
            ' and HostName become empty strings through ToString when the result is built.
            StrSqlStatement = StrSqlStatement + "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            StrSqlStatement = StrSqlStatement + "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            ' SiteLocations contributes no selected column. It is joined only so that the
            ' SiteLocation filter can test its name or its absence.
            StrSqlStatement = StrSqlStatement + "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Folder entries and deleted records are never returned.
            StrSqlStatement = StrSqlStatement + "WHERE (PasswordLists.Folder = 0 ) AND (Passwords.Deleted = 0) "


            ' A system-wide key never sees private password lists.
            If SystemSettings.SystemWideAPIKeyInUse Then
                ' The test reads SystemSettings.SystemWideAPIKeyInUse, not the
                ' CheckSystemwideAPIKey result. While that setting is on, private lists are
                ' therefore left out for every caller, including one whose key matches a private
                ' list's own key.
                StrSqlStatement = StrSqlStatement + "AND (PasswordLists.PrivatePasswordList = 0) "
            End If


            ' Only Nothing skips a criterion, and an empty string still adds a term. A Title of ""
            ' is bound as "%%", which matches every non-NULL title. Under AND it removes only NULL
            ' titles, and under OR it matches almost every record.
            If Not IsNothing(SearchCriteria.Title) Then
                ' A value wrapped in double quotes is an exact match, and anything else is a
                ' contains match. The same test is repeated when parameters are added, so the two
                ' blocks must stay in step for every field.
                If Left(SearchCriteria.Title, 1) = """" And Right(SearchCriteria.Title, 1) = """" Then
                    ' Example: a Title of Web Server sent with surrounding quotes gives the exact
                    ' clause here and is bound below as Web Server without them. A Title made of
                    ' one quote character also passes both tests, because its first and last
                    ' characters are the same one, and it is bound as an empty string.
                    WhereClauseStatement += "(Passwords.Title = @Title) " & Criteria & " "
                Else
                    ' VB's And evaluates both sides. That does no harm here, because Left and
                    ' Right return short or empty strings for any non-Nothing input.
                    WhereClauseStatement += "(Passwords.Title LIKE @Title) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.UserName) Then
                If Left(SearchCriteria.UserName, 1) = """" And Right(SearchCriteria.UserName, 1) = """" Then
                    WhereClauseStatement += "(Passwords.UserName = @UserName) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.UserName LIKE @UserName) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.Description) Then
                If Left(SearchCriteria.Description, 1) = """" And Right(SearchCriteria.Description, 1) = """" Then
                    WhereClauseStatement += "(Passwords.Description = @Description) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.Description LIKE @Description) " & Criteria & " "
                End If
            End If
            ' AccountType is resolved to an ID when parameters are added, and both forms compare
            ' against the same column, each with its own parameter name.
            If Not IsNothing(SearchCriteria.AccountTypeID) Then
                ' When both AccountTypeID and AccountType are supplied, two terms test the same
                ' column. Under AND both must name the same type for any row to match, and under
                ' OR either one is enough.
                WhereClauseStatement += "(Passwords.AccountTypeID = @AccountTypeID) " & Criteria & " "
            End If
            If Not IsNothing(SearchCriteria.AccountType) Then
                ' The name never enters the SQL text. QueryAccountTypeID turns it into an ID only
                ' during parameter binding, after this text is complete.
                WhereClauseStatement += "(Passwords.AccountTypeID = @AccountTypeIDByName) " & Criteria & " "
            End If
            If Not IsNothing(SearchCriteria.GenericField1) Then
                If Left(SearchCriteria.GenericField1, 1) = """" And Right(SearchCriteria.GenericField1, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField1 = @GenericField1) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField1 LIKE @GenericField1) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField2) Then
                If Left(SearchCriteria.GenericField2, 1) = """" And Right(SearchCriteria.GenericField2, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField2 = @GenericField2) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField2 LIKE @GenericField2) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField3) Then
                If Left(SearchCriteria.GenericField3, 1) = """" And Right(SearchCriteria.GenericField3, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField3 = @GenericField3) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField3 LIKE @GenericField3) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField4) Then
                If Left(SearchCriteria.GenericField4, 1) = """" And Right(SearchCriteria.GenericField4, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField4 = @GenericField4) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField4 LIKE @GenericField4) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField5) Then
                If Left(SearchCriteria.GenericField5, 1) = """" And Right(SearchCriteria.GenericField5, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField5 = @GenericField5) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField5 LIKE @GenericField5) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField6) Then
                If Left(SearchCriteria.GenericField6, 1) = """" And Right(SearchCriteria.GenericField6, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField6 = @GenericField6) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField6 LIKE @GenericField6) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField7) Then
                If Left(SearchCriteria.GenericField7, 1) = """" And Right(SearchCriteria.GenericField7, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField7 = @GenericField7) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField7 LIKE @GenericField7) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField8) Then
                If Left(SearchCriteria.GenericField8, 1) = """" And Right(SearchCriteria.GenericField8, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField8 = @GenericField8) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField8 LIKE @GenericField8) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField9) Then
                If Left(SearchCriteria.GenericField9, 1) = """" And Right(SearchCriteria.GenericField9, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField9 = @GenericField9) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField9 LIKE @GenericField9) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField10) Then
                If Left(SearchCriteria.GenericField10, 1) = """" And Right(SearchCriteria.GenericField10, 1) = """" Then
                    WhereClauseStatement += "(Passwords.GenericField10 = @GenericField10) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.GenericField10 LIKE @GenericField10) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.Notes) Then
                If Left(SearchCriteria.Notes, 1) = """" And Right(SearchCriteria.Notes, 1) = """" Then
                    WhereClauseStatement += "(Passwords.Notes = @Notes) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.Notes LIKE @Notes) " & Criteria & " "
                End If
            End If
            If Not IsNothing(SearchCriteria.URL) Then
                If Left(SearchCriteria.URL, 1) = """" And Right(SearchCriteria.URL, 1) = """" Then
                    WhereClauseStatement += "(Passwords.URL = @URL) " & Criteria & " "
                Else
                    WhereClauseStatement += "(Passwords.URL LIKE @URL) " & Criteria & " "
                End If
            End If
            ' The host term tests Hosts columns, which are NULL for passwords that have no host
            ' after the LEFT JOIN. Under AND such passwords are excluded, while under OR they can
            ' still match on another term.
            If Not IsNothing(SearchCriteria.HostName) Then
                ' Host name is always an exact match and never matches host folder entries.
                WhereClauseStatement += "(Hosts.HostName = @HostName AND Hosts.Folder = 0) " & Criteria & " "
            End If
            ' The NetBIOS name is resolved to an ADDomainID by QueryADDomainID when parameters are
            ' added.
            If Not IsNothing(SearchCriteria.ADDomainNetBIOS) Then
                ' As with AccountType, only the @ADDomainID placeholder is written into the SQL,
                ' and the lookup happens during binding.
                WhereClauseStatement += "(Passwords.ADDomainID = @ADDomainID) " & Criteria & " "
            End If
            If Not IsNothing(SearchCriteria.PasswordResetEnabled) Then
                ' Compared for equality and bound exactly as the caller supplied it, with no quote
                ' or wildcard handling.
                WhereClauseStatement += "(Passwords.PasswordResetEnabled = @PasswordResetEnabled) " & Criteria & " "
            End If
            ' An exact ExpiryDate wins over ExpiryDateRange, and the range is ignored when both
            ' are given. This also keeps the range parameters empty, so they are not added later.
            If Not IsNothing(SearchCriteria.ExpiryDate) Then
                ' An equality test on the stored column, so it matches only rows whose stored
                ' ExpiryDate equals the bound value exactly.
                WhereClauseStatement += "(Passwords.ExpiryDate = @ExpiryDate ) " & Criteria & " "
            ElseIf Not IsNothing(SearchCriteria.ExpiryDateRange) Then
                ' ValidateExpiryDateRangeSQLInClause screens the whole raw string before it is
                ' split. BuildExpiryDateRangeClause then checks each term's length, column name
                ' and operator separately.
                If ValidateExpiryDateRangeSQLInClause(SearchCriteria.ExpiryDateRange) = False Then
                    ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Input parameters malformed."), True)
                End If

                Dim ExpiryDateRangeToAppend As String = SearchCriteria.ExpiryDateRange
                'Check the format of the Expiry Date Range
                Dim WhereClauseStart As String = ""
                Dim WhereClauseEnd As String = ""
                Dim WhereClauseCombined As String = ""

                ' Only the first two comma-separated terms are used. Any further terms are
                ' ignored.
                Dim ExpiryDateRange As String() = SearchCriteria.ExpiryDateRange.Split(",")
                ' Split always returns at least one element, so element 0 exists even when the
                ' string has no comma. The count only decides whether a second term is read.
                Dim ExpiryDateRangeCount As Integer = ExpiryDateRange.Count

                'Check the first range value meets the criteria
                WhereClauseStart = BuildExpiryDateRangeClause(ExpiryDateRange(0), "@ExpiryDateRangeStart", ExpiryDateRangeStart)
                ' An empty result means the first term failed the length, column-name or operator
                ' check. Example: ExpiryDate< followed by a 10-character date is 21 characters
                ' long and passes. It returns ExpiryDate<@ExpiryDateRangeStart, and the 10 date
                ' characters go into ExpiryDateRangeStart.
                If WhereClauseStart = "" Then
                    ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears the ExpiryDateRange field you specified was not in the correct format. Please check the API documentation and try again."), True)
                End If

                'Check the second range value meets the criteria
                If ExpiryDateRangeCount > 1 Then
                    ' The second term has its own placeholder and ByRef target, so the two ends of
                    ' the window are bound separately.
                    WhereClauseEnd = BuildExpiryDateRangeClause(ExpiryDateRange(1), "@ExpiryDateRangeEnd", ExpiryDateRangeEnd)
                    If WhereClauseEnd = "" Then
                        ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears the ExpiryDateRange field you specified was not in the correct format. Please check the API documentation and try again."), True)
                    End If
                End If

                'Build the Where Clause value
                If WhereClauseEnd <> "" Then
                    ' The start and end terms are always joined with AND, whatever Criteria is, so
                    ' they describe a single window.
                    WhereClauseCombined = "((" & WhereClauseStart & ")AND(" & WhereClauseEnd & "))"
                Else
                    ' With one term the group is that term in parentheses, for example
                    ' (ExpiryDate>=@ExpiryDateRangeStart). ExpiryDateRangeEnd stays empty, so its
                    ' parameter is not bound.
                    WhereClauseCombined = "(" & WhereClauseStart & ")"
                End If

                ' The range group gets the same trailing joiner as every other term, so the
                ' trimming step below removes it in the same way when it comes last.
                WhereClauseStatement += WhereClauseCombined & " " & Criteria & " "

            End If

            If WhereClauseStatement <> "" Then
                ' Criteria kept the caller's casing, which is why LCase is needed to choose the
                ' trim length. For example, AndOr = "And" passes the UCase check and is written as
                ' " And ". It fails this "or" test, so 5 characters are trimmed.
                If LCase(Criteria) = "or" Then
                    ' Every term ends with ") " & Criteria & " ", so the trailing joiner is " OR "
                    ' (4 characters) or " AND " (5 characters). For example, "(A) OR (B) OR "
                    ' becomes "(A) OR (B)".
                    WhereClauseStatement = TrimRightCharacters(WhereClauseStatement, 4)
                Else
                    WhereClauseStatement = TrimRightCharacters(WhereClauseStatement, 5)
                End If
            End If

            If WhereClauseStatement <> "" Then
                ' The user criteria are wrapped in one set of parentheses so that OR-joined terms
                ' cannot escape the folder, deleted and private-list filters that come before
                ' them.
                StrSqlStatement += "AND (" & WhereClauseStatement & ") "
            End If


            ' The list, site and location filters are always ANDed, whatever Criteria is.
            If PasswordListID <> "" Then
                ' An empty PasswordListID searches every list the other filters allow. The same
                ' value also decides, inside the loop, whether a disallowed IP raises an error or
                ' only drops the row.
                StrSqlStatement += "AND (Passwords.PasswordListID = @PasswordListID) "
            End If

            If SiteID <> "" Then
                ' The leading space is only a separator. The text before it already ends with a
                ' space, so the doubled space has no effect on the SQL.
                StrSqlStatement += " AND (PasswordLists.SiteID = @SiteID) "
            End If

            If SiteLocation <> "" Then
                ' "Internal" matches lists with no SiteLocations row (NULL from the LEFT JOIN).
                ' Any other value is a contains match on the location name.
                If SiteLocation <> "Internal" Then
                    ' Only a value equal to Internal takes the IS NULL branch. Any other value,
                    ' including one that merely contains that word, becomes a LIKE test against
                    ' the location name.
                    StrSqlStatement += " AND (SiteLocations.SiteLocation LIKE @SiteLocation) "
                Else
                    StrSqlStatement += " AND (SiteLocations.SiteLocation IS NULL) "
                End If
            End If

            ' ORDER BY must stay last, so every filter has to be appended before this line.
            StrSqlStatement += "ORDER BY Passwords.Title"

            'Construct the SQL Command in prepareation for execution
            Dim cmd As New SqlCommand(StrSqlStatement, conn)

            ' This block repeats the tests used to build the WHERE text, field by field, and each
            ' AddWithValue must use the same placeholder name as its term. A placeholder left
            ' unbound makes SQL Server reject the command when it is executed. Values are passed
            ' as parameters, so their text never becomes part of the SQL.
            If Not IsNothing(SearchCriteria.Title) Then
                If Left(SearchCriteria.Title, 1) = """" And Right(SearchCriteria.Title, 1) = """" Then
                    ' TrimStart and TrimEnd remove every leading and trailing quote, not just one.
                    ' For example, """x""" binds as x.
                    cmd.Parameters.AddWithValue("@Title", SearchCriteria.Title.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    ' The surrounding % signs turn LIKE into a contains search. A % or _ inside
                    ' the value still acts as a wildcard.
                    cmd.Parameters.AddWithValue("@Title", "%" + SearchCriteria.Title + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.UserName) Then
                If Left(SearchCriteria.UserName, 1) = """" And Right(SearchCriteria.UserName, 1) = """" Then
                    cmd.Parameters.AddWithValue("@UserName", SearchCriteria.UserName.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@UserName", "%" + SearchCriteria.UserName + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.Description) Then
                If Left(SearchCriteria.Description, 1) = """" And Right(SearchCriteria.Description, 1) = """" Then
                    cmd.Parameters.AddWithValue("@Description", SearchCriteria.Description.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@Description", "%" + SearchCriteria.Description + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.AccountTypeID) Then
                ' Bound as whatever value the criteria object holds. AddWithValue takes the
                ' parameter type from that value.
                cmd.Parameters.AddWithValue("@AccountTypeID", SearchCriteria.AccountTypeID)
            End If
            If Not IsNothing(SearchCriteria.AccountType) Then
                Dim AccountTypeID As String = ""
                ' The lookup runs only here, after the SQL text is final. Whatever ID it returns,
                ' including an empty string, is bound as the value compared with
                ' Passwords.AccountTypeID.
                AccountTypeID = QueryAccountTypeID(SearchCriteria.AccountType)
                cmd.Parameters.AddWithValue("@AccountTypeIDByName", AccountTypeID)
            End If
            If Not IsNothing(SearchCriteria.GenericField1) Then
                If Left(SearchCriteria.GenericField1, 1) = """" And Right(SearchCriteria.GenericField1, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField1", SearchCriteria.GenericField1.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField1", "%" + SearchCriteria.GenericField1 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField2) Then
                If Left(SearchCriteria.GenericField2, 1) = """" And Right(SearchCriteria.GenericField2, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField2", SearchCriteria.GenericField2.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField2", "%" + SearchCriteria.GenericField2 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField3) Then
                If Left(SearchCriteria.GenericField3, 1) = """" And Right(SearchCriteria.GenericField3, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField3", SearchCriteria.GenericField3.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField3", "%" + SearchCriteria.GenericField3 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField4) Then
                If Left(SearchCriteria.GenericField4, 1) = """" And Right(SearchCriteria.GenericField4, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField4", SearchCriteria.GenericField4.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField4", "%" + SearchCriteria.GenericField4 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField5) Then
                If Left(SearchCriteria.GenericField5, 1) = """" And Right(SearchCriteria.GenericField5, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField5", SearchCriteria.GenericField5.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField5", "%" + SearchCriteria.GenericField5 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField6) Then
                If Left(SearchCriteria.GenericField6, 1) = """" And Right(SearchCriteria.GenericField6, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField6", SearchCriteria.GenericField6.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField6", "%" + SearchCriteria.GenericField6 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField7) Then
                If Left(SearchCriteria.GenericField7, 1) = """" And Right(SearchCriteria.GenericField7, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField7", SearchCriteria.GenericField7.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField7", "%" + SearchCriteria.GenericField7 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField8) Then
                If Left(SearchCriteria.GenericField8, 1) = """" And Right(SearchCriteria.GenericField8, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField8", SearchCriteria.GenericField8.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField8", "%" + SearchCriteria.GenericField8 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField9) Then
                If Left(SearchCriteria.GenericField9, 1) = """" And Right(SearchCriteria.GenericField9, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField9", SearchCriteria.GenericField9.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField9", "%" + SearchCriteria.GenericField9 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.GenericField10) Then
                If Left(SearchCriteria.GenericField10, 1) = """" And Right(SearchCriteria.GenericField10, 1) = """" Then
                    cmd.Parameters.AddWithValue("@GenericField10", SearchCriteria.GenericField10.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@GenericField10", "%" + SearchCriteria.GenericField10 + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.Notes) Then
                If Left(SearchCriteria.Notes, 1) = """" And Right(SearchCriteria.Notes, 1) = """" Then
                    cmd.Parameters.AddWithValue("@Notes", SearchCriteria.Notes.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@Notes", "%" + SearchCriteria.Notes + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.URL) Then
                If Left(SearchCriteria.URL, 1) = """" And Right(SearchCriteria.URL, 1) = """" Then
                    cmd.Parameters.AddWithValue("@URL", SearchCriteria.URL.TrimStart(CChar("""")).TrimEnd(CChar("""")))
                Else
                    cmd.Parameters.AddWithValue("@URL", "%" + SearchCriteria.URL + "%")
                End If
            End If
            If Not IsNothing(SearchCriteria.HostName) Then
                ' Unlike the other text fields, the host name gets no quote stripping and no %
                ' wrapping, so a quoted value is compared with its quotes included.
                cmd.Parameters.AddWithValue("@HostName", SearchCriteria.HostName)
            End If
            If Not IsNothing(SearchCriteria.ADDomainNetBIOS) Then
                Dim ADDomainID As String = ""
                ' The account-type pattern again: the NetBIOS name is turned into an ID here, and
                ' only that ID is compared with Passwords.ADDomainID.
                ADDomainID = QueryADDomainID(SearchCriteria.ADDomainNetBIOS)
                cmd.Parameters.AddWithValue("@ADDomainID", ADDomainID)
            End If
            If Not IsNothing(SearchCriteria.PasswordResetEnabled) Then
                cmd.Parameters.AddWithValue("@PasswordResetEnabled", SearchCriteria.PasswordResetEnabled)
            End If
            If Not IsNothing(SearchCriteria.ExpiryDate) Then
                ' Bound as supplied. It is the only expiry value used when ExpiryDate is present,
                ' because the range branch above was skipped.
                cmd.Parameters.AddWithValue("@ExpiryDate", SearchCriteria.ExpiryDate)
            End If
            ' These are set only by BuildExpiryDateRangeClause. An empty value means the matching
            ' clause was never added.
            If ExpiryDateRangeStart <> "" Then
                ' The value is the 10 characters that followed the operator in the range term,
                ' bound as a string.
                cmd.Parameters.AddWithValue("@ExpiryDateRangeStart", ExpiryDateRangeStart)
            End If
            If ExpiryDateRangeEnd <> "" Then
                cmd.Parameters.AddWithValue("@ExpiryDateRangeEnd", ExpiryDateRangeEnd)
            End If

            If PasswordListID <> "" Then
                cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            End If
            If SiteID <> "" Then
                cmd.Parameters.AddWithValue("@SiteID", SiteID)
            End If
            If SiteLocation <> "" Then
                If SiteLocation <> "Internal" Then
                    ' "Internal" needs no parameter because its clause is IS NULL.
                    cmd.Parameters.AddWithValue("@SiteLocation", "%" + SiteLocation + "%")
                End If
            End If

            ' The reader is not in a Using block. It is disposed explicitly after the loop, and if
            ' an exception leaves the loop early, only the outer Using closes the connection.
            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            ' HasRows reflects what SQL returned before any per-row check, so the zero-results
            ' message below cannot see rows that the loop later leaves out.
            If rdr.HasRows Then
                ' The order for each row is: the two HMAC checks; decoding of the list's key,
                ' flags and IP ranges; the mandatory hash and reason checks; then, if allowed,
                ' building the result, the key test that decides whether it is added, and the
                ' audit entry.
                Do While rdr.Read

                    ' Record-level check: PasswordID and PasswordListID are concatenated as text
                    ' and checked against the stored GUID bytes before any field of the row is
                    ' used.
                    If Crypto.ValidateHMACHash(rdr("PasswordID").ToString & rdr("PasswordListID").ToString, DirectCast(rdr("GUID"), Byte())) = False Then
                        ' Both HMAC checks report the same message, so the text alone does not
                        ' tell a record-level failure from a list-level one.
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If
                    ' List-level check covers PasswordListID, PrivatePasswordList and
                    ' AuthenticationType, so a changed privacy or authentication setting fails
                    ' validation.
                    If Crypto.ValidateHMACHash(rdr("PasswordListID") & rdr("PrivatePasswordList") & rdr("AuthenticationType"), DirectCast(rdr("PLGUID"), Byte())) = False Then
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' An empty decrypted key means the list has no key of its own. A caller
                    ' without a valid system-wide key then gets no rows from that list, because
                    ' the add branch below requires a non-empty key.
                    Dim APIKeyDecryptedTemp As String = Crypto.AES_Decrypt(CheckNullByte(rdr("APIKey")))
                    ' AuthorisedAPICalls is a colon-separated list of at least six flags, read by
                    ' position (0 to 5). Each element is converted to Boolean by VB, so it must be
                    ' text VB can convert, such as True or False.
                    Dim AuthorisedAPICalls() As String = ExtractPasswordValue("PasswordLists", "PasswordListID", rdr("PasswordListID"), "AuthorisedAPICalls", Crypto.AES_Decrypt(CheckNullByte(rdr("AuthorisedAPICalls")))).ToString.Split(":")
                    ' Flag 0 decides whether a row is built at all. Flag 4 blanks the password
                    ' value, and flag 5 blanks Generic Fields whose settings type is 3. The
                    ' conversions happen on these six lines, so an element that is not Boolean
                    ' text fails here, for every row of that list.
                    Dim _GetPasswords As Boolean = AuthorisedAPICalls(0)
                    Dim _GetPasswordsInclPwd As Boolean = AuthorisedAPICalls(1)
                    Dim _GetPasswordsHistory As Boolean = AuthorisedAPICalls(2)
                    Dim _AddPassword As Boolean = AuthorisedAPICalls(3)
                    Dim _ExcludePasswordValue As Boolean = AuthorisedAPICalls(4)
                    Dim _ExcludePasswordFields As Boolean = AuthorisedAPICalls(5)

                    ' Decrypted for each row, so rows from different lists can be allowed or
                    ' blocked independently within one search.
                    AllowedIPRanges = Crypto.AES_Decrypt(CheckNullByte(rdr("APIAllowedIPRanges")))
                    ' An empty allowed-range setting places no IP restriction on the list.
                    If AllowedIPRanges <> "" Then
                        ' The method receives only the range text. The address it checks against
                        ' comes from outside this method.
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(AllowedIPRanges) = True Then
                            IPRangeAuthorised = True
                        Else
                            IPRangeAuthorised = False
                        End If
                    Else
                        IPRangeAuthorised = True
                    End If

                    ' A disallowed IP is an error only while PasswordListID is non-empty.
                    ' Otherwise the row is just left out by the IPRangeAuthorised test below.
                    If PasswordListID <> "" And IPRangeAuthorised = False Then
                        ' With no list requested, the search spans many lists, and a blocked list
                        ' removes only its own rows. Naming a list that the IP may not reach is
                        ' treated as an error instead.
                        ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    ' These list settings make HashType or a Reason mandatory for every row from
                    ' the list. An empty string counts as not given.
                    If rdr("APIHashRequired").ToString = "True" And HashType = "" Then
                        ' These checks run before the IPRangeAuthorised and _GetPasswords tests,
                        ' so a row from a list that would be left out can still raise them. The
                        ' comparison with "True" works because a bit column read through ToString
                        ' gives "True" or "False".
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", rdr("PasswordListID").ToString), True)
                    End If
                    If rdr("APIReasonRequired").ToString = "True" And MyReason = "" Then
                        ' MyReason is not tested for Nothing separately. VB's = treats Nothing as
                        ' equal to "", so a missing reason also raises this error, and the same
                        ' holds for HashType above.
                        ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", rdr("PasswordListID").ToString), True)
                    End If

                    ' A row is built only when the IP check passed and the list allows the
                    ' GetPasswords call.
                    If IPRangeAuthorised = True Then
                        ' A list whose first AuthorisedAPICalls flag is false contributes no rows
                        ' and no audit entries through this branch.
                        If _GetPasswords Then
                            ' This culture sets the short-date ("d") format for date fields and
                            ' ExpiryDate.
                            Dim MyCultureInfo As New CultureInfo(SystemSettings.CultureInfo)
                            ' A fresh object is made for each row, so no field value carries over
                            ' from the previous row.
                            Dim SearchPasswordsResults As New SearchPasswordsResults

                            ' The array names do not follow the columns: csr_Password_SplitValues
                            ' holds GenericField1_Settings, and so on down to
                            ' csr_GenericField6_SplitValues for GenericField10_Settings. Each
                            ' settings string must split on ';' into at least 8 parts, because
                            ' indexes 3 and 7 are read.
                            csr_Password_SplitValues = rdr("GenericField1_Settings").Split(New Char() {";"c})
                            ' These Split calls are late-bound on the column's Object value, so
                            ' each settings column must hold a string. The arrays are replaced on
                            ' every row because each row can come from a different list.
                            csr_Username_SplitValues = rdr("GenericField2_Settings").Split(New Char() {";"c})
                            csr_Description_SplitValues = rdr("GenericField3_Settings").Split(New Char() {";"c})
                            csr_Notes_SplitValues = rdr("GenericField4_Settings").Split(New Char() {";"c})
                            csr_GenericField1_SplitValues = rdr("GenericField5_Settings").Split(New Char() {";"c})
                            csr_GenericField2_SplitValues = rdr("GenericField6_Settings").Split(New Char() {";"c})
                            csr_GenericField3_SplitValues = rdr("GenericField7_Settings").Split(New Char() {";"c})
                            csr_GenericField4_SplitValues = rdr("GenericField8_Settings").Split(New Char() {";"c})
                            csr_GenericField5_SplitValues = rdr("GenericField9_Settings").Split(New Char() {";"c})
                            csr_GenericField6_SplitValues = rdr("GenericField10_Settings").Split(New Char() {";"c})

                            ' PasswordID is assigned from the raw column value, while most text
                            ' fields go through ToString so that NULL becomes an empty string.
                            SearchPasswordsResults.PasswordID = rdr("PasswordID")
                            SearchPasswordsResults.Title = rdr("Title").ToString
                            SearchPasswordsResults.Domain = rdr("ADDomainNetBIOS").ToString
                            SearchPasswordsResults.HostName = rdr("HostName").ToString
                            SearchPasswordsResults.UserName = rdr("UserName").ToString
                            SearchPasswordsResults.Description = rdr("Description").ToString

                            ' Every Generic Field block follows one pattern. An empty or NULL
                            ' stored value gives "". Element 3 of the settings chooses between
                            ' date and text handling. Element 7 is passed to
                            ' ExtractGenericFieldValue as its fourth argument. For example,
                            ' settings that split into x;y;z;6;a;b;c;d take the date branch, with
                            ' d as that argument.
                            If rdr("GenericField1").ToString <> "" Then
                                ' When element 3 is "6", the value is converted to DateTime and
                                ' shown as a short date in the system culture. The
                                ' _ExcludePasswordFields blanking applies only in the other
                                ' branch, when element 3 is "3".
                                If csr_Password_SplitValues(3) = "6" Then
                                    ' The result is assigned to a DateTime, so it must be a date
                                    ' or text VB can convert to one. Otherwise the row fails on
                                    ' this line.
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField1").ToString, "Generic Field 1", csr_Password_SplitValues(7))
                                    SearchPasswordsResults.GenericField1 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField1 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField1").ToString, "Generic Field 1", csr_Password_SplitValues(7))
                                    ' ExtractGenericFieldValue has already run by this point, so
                                    ' the call happens even for fields that end up blanked.
                                    If _ExcludePasswordFields And csr_Password_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField1 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField1 = ""
                            End If
                            If rdr("GenericField2").ToString <> "" Then
                                ' Field 2 reads csr_Username_SplitValues, which is built from
                                ' GenericField2_Settings. The pairing comes from position in the
                                ' Split lines above, not from the names.
                                If csr_Username_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField2").ToString, "Generic Field 2", csr_Username_SplitValues(7))
                                    SearchPasswordsResults.GenericField2 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField2 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField2").ToString, "Generic Field 2", csr_Username_SplitValues(7))
                                    If _ExcludePasswordFields And csr_Username_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField2 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField2 = ""
                            End If
                            If rdr("GenericField3").ToString <> "" Then
                                If csr_Description_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField3").ToString, "Generic Field 3", csr_Description_SplitValues(7))
                                    SearchPasswordsResults.GenericField3 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField3 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField3").ToString, "Generic Field 3", csr_Description_SplitValues(7))
                                    If _ExcludePasswordFields And csr_Description_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField3 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField3 = ""
                            End If
                            If rdr("GenericField4").ToString <> "" Then
                                If csr_Notes_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField4").ToString, "Generic Field 4", csr_Notes_SplitValues(7))
                                    SearchPasswordsResults.GenericField4 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField4 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField4").ToString, "Generic Field 4", csr_Notes_SplitValues(7))
                                    If _ExcludePasswordFields And csr_Notes_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField4 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField4 = ""
                            End If
                            If rdr("GenericField5").ToString <> "" Then
                                ' From here the gap between names grows: GenericField5 uses
                                ' csr_GenericField1_SplitValues. When adding or changing a field,
                                ' take the array from the Split line that reads that field's own
                                ' _Settings column.
                                If csr_GenericField1_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField5").ToString, "Generic Field 5", csr_GenericField1_SplitValues(7))
                                    SearchPasswordsResults.GenericField5 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField5 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField5").ToString, "Generic Field 5", csr_GenericField1_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField1_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField5 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField5 = ""
                            End If
                            If rdr("GenericField6").ToString <> "" Then
                                If csr_GenericField2_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField6").ToString, "Generic Field 6", csr_GenericField2_SplitValues(7))
                                    SearchPasswordsResults.GenericField6 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField6 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField6").ToString, "Generic Field 6", csr_GenericField2_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField2_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField6 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField6 = ""
                            End If
                            If rdr("GenericField7").ToString <> "" Then
                                If csr_GenericField3_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField7").ToString, "Generic Field 7", csr_GenericField3_SplitValues(7))
                                    SearchPasswordsResults.GenericField7 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField7 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField7").ToString, "Generic Field 7", csr_GenericField3_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField3_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField7 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField7 = ""
                            End If
                            If rdr("GenericField8").ToString <> "" Then
                                If csr_GenericField4_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField8").ToString, "Generic Field 8", csr_GenericField4_SplitValues(7))
                                    SearchPasswordsResults.GenericField8 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField8 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField8").ToString, "Generic Field 8", csr_GenericField4_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField4_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField8 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField8 = ""
                            End If
                            If rdr("GenericField9").ToString <> "" Then
                                If csr_GenericField5_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField9").ToString, "Generic Field 9", csr_GenericField5_SplitValues(7))
                                    SearchPasswordsResults.GenericField9 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField9 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField9").ToString, "Generic Field 9", csr_GenericField5_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField5_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField9 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField9 = ""
                            End If
                            If rdr("GenericField10").ToString <> "" Then
                                ' GenericField10 pairs with csr_GenericField6_SplitValues, the
                                ' last of the ten arrays.
                                If csr_GenericField6_SplitValues(3) = "6" Then
                                    Dim MyGenericFieldValue As DateTime = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField10").ToString, "Generic Field 10", csr_GenericField6_SplitValues(7))
                                    SearchPasswordsResults.GenericField10 = MyGenericFieldValue.ToString("d", MyCultureInfo)
                                Else
                                    SearchPasswordsResults.GenericField10 = ExtractGenericFieldValue(rdr("PasswordID"), rdr("GenericField10").ToString, "Generic Field 10", csr_GenericField6_SplitValues(7))
                                    If _ExcludePasswordFields And csr_GenericField6_SplitValues(3) = "3" Then
                                        SearchPasswordsResults.GenericField10 = ""
                                    End If
                                End If
                            Else
                                SearchPasswordsResults.GenericField10 = ""
                            End If
                            ' A NULL account type is returned as 0.
                            If rdr("AccountTypeID").ToString = "" Then
                                SearchPasswordsResults.AccountTypeID = 0
                            Else
                                ' CInt fails on text that is not an integer. The text here comes
                                ' from the AccountTypeID column of the joined row.
                                SearchPasswordsResults.AccountTypeID = CInt(rdr("AccountTypeID").ToString)
                            End If
                            SearchPasswordsResults.Notes = rdr("Notes").ToString
                            SearchPasswordsResults.URL = rdr("URL").ToString
                            ' The list setting and the caller's ExcludePassword are independent,
                            ' and either one blanks the password. The caller's check runs second,
                            ' so it always has the last word.
                            If _ExcludePasswordValue = False Then
                                ' The stored value is AES-decrypted and passed through
                                ' ExtractPasswordValue, then through ComputeHash with the caller's
                                ' HashType.
                                SearchPasswordsResults.Password = Crypto.ComputeHash(ExtractPasswordValue("Passwords", "PasswordID", rdr("PasswordID"), "Password", Crypto.AES_Decrypt(CheckNullByte(rdr("Password")))), HashType)
                            Else
                                ' With the list flag set, ComputeHash is skipped entirely, so no
                                ' HashType is applied to the empty value.
                                SearchPasswordsResults.Password = ""
                            End If
                            If ExcludePassword Then
                                ' ExcludePassword also stops the audit entry below, so a caller
                                ' who asks for no passwords leaves no retrieval record.
                                SearchPasswordsResults.Password = ""
                            End If
                            ' A NULL ExpiryDate is returned as an empty string rather than a date.
                            If rdr("ExpiryDate").ToString <> "" Then
                                ' Reading the column into a DateTime requires the stored value to
                                ' be a date. Formatting uses the short-date pattern of
                                ' SystemSettings.CultureInfo, as for date Generic Fields.
                                Dim MyGenericFieldValue As DateTime = rdr("ExpiryDate")
                                SearchPasswordsResults.ExpiryDate = MyGenericFieldValue.ToString("d", MyCultureInfo)
                            Else
                                SearchPasswordsResults.ExpiryDate = ""
                            End If
                            ' NULL becomes an empty string. Otherwise the stored value's text form
                            ' is returned unchanged.
                            SearchPasswordsResults.AllowExport = rdr("AllowExport").ToString
                            SearchPasswordsResults.AccountType = rdr("AccountType").ToString

                            SearchPasswordsResults.PasswordList = rdr("PasswordList").ToString
                            SearchPasswordsResults.PasswordListID = rdr("PasswordListID").ToString

                            Dim PasswordList = rdr("PasswordList").ToString

                            ' Set only when the row is actually added. The audit check below reads
                            ' it, so rows that are built but not returned are never audited.
                            Dim AddTorRecordSet As Boolean = False

                            ' A valid system-wide key adds every row that reached this point.
                            ' Otherwise the list must have its own key, and
                            ' ValidateAPIKeyConstruct must return 1 for the supplied key.
                            If CheckSystemwideAPIKey = "True" Then
                                ' ValidateSystemSettingsAPIKey ran once before the query, so every
                                ' row in this search takes the same branch. Its result is compared
                                ' with the text "True".
                                SearchPasswordsResultsList.Add(SearchPasswordsResults)
                                AddTorRecordSet = True
                            Else
                                If APIKeyDecryptedTemp <> "" Then
                                    ' Any return value other than 1 leaves the row out without an
                                    ' error, so a wrong key for one list does not stop rows from
                                    ' other lists.
                                    If ValidateAPIKeyConstruct("PasswordListID", rdr("PasswordListID").ToString, APIKey, APIKeyDecryptedTemp) = 1 Then
                                        SearchPasswordsResultsList.Add(SearchPasswordsResults)
                                        AddTorRecordSet = True
                                    End If
                                End If
                            End If

                            ' An audit entry is written only for rows actually returned, with the
                            ' password not excluded, and with auditing not suppressed.
                            If PreventAuditing = False Then
                                If ExcludePassword = False And AddTorRecordSet = True Then
                                    ' Title and PasswordList are read again from the reader rather
                                    ' than from the built result, so the audit text shows the
                                    ' stored values.
                                    Dim AuditDetails As String = "The Password record '" + rdr("Title").ToString + "' from the Password List '" + rdr("PasswordList").ToString + "' was retrieved via a API search."
                                    If MyReason <> "" Then AuditDetails += " Reason = " + MyReason + "."
                                    ' The list and record IDs are passed as raw column values. The
                                    ' remaining arguments are the same for every API search entry.
                                    AddAuditing("Password Retrieved", AuditDetails, rdr("PasswordListID"), rdr("PasswordID"), 2, "", "WebAPI", "Web API", "Account")
                                End If
                            End If
                        End If
                    End If

                Loop
            Else
                ' NotFound is raised only when SQL returns no rows. Rows dropped by the IP, flag
                ' or key checks leave an empty list, which is returned without this message.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("Your search for Password records return zero results."), False)
            End If

            ' The reader is disposed here, and the connection is closed by the Using block.
            rdr.Dispose()
        End Using

        ' Rows stay in Title order from the SQL ORDER BY, because the loop only filters and never
        ' reorders.
        Return SearchPasswordsResultsList

    End Function

    ''' <summary>
    ''' Accepts one range term made of column name, operator and date with no spaces: a 10-character
    ''' column part, a 1- or 2-character operator and a 10-character date. It returns the SQL
    ''' fragment and passes the date out through DateValue. An empty return means the term was
    ''' rejected, and DateValue is then left unchanged.
    ''' </summary>
    Private Shared Function BuildExpiryDateRangeClause(RangeValue As String, ParameterName As String, ByRef DateValue As String) As String
        Dim PrefixLength As Integer
        ' Length alone fixes where the operator ends. A 22-character term leaves a 2-character
        ' operator between the 10-character column and the 10-character date, as in ExpiryDate>=
        ' followed by a date. A 21-character term leaves a 1-character operator. Any other length
        ' returns at once, and a term of the right length with a stray space is caught by the
        ' operator check.
        If RangeValue.Length = 22 Then
            PrefixLength = 12
        ElseIf RangeValue.Length = 21 Then
            PrefixLength = 11
        Else
            Return ""
        End If
        ' Substring(0, 10) takes the column part. It is returned in the caller's own casing,
        ' because the test below ignores case.
        Dim ColumnName As String = RangeValue.Substring(0, 10)
        ' Substring(10, PrefixLength - 10) yields 2 characters for a 22-character term and 1 for a
        ' 21-character term. A 2-character part such as => is not in the list below and is
        ' rejected, and so is a 1-character part such as !.
        Dim ComparisonOperator As String = RangeValue.Substring(10, PrefixLength - 10)
        ' Only the fixed column name and a whitelisted operator reach the SQL text. The date
        ' itself goes out only through DateValue and is bound as a parameter.
        If Not String.Equals(ColumnName, "ExpiryDate", StringComparison.OrdinalIgnoreCase) Then Return ""
        ' Array.IndexOf uses exact string equality, so only the seven listed operators pass. On
        ' 21-character terms, only =, > and < can occur.
        If Array.IndexOf(New String() {"=", ">", "<", ">=", "<=", "<>", "!="}, ComparisonOperator) < 0 Then Return ""
        ' DateValue is ByRef, so the caller's ExpiryDateRangeStart or ExpiryDateRangeEnd is set
        ' only when the term is accepted.
        DateValue = RangeValue.Substring(PrefixLength)
        ' Example: ExpiryDate<= followed by a 10-character date, with ParameterName
        ' @ExpiryDateRangeEnd, returns ExpiryDate<=@ExpiryDateRangeEnd, and the date text is left
        ' in DateValue for binding.
        Return ColumnName & ComparisonOperator & ParameterName
    End Function


End Class
