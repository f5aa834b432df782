Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration

Public Class WebChartsController
    Inherits ApiController

    ''' <summary>
    ''' Holds the comma-separated password list ids that GetHomePageChart gets from
    ''' DetermineAllPasswordListIDValues. Both audit queries in that method concatenate this text
    ''' straight into their IN clause, so it must be set and checked before either query is built.
    ''' </summary>
    Dim PasswordListsToSearch As String = ""
    Dim PasswordFoldersToSearch(0) As String
    Dim PasswordListCounter As Integer = 0

    ''' <summary>
    ''' PasswordStrength action: decrypts every non-deleted password in the list named by the
    ''' PasswordListID header and places each in one of five strength bands. It returns each band's
    ''' share as a whole-number percentage. Bands whose share rounds to 0% are left out, so the
    ''' result holds between zero and five items, always in the order Very Poor, Weak, Average,
    ''' Strong, Excellent.
    ''' </summary>
    <ActionName("PasswordStrength")> _
    Public Function GetPasswordStrengthChart(ByVal id As String) As IEnumerable(Of PasswordStrengthChart)
        ' StrengthScore holds the 0-4 band returned by GetPasswordStrength for the current
        ' password. LowQuality, Improvement, Medium, Strong and Excellent are the percentages
        ' returned to the caller. The *StrengthCount variables are the raw per-band tallies those
        ' percentages are computed from.
        Dim StrengthScore As Integer = 0
        Dim LowQuality As Integer = 0
        Dim Improvement As Integer = 0
        Dim Medium As Integer = 0
        Dim Strong As Integer = 0
        Dim Excellent As Integer = 0
        Dim StrengthSQL As String
        Dim PasswordValue As String = ""
        Dim UserID As String = ""
        Dim PasswordListID As String = ""
        Dim APIKey As String = ""
        Dim TotalCount As Integer = 0
        Dim VeryPoorStrengthCount As Integer = 0
        Dim WeakStrengthCount As Integer = 0
        Dim AverageStrengthCount As Integer = 0
        Dim StrongStrengthCount As Integer = 0
        Dim ExcellentStrengthCount As Integer = 0
        Dim BadPasswordsArray As New ArrayList

        ' Check if APIKey attribute was specified in the http header
        If Not Request.Headers.Contains("APIKey") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
        Else
            ' Get APIKey from the http header if present
            APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' UserID and PasswordListID are read from request headers the same way as the key. For
        ' each header only the first value is used, since FirstOrDefault ignores any repeats. The
        ' error text names this action, so a caller can tell which endpoint rejected the request.
        If Not Request.Headers.Contains("UserID") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetPasswordStrengthChart."), False)
        Else
            ' Get UserID from the http header if present
            UserID = Request.Headers.GetValues("UserID").FirstOrDefault()
        End If

        If Not Request.Headers.Contains("PasswordListID") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetPasswordStrengthChart."), False)
        Else
            ' Get PasswordListID from the http header if present
            PasswordListID = Request.Headers.GetValues("PasswordListID").FirstOrDefault()
        End If

        ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
        If QueryUsersAPIKey(UserID) <> APIKey.ToString() Then
            ' Reached when the key stored for the UserID header value differs from the APIKey
            ' header. Unlike the other actions, this message also appends the UserID that was
            ' checked.
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct." & UserID), False)
        End If

        ' Retrieve password strength calculcation policy based on PasswordListID
        Dim PasswordStrengthPolicies As New List(Of PasswordStrengthPolicy)
        ' Only the first policy returned is used. It is indexed as (0) for every password that
        ' gets scored, so the lookup must return at least one policy whenever the list holds a
        ' password that reaches policy scoring.
        PasswordStrengthPolicies = QueryPasswordStrengthPolicyByPasswordListID(PasswordListID)

        ' Build an ArrayList of Bad Passwords
        If SystemSettings.BadPasswordStrengthIndicator <> "5" Then
            ' The bad-password array is built once, before the loop, and only when the indicator
            ' setting is not "5". With "5" the array stays empty, is never consulted, and every
            ' password is scored by the policy alone.
            BadPasswordsArray = ReturnBadPasswordsArray()
        End If

        Dim items As List(Of PasswordStrengthChart)

        ' Retrieving all passwords from underlying table for specified PasswordListID
        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' The connection is opened just for this query. The reader is disposed explicitly
            ' before the Using block closes the connection.
            oleDBConnection.Open()

            ' Only non-deleted passwords of the requested list are read. The inner join also drops
            ' any password whose list record is missing. PasswordID is selected because
            ' ExtractPasswordValue is given the row key along with the decrypted text.
            StrengthSQL = "SELECT Passwords.PasswordID, Passwords.Password "
            StrengthSQL &= "FROM [Passwords] "
            StrengthSQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            StrengthSQL &= "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.Deleted = 0)"

            Dim command As New SqlCommand(StrengthSQL, oleDBConnection)
            ' A CommandTimeout of 0 makes ADO.NET wait indefinitely for the query to finish. Every
            ' command in this class is set up the same way.
            command.CommandTimeout = 0
            ' AddWithValue infers NVarChar from the .NET string, so the header text is compared
            ' with Passwords.PasswordListID after SQL Server's own type conversion.
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            ' Running query to read the password values
            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()
            ' When the list has no rows, or every row is deleted, the loop never runs. All five
            ' percentages then stay 0, and the method later returns an empty list rather than
            ' Nothing.
            If oleDBReader.HasRows Then
                While oleDBReader.Read()
                    ' Each stored value is passed through CheckNullByte and decrypted. The plain
                    ' text then goes to ExtractPasswordValue together with the table name, key
                    ' column, row id and value column. Whatever that call returns is the text that
                    ' gets scored or looked up in the bad list.
                    PasswordValue = ExtractPasswordValue("Passwords", "PasswordID", oleDBReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(oleDBReader("Password"))))

                    ' If we have imported a Bad Passwords list, then need to use a different function to what style the perecentage indicator displays
                    If SystemSettings.BadPasswordStrengthIndicator <> "5" Then

                        ' First, see if the password exists in the Bad Password list
                        If CheckForBadPasswords(BadPasswordsArray, PasswordValue.ToString()) <> "" Then
                            ' A password found in the bad list skips policy scoring entirely. The
                            ' indicator setting itself (0-4) names the band it is forced into. For
                            ' example, a setting of 1 counts every listed password as Weak,
                            ' however long or varied it is. The setting's text is converted to a
                            ' number for these Case comparisons, and a value outside 0-4 adds the
                            ' password to no band.
                            Select Case SystemSettings.BadPasswordStrengthIndicator
                                Case 0
                                    VeryPoorStrengthCount = VeryPoorStrengthCount + 1
                                Case 1
                                    WeakStrengthCount = WeakStrengthCount + 1
                                Case 2
                                    AverageStrengthCount = AverageStrengthCount + 1
                                Case 3
                                    StrongStrengthCount = StrongStrengthCount + 1
                                Case 4
                                    ExcellentStrengthCount = ExcellentStrengthCount + 1
                            End Select
                        Else
                            ' Only passwords absent from the bad list reach policy scoring. Every
                            ' strength input (weightings, preferred length, minimum counts per
                            ' character class, mixed-case rule) comes from the first policy row.
                            StrengthScore = GetPasswordStrength(PasswordValue.ToString(), PasswordStrengthPolicies(0).CalculationWeightings, PasswordStrengthPolicies(0).PreferredPasswordLength, PasswordStrengthPolicies(0).MinimumLowerCaseCharacters, PasswordStrengthPolicies(0).MinimumNumericCharacters, PasswordStrengthPolicies(0).MinimumSymbolCharacters, PasswordStrengthPolicies(0).MinimumUpperCaseCharacters, PasswordStrengthPolicies(0).RequiresUpperAndLowerCase)

                            ' A score outside 0-4 matches no Case. The password is then counted in
                            ' no band and does not enter TotalCount.
                            Select Case StrengthScore
                                Case 0
                                    VeryPoorStrengthCount = VeryPoorStrengthCount + 1
                                Case 1
                                    WeakStrengthCount = WeakStrengthCount + 1
                                Case 2
                                    AverageStrengthCount = AverageStrengthCount + 1
                                Case 3
                                    StrongStrengthCount = StrongStrengthCount + 1
                                Case 4
                                    ExcellentStrengthCount = ExcellentStrengthCount + 1
                            End Select

                        End If

                    Else

                        ' Indicator "5" path: there is no bad-list lookup, so every password is
                        ' scored purely by the policy and mapped to bands with the same 0-4 rule
                        ' as above.
                        StrengthScore = GetPasswordStrength(PasswordValue.ToString(), PasswordStrengthPolicies(0).CalculationWeightings, PasswordStrengthPolicies(0).PreferredPasswordLength, PasswordStrengthPolicies(0).MinimumLowerCaseCharacters, PasswordStrengthPolicies(0).MinimumNumericCharacters, PasswordStrengthPolicies(0).MinimumSymbolCharacters, PasswordStrengthPolicies(0).MinimumUpperCaseCharacters, PasswordStrengthPolicies(0).RequiresUpperAndLowerCase)

                        Select Case StrengthScore
                            Case 0
                                VeryPoorStrengthCount = VeryPoorStrengthCount + 1
                            Case 1
                                WeakStrengthCount = WeakStrengthCount + 1
                            Case 2
                                AverageStrengthCount = AverageStrengthCount + 1
                            Case 3
                                StrongStrengthCount = StrongStrengthCount + 1
                            Case 4
                                ExcellentStrengthCount = ExcellentStrengthCount + 1
                        End Select

                    End If

                    ' Calculate the percentage of each strength category
                    TotalCount = VeryPoorStrengthCount + WeakStrengthCount + AverageStrengthCount + StrongStrengthCount + ExcellentStrengthCount
                    ' The percentages are recomputed after every row, so only the values after the
                    ' last row reach the result. CInt rounds to the nearest integer, taking the
                    ' even neighbour on an exact .5. For example, 1 Very Poor and 2 Strong give
                    ' 33.3 -> 33 and 66.7 -> 67. Rounding can make the five values total 99 or
                    ' 101; three equal bands give 33 each.
                    LowQuality = CInt(VeryPoorStrengthCount / TotalCount * 100)
                    Improvement = CInt(WeakStrengthCount / TotalCount * 100)
                    Medium = CInt(AverageStrengthCount / TotalCount * 100)
                    Strong = CInt(StrongStrengthCount / TotalCount * 100)
                    Excellent = CInt(ExcellentStrengthCount / TotalCount * 100)
                End While
            End If
            oleDBReader.Dispose()

        End Using

        ' Returning estimated value
        items = New List(Of PasswordStrengthChart)()

        ' The outer test passes only if at least one band rounded to a non-zero percentage. With
        ' no scored passwords it fails, and the empty list created above is returned.
        If Not (LowQuality = 0 And Improvement = 0 And Medium = 0 And Strong = 0 And Excellent = 0) Then
            Dim PasswordStrengthChart As New PasswordStrengthChart

            ' Each band is added only when its percentage is non-zero. A band holding 1 of 300
            ' passwords rounds 0.33 down to 0 and is omitted, even though its count is 1.
            If LowQuality <> 0 Then
                PasswordStrengthChart.StrengthType = "Very Poor"
                PasswordStrengthChart.Value = LowQuality
                items.Add(PasswordStrengthChart)
            End If

            If Improvement <> 0 Then
                ' A new object is created for every band because items stores references. Reusing
                ' one instance would leave every entry showing the last band assigned.
                PasswordStrengthChart = New PasswordStrengthChart
                PasswordStrengthChart.StrengthType = "Weak"
                PasswordStrengthChart.Value = Improvement
                items.Add(PasswordStrengthChart)
            End If

            If Medium <> 0 Then
                PasswordStrengthChart = New PasswordStrengthChart
                PasswordStrengthChart.StrengthType = "Average"
                PasswordStrengthChart.Value = Medium
                items.Add(PasswordStrengthChart)
            End If

            If Strong <> 0 Then
                PasswordStrengthChart = New PasswordStrengthChart
                PasswordStrengthChart.StrengthType = "Strong"
                PasswordStrengthChart.Value = Strong
                items.Add(PasswordStrengthChart)
            End If

            If Excellent <> 0 Then
                PasswordStrengthChart = New PasswordStrengthChart
                PasswordStrengthChart.StrengthType = "Excellent"
                PasswordStrengthChart.Value = Excellent
                items.Add(PasswordStrengthChart)
            End If

        End If
        Return items

    End Function


    ''' <summary>
    ''' TopActivity action: returns up to five users with the most audit records against the list in
    ''' the PasswordListID header over the last 30 days. Each entry carries the user's id, first
    ''' name, surname and record count, highest count first.
    ''' </summary>
    <ActionName("TopActivity")> _
    Public Function GetTopActivityChart(ByVal id As String) As IEnumerable(Of TopActivityChart)
        Dim Sql As String = ""
        Dim UserID As String = ""
        Dim PasswordListID As String = ""
        Dim APIKey As String = ""

        ' Check if APIKey attribute was specified in the http header
        If Not Request.Headers.Contains("APIKey") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
        Else
            ' Get APIKey from the http header if present
            APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If Not Request.Headers.Contains("UserID") Then
            ' As in GetPasswordStrengthChart, UserID and PasswordListID come from headers, and a
            ' missing header is reported as Unauthorized with this action's name in the message.
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetTopActivityChart."), False)
        Else
            ' Get UserID from the http header if present
            UserID = Request.Headers.GetValues("UserID").FirstOrDefault()
        End If

        If Not Request.Headers.Contains("PasswordListID") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetTopActivityChart."), False)
        Else
            ' Get PasswordListID from the http header if present
            PasswordListID = Request.Headers.GetValues("PasswordListID").FirstOrDefault()
        End If

        ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
        If QueryUsersAPIKey(UserID) <> APIKey.ToString() Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
        End If

        ' The list is created before the query, so an audit result with no rows produces an empty
        ' collection.
        Dim items As List(Of TopActivityChart) = New List(Of TopActivityChart)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' Grouping by UserID, FirstName and Surname together means a user whose name text
            ' differs between audit rows appears as separate entries, each with its own count.
            ' When several groups tie for fifth place, TOP 5 without WITH TIES keeps whichever the
            ' server returns first. The 30-day window is measured from the database server's clock
            ' through GetDate().
            Sql = "SELECT TOP 5 UserID, FirstName, Surname, COUNT(UserID) As ActivityCount "
            ' The with (nolock) hint reads the audit table without taking shared locks, so the
            ' counts can include rows from transactions that have not yet committed.
            Sql &= "FROM [Auditing] with (nolock) "
            Sql &= "WHERE (PasswordListID = @PasswordListID) AND (AuditDate >= DATEADD(day, -30, GetDate())) "
            Sql &= "GROUP BY UserID, FirstName, Surname "
            Sql &= "ORDER BY ActivityCount DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()
            If oleDBReader.HasRows Then
                While oleDBReader.Read()
                    Dim TopActivityChart As New TopActivityChart

                    TopActivityChart.UserID = oleDBReader("UserID").ToString()
                    TopActivityChart.FirstName = oleDBReader("FirstName").ToString()
                    TopActivityChart.Surname = oleDBReader("Surname").ToString()
                    ' ActivityCount is COUNT(UserID), which ignores NULLs. Audit rows with no
                    ' UserID therefore form one group whose count is 0.
                    TopActivityChart.Value = oleDBReader("ActivityCount")
                    items.Add(TopActivityChart)
                End While
            End If
            oleDBReader.Dispose()
        End Using

        Return items
    End Function

    ''' <summary>
    ''' HomePageStatistics action: builds two monthly series of audit counts over every list the
    ''' user can reach from PasswordListID. "All Users Events" covers everyone's activity, and "My
    ''' Events" covers only the UserID header's user. The user series is padded with zero counts for
    ''' months where only others were active, sorted, and appended after the all-users points. A
    ''' result of two or fewer points collapses to a single "No Data" placeholder.
    ''' </summary>
    <ActionName("HomePageStatistics")> _
    Public Function GetHomePageChart(ByVal id As String) As IEnumerable(Of HomePageChart)
        Dim Sql As String = ""
        Dim UserID As String = ""
        Dim PasswordListID As String = ""
        Dim APIKey As String = ""

        ' Check if APIKey attribute was specified in the http header
        If Not Request.Headers.Contains("APIKey") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
        Else
            ' Get APIKey from the http header if present
            APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If Not Request.Headers.Contains("UserID") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetHomePageChart."), False)
        Else
            ' Get UserID from the http header if present
            UserID = Request.Headers.GetValues("UserID").FirstOrDefault()
        End If

        If Not Request.Headers.Contains("PasswordListID") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred reading header attributes in the GET request for GetHomePageChart."), False)
        Else
            ' Get PasswordListID from the http header if present
            PasswordListID = Request.Headers.GetValues("PasswordListID").FirstOrDefault()
        End If
        ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
        If QueryUsersAPIKey(UserID) <> APIKey.ToString() Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
        End If

        ' PasswordListID "0" selects every accessible list; any other id selects that list and its
        ' descendants. The helper falls back to "0" instead of returning an empty string, so the
        ' validation below runs on every call.
        PasswordListsToSearch = DetermineAllPasswordListIDValues(UserID, PasswordListID)
        If PasswordListsToSearch <> "" Then
            ' The id list is concatenated into both audit queries' IN clauses, so it is first
            ' passed to ValidateNumericSQLInClause. A failure is reported as Forbidden, with True
            ' as the last argument rather than the False used for the key errors.
            If Not ValidateNumericSQLInClause(PasswordListsToSearch) Then
                ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Input parameters malformed."), True)
            End If
        End If

        ' Columns added without a type default to String in ADO.NET, so dates and counts are
        ' stored here as text. CustomTable mirrors the all-users months, and CustomTable2 collects
        ' the user's months plus the zero padding added later.
        Dim CustomTable As DataTable = New DataTable()
        CustomTable.Columns.Add("LastDateMonth")
        CustomTable.Columns.Add("Year")
        CustomTable.Columns.Add("Month")
        CustomTable.Columns.Add("Count")
        CustomTable.Columns.Add("QueryType")

        Dim CustomTable2 As DataTable = New DataTable()
        CustomTable2.Columns.Add("LastDateMonth")
        CustomTable2.Columns.Add("Year")
        CustomTable2.Columns.Add("Month")
        CustomTable2.Columns.Add("Count")
        CustomTable2.Columns.Add("QueryType")

        Dim items As List(Of HomePageChart) = New List(Of HomePageChart)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' TOP 12 with descending year and month keeps the twelve most recent months that have
            ' any audit rows. These are not twelve consecutive calendar months: a month with no
            ' activity has no row and is simply skipped.
            Sql = "SELECT TOP 12 YEAR(AuditDate) AS 'Year', MONTH(AuditDate) AS 'Month', COUNT(AuditID) AS Count "
            Sql &= "FROM [Auditing] with (nolock) "
            Sql &= "WHERE (Auditing.PasswordListID IN "
            ' The IN list is the comma-separated string from DetermineAllPasswordListIDValues. For
            ' example, "4,9" gives IN (4,9), and its "0" fallback gives IN (0).
            Sql &= "(" & PasswordListsToSearch & ") "
            Sql &= ") "

            Sql &= "GROUP BY YEAR(AuditDate), MONTH(AuditDate) "
            Sql &= "ORDER BY YEAR(AuditDate) DESC, MONTH(AuditDate) DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0

            Dim oleDBReaderGetAuditingViewData As SqlDataReader
            oleDBReaderGetAuditingViewData = command.ExecuteReader()
            If oleDBReaderGetAuditingViewData.HasRows Then

                While oleDBReaderGetAuditingViewData.Read()
                    ' The last day of the returned month is built as text and converted to a Date.
                    ' For month 4 the text ends in -4-30, and DaysInMonth makes month 2 end on day
                    ' 28 or 29 depending on the year. The implicit string-to-Date conversion
                    ' parses with the current culture.
                    Dim LastDateMonth As Date = oleDBReaderGetAuditingViewData("Year") & "-" & oleDBReaderGetAuditingViewData("Month") & "-" & DateTime.DaysInMonth(oleDBReaderGetAuditingViewData("Year"), oleDBReaderGetAuditingViewData("Month"))
                    ' "MMM" gives the current culture's abbreviated month name, which becomes the
                    ' point's MonthValue label.
                    Dim MonthValue As String = LastDateMonth.ToString("MMM")
                    Dim YearValue As String = oleDBReaderGetAuditingViewData("Year").ToString()
                    Dim CountValue As String = oleDBReaderGetAuditingViewData("Count").ToString()

                    Dim HomePageChart As New HomePageChart
                    HomePageChart.LastDateMonth = LastDateMonth

                    HomePageChart.MonthValue = MonthValue
                    HomePageChart.YearValue = YearValue
                    HomePageChart.Value = CountValue
                    HomePageChart.QueryType = "All Users Events"
                    items.Add(HomePageChart)

                    ' Each all-users month is also recorded in CustomTable, so the merge loop
                    ' after both queries can find months that are missing from the user's own
                    ' series.
                    CustomTable.Rows.Add(LastDateMonth, YearValue, MonthValue, CountValue, "All Users Events")

                End While
            End If
            oleDBReaderGetAuditingViewData.Dispose()

        End Using

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            Sql = "SELECT TOP 12 YEAR(AuditDate) AS 'Year', MONTH(AuditDate) AS 'Month', COUNT(AuditID) AS Count "
            Sql &= "FROM [Auditing] with (nolock) "
            Sql &= "WHERE (Auditing.PasswordListID In "
            Sql &= "(" & PasswordListsToSearch & ") "
            Sql &= ") "

            ' Same monthly count, further restricted to the requesting user through the @UserID
            ' parameter. Its rows go only into CustomTable2, not straight into items.
            Sql &= "AND (Auditing.UserID = @UserID) "
            Sql &= "GROUP BY YEAR(AuditDate), MONTH(AuditDate) "
            Sql &= "ORDER BY YEAR(AuditDate) DESC, MONTH(AuditDate) DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            command.Parameters.AddWithValue("@UserID", UserID)

            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()
            If oleDBReader.HasRows Then
                While oleDBReader.Read()

                    Dim LastDateMonth As Date = oleDBReader("Year") & "-" & oleDBReader("Month") & "-" & DateTime.DaysInMonth(oleDBReader("Year"), oleDBReader("Month"))
                    Dim MonthValue As String = LastDateMonth.ToString("MMM")
                    Dim YearValue As String = oleDBReader("Year").ToString()
                    Dim CountValue As String = oleDBReader("Count").ToString()

                    ' Rows are held in the table rather than added to items, because the
                    ' zero-padded months still have to be merged in and the whole set sorted.
                    CustomTable2.Rows.Add(LastDateMonth, YearValue, MonthValue, CountValue, "My Events")
                End While
            End If
            oleDBReader.Dispose()

        End Using

        ' For each all-users month missing from the user's table, a row with count "0" is added,
        ' so the user series covers those months too. For example, all-users months 5, 4, 3 and
        ' user month 4 leave the user table with 4 plus zero rows for 5 and 3. The match compares
        ' LastDateMonth text, which both tables fill from the same Date-to-string conversion.
        For Each Row As DataRow In CustomTable.Rows
            If QueryValueExistsInDataTable(CustomTable2, "LastDateMonth", Row("LastDateMonth").ToString()) = False Then
                CustomTable2.Rows.Add(Row("LastDateMonth"), Row("Year"), Row("Month"), "0", "My Events")
            End If
        Next

        ' The merged user rows go through SortDataTable on LastDateMonth, descending, and are then
        ' copied into items after all the all-users points.
        Dim table As DataTable = SortDataTable(CustomTable2, "LastDateMonth", "DESC")

        For Each Row As DataRow In table.Rows
            Dim HomePageChart As New HomePageChart
            ' Values are copied out of the string columns, so Count is the text written above;
            ' padded months carry "0".
            HomePageChart.LastDateMonth = Row("LastDateMonth")
            HomePageChart.MonthValue = Row("Month")
            HomePageChart.YearValue = Row("Year")
            HomePageChart.Value = Row("Count")
            HomePageChart.QueryType = "My Events"

            items.Add(HomePageChart)
        Next
        ' The three tables live only inside this method, so each is disposed once items holds the
        ' values it needs.
        table.Dispose()

        CustomTable.Dispose()
        CustomTable2.Dispose()

        ' With activity in just one month, there is one all-users point plus one user point (real
        ' or padded), giving two items. Any result of two or fewer items is therefore replaced by
        ' a single item whose QueryType is "No Data" and whose Value is "1".
        If items.Count <= 2 Then
            items.Clear()
            Dim HomePageChart As New HomePageChart
            HomePageChart.LastDateMonth = "2013-01-30"
            HomePageChart.MonthValue = ""
            HomePageChart.YearValue = ""
            HomePageChart.Value = "1"
            HomePageChart.QueryType = "No Data"

            items.Add(HomePageChart)
        End If

        Return items
    End Function

    ''' <summary>
    ''' RemoteSessionStatistics action: counts audit rows whose Activity is "Remote Session
    ''' Connection" in one-minute buckets. It returns the twelve most recent minutes that had any,
    ''' newest first. The query is not filtered by user or list; id is used only for the API key
    ''' lookup.
    ''' </summary>
    <ActionName("RemoteSessionStatistics")> _
    Public Function GetRemoteSessionChart(ByVal id As String) As IEnumerable(Of RemoteSessionChart)
        ' Underscores in id become backslashes before it is used as the user id, so "A_B" is
        ' looked up as "A\B".
        id = id.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If Not Request.Headers.Contains("APIKey") Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An Error has occurred trying To validate the API Key required To retrieve charting data. Please check If the user's API Key value has been specified, and is correct."), False)
        End If

        ' Get APIKey from the http header
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
        If QueryUsersAPIKey(id) <> APIKey.ToString() Then
            ' Here the user id for the key lookup is the route id, not a UserID header as in the
            ' first three actions.
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
        End If

        Dim Sql As String

        ' Add objects to list object
        Dim items As List(Of RemoteSessionChart) = New List(Of RemoteSessionChart)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' DATEADD(minute, DATEDIFF(minute, 0, d), 0) truncates each AuditDate to the start of
            ' its minute, so connections at 10:15:05 and 10:15:59 share one bucket. MONTH is also
            ' grouped on so it can be selected, but it does not split buckets, because one minute
            ' always lies within one month.
            Sql = "SELECT TOP 12 DATEADD(minute, DateDiff(minute, 0, Auditing.AuditDate), 0) AS Interval, MONTH(Auditing.AuditDate) AS 'Month', Count(Auditing.AuditID) AS RemoteSessionCount "
            Sql &= "FROM [Auditing] with (nolock) "
            Sql &= "WHERE (Auditing.Activity = 'Remote Session Connection') "
            Sql &= "GROUP BY DateAdd(minute, DateDiff(minute, 0, Auditing.AuditDate), 0), MONTH(Auditing.AuditDate)  "
            Sql &= "ORDER BY Interval DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0

            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()
            If oleDBReader.HasRows Then
                While oleDBReader.Read()
                    Dim RemoteSessionChart As New RemoteSessionChart

                    ' Interval comes back as a datetime, and the labels are derived from it: "MMM"
                    ' gives the month abbreviation, "dd" a two-digit day, and "H:mm" a 24-hour
                    ' time with no leading zero on the hour, e.g. 9:05 or 14:30.
                    RemoteSessionChart.Interval = oleDBReader("Interval")
                    RemoteSessionChart.MonthValue = RemoteSessionChart.Interval.ToString("MMM")
                    RemoteSessionChart.DayValue = RemoteSessionChart.Interval.ToString("dd")
                    RemoteSessionChart.TimeValue = RemoteSessionChart.Interval.ToString("H:mm")
                    RemoteSessionChart.Value = oleDBReader("RemoteSessionCount").ToString()
                    items.Add(RemoteSessionChart)
                End While
            End If
            oleDBReader.Dispose()

        End Using

        ' No Data configuration
        If items.Count <= 2 Then
            items.Clear()
            Dim RemoteSessionChart As New RemoteSessionChart
            RemoteSessionChart.Interval = "2013-01-30"
            RemoteSessionChart.MonthValue = ""
            RemoteSessionChart.DayValue = ""
            RemoteSessionChart.TimeValue = ""
            RemoteSessionChart.Value = "1"
            items.Add(RemoteSessionChart)
        End If

        Return items
    End Function

    ''' <summary>
    ''' AuditingChart action: returns one item per month for the last Duration months, newest first,
    ''' each holding the number of audit rows in that month. The count can be narrowed by platform,
    ''' activity and site, and read from either the live or the archive table. Months with no
    ''' matching rows keep Value 0. One fixed route id, compared case-insensitively after underscore
    ''' replacement, skips the API key check.
    ''' </summary>
    <ActionName("AuditingChart")> _
    Public Function GetAuditingChart(ByVal id As String, ByVal Platform As String, ByVal ActivityType As String, ByVal Duration As Integer, ByVal SiteID As String, ByVal ArchivedData As String) As IEnumerable(Of HomePageChart)
        Dim Sql As String
        Dim APIKey As String

        id = id.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If id.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            ' Any other id must send an APIKey header that matches the key stored for that id.
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(id) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        Dim items As List(Of HomePageChart) = New List(Of HomePageChart)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            Sql = "SELECT YEAR(AuditDate) AS 'Year', MONTH(AuditDate) AS 'Month', COUNT(AuditID) AS Count "
            ' ArchivedData "0" reads Auditing; any other text, including an empty string, reads
            ' AuditingArchive.
            If ArchivedData.ToLower() = "0" Then
                Sql &= "FROM [Auditing] with (nolock) "
            Else
                Sql &= "FROM [AuditingArchive] with (nolock) "
            End If

            ' The window starts Duration months before the database server's current time, so it
            ' begins partway through a month. With Duration 3, the query includes the tail of the
            ' month three back, but only three buckets are built below (this month and the two
            ' before it). Rows from that earliest partial month match no bucket and are dropped.
            Sql &= "WHERE (AuditDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "

            ' Each optional filter is added to the SQL text here and as a parameter further down,
            ' under the same condition. The two condition sets must stay identical, or the command
            ' text and its parameters will disagree. "All Platforms", "All Activities" and an
            ' empty SiteID each mean no filter.
            If Platform <> "All Platforms" Then
                Sql &= "AND (Platform = @Platform) "
            End If

            If ActivityType <> "All Activities" Then
                Sql &= "AND (Activity = @ActivityType) "
            End If

            If SiteID <> "" Then
                Sql &= "AND (SiteID = @SiteID) "
            End If

            Sql &= "GROUP BY YEAR(AuditDate), MONTH(AuditDate) "
            Sql &= "ORDER BY YEAR(AuditDate) DESC, MONTH(AuditDate) DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            ' The SQL negates @Duration inside DATEADD, so a positive Duration reaches back in
            ' time.
            command.Parameters.AddWithValue("@Duration", Duration)
            If Platform <> "All Platforms" Then
                command.Parameters.AddWithValue("@Platform", Platform)
            End If
            If ActivityType <> "All Activities" Then
                command.Parameters.AddWithValue("@ActivityType", ActivityType)
            End If
            If SiteID <> "" Then command.Parameters.AddWithValue("@SiteID", SiteID)

            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()

            ' The starting point is the last day of the current month, written as year-month-day
            ' text without zero padding and taken from the application server's clock (Now).
            Dim LastDateMonth As String = Now.Year & "-" & Now.Month & "-" & DateTime.DaysInMonth(Now.Year, Now.Month)

            Dim i As Integer = 0
            ' Builds Duration buckets with Value 0, newest month first. A Duration of 0 or less
            ' builds none, so the result is then empty whatever the query returns.
            For i = 0 To Duration - 1
                Dim HomePageChart As New HomePageChart
                ' The text is converted when stored in LastDateMonth, and the month label,
                ' MonthInteger and YearValue are all read back from that converted date.
                HomePageChart.LastDateMonth = LastDateMonth
                HomePageChart.MonthValue = HomePageChart.LastDateMonth.ToString("MMM")
                HomePageChart.MonthInteger = CDate(LastDateMonth).Month
                HomePageChart.YearValue = Year(HomePageChart.LastDateMonth)
                HomePageChart.Value = 0
                HomePageChart.QueryType = ActivityType
                items.Add(HomePageChart)
                ' Stepping back one month from a month's last day clamps to the shorter month. Day
                ' 31 of month 3 moves to day 28 or 29 of month 2, and from there to day 28 of
                ' month 1, not 31. Matching uses only year and month, so the drifting day has no
                ' effect. ToString writes the date in the current culture's format, which CDate
                ' parses on the next step.
                LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
            Next


            If oleDBReader.HasRows Then
                While oleDBReader.Read()

                    i = 0
                    For i = 0 To Duration - 1
                        ' Each aggregated row is compared with every bucket by year and month
                        ' number. At most one bucket can match, since the buckets are distinct
                        ' months, and that bucket's Value is overwritten with the count text. Rows
                        ' outside the bucket range change nothing.
                        If oleDBReader("Year") = items(i).YearValue And oleDBReader("Month") = items(i).MonthInteger Then
                            items(i).Value = oleDBReader("Count").ToString()
                        End If
                    Next

                End While
            End If

            oleDBReader.Dispose()

        End Using

        Return items
    End Function

    ''' <summary>
    ''' AuditingChartPasswordResets action: the same month-bucket chart as AuditingChart, but over
    ''' PR_Auditing, with no site filter, no archive choice and no API key check for the fixed id.
    ''' </summary>
    <ActionName("AuditingChartPasswordResets")> _
    Public Function GetAuditingChartPasswordResets(ByVal id As String, ByVal Platform As String, ByVal ActivityType As String, ByVal Duration As Integer) As IEnumerable(Of HomePageChart)
        Dim Sql As String
        Dim APIKey As String

        id = id.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If id.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(id) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        Dim items As List(Of HomePageChart) = New List(Of HomePageChart)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            Sql = "SELECT YEAR(AuditDate) AS 'Year', MONTH(AuditDate) AS 'Month', COUNT(AuditID) AS Count "
            Sql &= "FROM [PR_Auditing] with (nolock) "
            ' The window matches AuditingChart's, so rows from the partial month Duration months
            ' back fall outside every bucket.
            Sql &= "WHERE (AuditDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "

            If Platform <> "All Platforms" Then
                Sql &= "AND (Platform = @Platform) "
            End If

            If ActivityType <> "All Activities" Then
                Sql &= "AND (Activity = @ActivityType) "
            End If

            Sql &= "GROUP BY YEAR(AuditDate), MONTH(AuditDate) "
            Sql &= "ORDER BY YEAR(AuditDate) DESC, MONTH(AuditDate) DESC"

            Dim command As New SqlCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            command.Parameters.AddWithValue("@Duration", Duration)
            ' As in AuditingChart, the parameters are added under the same conditions that added
            ' their SQL fragments.
            If Platform <> "All Platforms" Then
                command.Parameters.AddWithValue("@Platform", Platform)
            End If
            If ActivityType <> "All Activities" Then
                command.Parameters.AddWithValue("@ActivityType", ActivityType)
            End If

            Dim oleDBReader As SqlDataReader
            oleDBReader = command.ExecuteReader()

            ' Buckets here also start from Now; the PR_Statistics reports below take the current
            ' time from GetCurrentDateTime instead.
            Dim LastDateMonth As String = Now.Year & "-" & Now.Month & "-" & DateTime.DaysInMonth(Now.Year, Now.Month)

            Dim i As Integer = 0
            For i = 0 To Duration - 1
                Dim HomePageChart As New HomePageChart
                HomePageChart.LastDateMonth = LastDateMonth
                HomePageChart.MonthValue = HomePageChart.LastDateMonth.ToString("MMM")
                HomePageChart.MonthInteger = CDate(LastDateMonth).Month
                HomePageChart.YearValue = Year(HomePageChart.LastDateMonth)
                HomePageChart.Value = 0
                HomePageChart.QueryType = ActivityType
                items.Add(HomePageChart)
                LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
            Next


            If oleDBReader.HasRows Then
                While oleDBReader.Read()

                    Dim LastDateMonthX As String = oleDBReader("Year") & "-" & oleDBReader("Month") & "-" & DateTime.DaysInMonth(oleDBReader("Year"), oleDBReader("Month"))

                    i = 0
                    For i = 0 To Duration - 1
                        ' Matching works as in AuditingChart: on year and month number, with the
                        ' count text replacing the bucket's 0.
                        If oleDBReader("Year") = items(i).YearValue And oleDBReader("Month") = items(i).MonthInteger Then
                            items(i).Value = oleDBReader("Count").ToString()
                        End If
                    Next

                End While
            End If
            oleDBReader.Dispose()

        End Using

        Return items
    End Function


    ''' <summary>
    ''' TotalUsersVSEnrolledUsers action: returns two series from PR_Statistics, "Enrolled Users"
    ''' and "Total Users". Duration selects the shape. 0 gives one pair of points per statistics row
    ''' since the first of the current month, and 1 gives one pair per row for the last 30 days. Any
    ''' larger value gives a pair of month buckets for each of the last Duration months. A negative
    ''' Duration matches no branch and returns an empty list.
    ''' </summary>
    <ActionName("TotalUsersVSEnrolledUsers")> _
    Public Function GetTotalUsersVSEnrolledUsersReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' Current-month mode: DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) is midnight on
            ' the first day of the current month, so every row dated this month is returned,
            ' oldest first.
            If Duration = 0 Then
                Sql = "SELECT StatDate, TotalUsers, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ' In the daily modes the two series are interleaved: each row adds an
                        ' enrolled item and then a total item with the same date. Labels use "MMM
                        ' dd", and YearValue is the fixed text "0".
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("TotalEnrolledUsers").ToString()
                        ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("TotalUsers").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Total Users"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, TotalUsers, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                ' Rolling 30 days back from the database's current time, rather than starting at a
                ' calendar-month boundary as Duration 0 does.
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("TotalEnrolledUsers").ToString()
                        ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("TotalUsers").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Total Users"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' Each StatDate becomes its month's last day. Adding DATEDIFF(m,0,d)+1 months to
                ' the base date gives the first instant of the next month; subtracting one second
                ' gives the last second of this month; CONVERT(date, ...) drops the time. Any day
                ' in month 4 therefore becomes day 30 of month 4.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, TotalUsers, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                ' Grouping also on TotalUsers and TotalEnrolledUsers means a month with several
                ' distinct value pairs returns several rows. The fill loop lets each of them
                ' overwrite the bucket, so the last such row read for that month is the one kept.
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate), TotalUsers, TotalEnrolledUsers "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                ' Bucket dates come from GetCurrentDateTime, while the SQL window is measured from
                ' the database's GETDATE().
                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                ' The first Duration items are the "Enrolled Users" buckets and the next Duration
                ' items are "Total Users", both newest first. The fill loops depend on this
                ' layout: with Duration 3, enrolled buckets sit at indexes 0-2 and total buckets
                ' at 3-5.
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                ' The start date is reset so the second series covers exactly the same months as
                ' the first.
                LastDateMonth = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                i = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Total Users"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            ' Buckets are matched by year and by comparing the first three letters
                            ' of MonthName with the "MMM" label stored earlier. Both come from the
                            ' current culture, so they agree only where that culture's
                            ' abbreviation equals the first three letters of the full month name.
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("TotalEnrolledUsers").ToString()
                                ' A matched bucket also takes the row's month-end date text in
                                ' place of the date computed for it.
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                        ' The same match over the second half of the list, indexes Duration
                        ' through 2*Duration-1, writes TotalUsers into that month's "Total Users"
                        ' bucket.
                        For i = Duration To ((Duration * 2) - 1)
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("TotalUsers").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' UnlocksPortalVSAdmin action: the same three Duration modes and two-series layout as
    ''' TotalUsersVSEnrolledUsers, comparing portal unlocks with admin unlocks. In the monthly mode
    ''' the counts are summed per month rather than grouped by value, so each month yields exactly
    ''' one row.
    ''' </summary>
    <ActionName("UnlocksPortalVSAdmin")> _
    Public Function GetUnlocksPortalVSAdminReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' Modes 0 and 1 return each row's raw AccountUnlocksPortal and AccountUnlocksAdmin
            ' values with no summing, two interleaved items per row.
            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountUnlocksPortal, AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("AccountUnlocksAdmin").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Admin Unlocks"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountUnlocksPortal, AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("AccountUnlocksAdmin").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Admin Unlocks"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' Grouping by the month-end date and MONTH(StatDate) gives one row per calendar
                ' month, and SUM adds up that month's daily counts. For example, daily portal
                ' unlocks of 2, 0 and 5 in one month give 7.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountUnlocksPortal) AS AccountUnlocksPortal, SUM(AccountUnlocksAdmin) AS AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                ' Portal buckets fill the first Duration items and admin buckets the next Duration
                ' items, in the same newest-first order.
                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                LastDateMonth = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                i = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Admin Unlocks"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            ' Month matching again relies on MonthName's first three letters
                            ' equalling the culture's "MMM" label. A matched portal bucket takes
                            ' the monthly sum and the row's month-end date.
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountUnlocksPortal").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                        ' The second half of items, indexes Duration through 2*Duration-1,
                        ' receives the admin unlock sums.
                        For i = Duration To ((Duration * 2) - 1)
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountUnlocksAdmin").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' ResetsPortalVSAdmin action: the two-series report for portal resets versus admin resets,
    ''' with daily values in modes 0 and 1 and monthly sums as in UnlocksPortalVSAdmin.
    ''' </summary>
    <ActionName("ResetsPortalVSAdmin")> _
    Public Function GetResetsPortalVSAdminReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' Current-month mode: two items per statistics row, "Portal Resets" first and then
            ' "Admin Resets", both dated with the row's StatDate.
            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountResetsPortal, AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Resets"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("AccountResetsAdmin").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Admin Resets"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountResetsPortal, AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Resets"
                        items.Add(ChartUsersVsEnrolled)

                        Dim ChartUsersVsEnrolled2 As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled2.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled2.MonthValue = ChartUsersVsEnrolled2.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled2.YearValue = "0"
                        ChartUsersVsEnrolled2.Value = oleDBReader("AccountResetsAdmin").ToString()
                        ChartUsersVsEnrolled2.QueryType = "Admin Resets"
                        items.Add(ChartUsersVsEnrolled2)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' Monthly sums of both reset columns, one row per month, keyed by the month-end
                ' date.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountResetsPortal) AS AccountResetsPortal, SUM(AccountResetsAdmin) AS AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                ' Portal reset buckets come first, then admin reset buckets, each starting from
                ' the last day of the current month.
                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Portal Resets"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                LastDateMonth = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                i = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Admin Resets"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountResetsPortal").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                        ' The admin reset sums go into the second half of the list, at the same
                        ' month positions as their portal counterparts.
                        For i = Duration To ((Duration * 2) - 1)
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountResetsAdmin").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' EnrolledUsersTrend action: a single-series version returning only "Enrolled Users", in the
    ''' same three Duration modes. In the monthly mode the list holds exactly Duration items.
    ''' </summary>
    <ActionName("EnrolledUsersTrend")> _
    Public Function GetEnrolledUsersTrendReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' Daily modes add one item per statistics row, since there is no second series to
            ' interleave.
            If Duration = 0 Then
                Sql = "SELECT StatDate, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("TotalEnrolledUsers").ToString()
                        ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("TotalEnrolledUsers").ToString()
                        ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, TotalEnrolledUsers "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                ' Like the two-series report, this groups on the enrolled value itself. A month
                ' whose value changed returns one row per distinct value, and the last one read is
                ' kept.
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate), TotalEnrolledUsers "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                ' Only one set of Duration buckets is built, so the fill loop covers indexes 0
                ' through Duration-1 and nothing more.
                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Enrolled Users"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("TotalEnrolledUsers").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' UnlocksPortal action: a single series of portal unlocks, with daily values in modes 0 and 1
    ''' and monthly sums for larger Duration values.
    ''' </summary>
    <ActionName("UnlocksPortal")> _
    Public Function GetUnlocksPortalTrendReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountUnlocksPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountUnlocksPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' One row per month, holding that month's summed portal unlocks.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountUnlocksPortal) AS AccountUnlocksPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Portal Unlocks"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            ' A matched bucket takes the month's sum and its month-end date;
                            ' months without statistics rows stay at 0.
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountUnlocksPortal").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' UnlocksAdmin action: a single series of admin unlocks, built like UnlocksPortal from the
    ''' AccountUnlocksAdmin column.
    ''' </summary>
    <ActionName("UnlocksAdmin")> _
    Public Function GetUnlocksAdminTrendReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksAdmin").ToString()
                        ChartUsersVsEnrolled.QueryType = "Admin Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountUnlocksAdmin").ToString()
                        ChartUsersVsEnrolled.QueryType = "Admin Unlocks"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' One row per month, holding the summed admin unlocks.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountUnlocksAdmin) AS AccountUnlocksAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Admin Unlocks"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountUnlocksAdmin").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' ResetsPortal action: a single series of portal resets, built like UnlocksPortal from the
    ''' AccountResetsPortal column.
    ''' </summary>
    <ActionName("ResetsPortal")> _
    Public Function GetResetsPortalTrendReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountResetsPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Resets"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountResetsPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsPortal").ToString()
                        ChartUsersVsEnrolled.QueryType = "Portal Resets"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' One row per month, holding the summed portal resets.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountResetsPortal) AS AccountResetsPortal "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Portal Resets"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountResetsPortal").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' ResetsAdmin action: a single series of admin resets, built like UnlocksPortal from the
    ''' AccountResetsAdmin column.
    ''' </summary>
    <ActionName("ResetsAdmin")> _
    Public Function GetResetsAdminTrendReport(ByVal ID As String, ByVal Duration As Integer) As IEnumerable(Of ChartUsersVsEnrolled)
        Dim Sql As String

        ID = ID.Replace("_", "\")

        ' Check if APIKey attribute was specified in the http header
        If ID.ToString().ToLower() <> "passwordstate\emergencyaccess" Then
            If Not Request.Headers.Contains("APIKey") Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value has been specified, and is correct."), False)
            End If

            ' Get APIKey from the http header
            Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

            ' Check if UserID and APIKey combination are a match. We don't expose any API methods unless this succeeds.
            If QueryUsersAPIKey(ID) <> APIKey.ToString() Then
                ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key required to retrieve charting data. Please check if the user's API Key value is correct."), False)
            End If
        End If

        ' Add objects to list object
        Sql = ""
        Dim items As List(Of ChartUsersVsEnrolled) = New List(Of ChartUsersVsEnrolled)()

        Using oleDBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            If Duration = 0 Then
                Sql = "SELECT StatDate, AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE StatDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsAdmin").ToString()
                        ChartUsersVsEnrolled.QueryType = "Admin Resets"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration = 1 Then
                Sql = "SELECT StatDate, AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(DAY, -30, GETDATE())) "
                Sql &= "ORDER BY StatDate ASC "

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()
                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                        ChartUsersVsEnrolled.LastDateMonth = oleDBReader("StatDate")
                        ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM dd")
                        ChartUsersVsEnrolled.YearValue = "0"
                        ChartUsersVsEnrolled.Value = oleDBReader("AccountResetsAdmin").ToString()
                        ChartUsersVsEnrolled.QueryType = "Admin Resets"
                        items.Add(ChartUsersVsEnrolled)

                    End While
                End If
                oleDBReader.Dispose()
            End If

            If Duration > 1 Then
                ' One row per month, holding the summed admin resets.
                Sql = "SELECT CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))) AS StatDate, SUM(AccountResetsAdmin) AS AccountResetsAdmin "
                Sql &= "FROM [PR_Statistics] "
                Sql &= "WHERE (StatDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                Sql &= "GROUP BY CONVERT(date, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,StatDate)+1,0))), MONTH(StatDate) "
                Sql &= "ORDER BY StatDate"

                Dim command As New SqlCommand(Sql, oleDBConnection)
                command.CommandTimeout = 0
                command.Parameters.AddWithValue("@Duration", Duration)

                Dim oleDBReader As SqlDataReader
                oleDBReader = command.ExecuteReader()

                Dim LastDateMonth As String = GetCurrentDateTime().Year & "-" & GetCurrentDateTime().Month & "-" & DateTime.DaysInMonth(GetCurrentDateTime().Year, GetCurrentDateTime().Month)

                Dim i As Integer = 0
                For i = 0 To Duration - 1
                    Dim ChartUsersVsEnrolled As New ChartUsersVsEnrolled
                    ChartUsersVsEnrolled.LastDateMonth = LastDateMonth
                    ChartUsersVsEnrolled.MonthValue = ChartUsersVsEnrolled.LastDateMonth.ToString("MMM")
                    ChartUsersVsEnrolled.YearValue = Year(ChartUsersVsEnrolled.LastDateMonth)
                    ChartUsersVsEnrolled.Value = 0
                    ChartUsersVsEnrolled.QueryType = "Admin Resets"
                    items.Add(ChartUsersVsEnrolled)
                    LastDateMonth = DateAdd(DateInterval.Month, -1, CDate(LastDateMonth)).ToString()
                Next

                If oleDBReader.HasRows Then
                    While oleDBReader.Read()

                        Dim LastDateMonthX As String = oleDBReader("StatDate").Year & "-" & oleDBReader("StatDate").Month & "-" & DateTime.DaysInMonth(oleDBReader("StatDate").Year, oleDBReader("StatDate").Month)

                        i = 0
                        For i = 0 To Duration - 1
                            If oleDBReader("StatDate").Year = items(i).YearValue And Left(MonthName(oleDBReader("StatDate").Month), 3) = items(i).MonthValue Then
                                items(i).Value = oleDBReader("AccountResetsAdmin").ToString()
                                items(i).LastDateMonth = oleDBReader("StatDate").ToString()
                            End If
                        Next

                    End While
                End If
                oleDBReader.Dispose()

            End If

        End Using

        Return items
    End Function

    ''' <summary>
    ''' Shared helper returning the ids of non-folder password lists the user can access, as
    ''' comma-separated text ready for an SQL IN clause. With "0" it considers all such lists; with
    ''' any other id it considers only that list and everything beneath it in TreeViewState. Access
    ''' counts whether it is granted directly to the user or through a security group.
    ''' </summary>
    Public Shared Function DetermineAllPasswordListIDValues(ByVal UserID As String, ByVal PasswordListID As String) As String
        Dim PasswordListIDs As String = ""
        Dim Sql As String = ""

        ' Check if PasswordListID value is 0, so the user is running this query from root of all password lists 
        If PasswordListID = "0" Then
            ' Uses the OLE DB provider prefixed to the same connection string, so parameters are
            ' positional "?" markers. The names given to AddWithValue are ignored, and only the
            ' order of the Add calls matters.
            Dim oleDBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            Sql = "SELECT DISTINCT PasswordLists.PasswordListID "
            Sql &= "FROM [PasswordLists] "
            Sql &= "INNER JOIN PasswordListsACL ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            Sql &= "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            ' An ACL row grants access either through its own UserID or through a security group
            ' the user belongs to. DISTINCT removes duplicates when a list is reached both ways or
            ' through several groups.
            Sql &= "WHERE (PasswordLists.Folder = 0) AND ((PasswordListsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?))"

            Dim command As New OleDbCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            ' The same UserID is added twice because the query has two "?" markers for it, one for
            ' each access route.
            command.Parameters.AddWithValue("@UserID", UserID)
            command.Parameters.AddWithValue("@UserID", UserID)

            Dim reader As OleDbDataReader
            reader = command.ExecuteReader()

            Dim passwordListEntries As New List(Of PasswordListPath)
            If reader.HasRows Then
                While reader.Read()
                    ' Each id gets a trailing comma, so ids 4 and 9 build "4,9,". The final comma
                    ' is removed after both branches.
                    PasswordListIDs += reader("PasswordListID") & ","
                End While
            End If
            reader.Dispose()
            command.Dispose()
            oleDBConnection.Dispose()
        ' No, so we need to find all PasswordListID's and its children for the current user
        Else
            Using oleDBConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            oleDBConnection.Open()

            ' The recursive CTE starts with the given list's TreeViewState row and repeatedly adds
            ' rows whose ParentListID is an id already collected, gathering the whole subtree. For
            ' example, folder 2 with children 5 and 7, where 7 has child 11, yields 2, 5, 7 and 11
            ' before filtering. Only entries that are not folders and that the user can access are
            ' kept. MAXRECURSION 0 lifts SQL Server's default limit of 100 recursion levels.
            Sql = ";WITH cteTreeViewState(PasswordListID, ParentListID) AS ( " & _
                "SELECT PasswordListID, ParentListID FROM [TreeViewState] WHERE (TreeViewState.PasswordListID = ?) " & _
                "UNION ALL " & _
                "SELECT n.PasswordListID, n.ParentListID " & _
                "FROM [TreeViewState] AS n INNER JOIN cteTreeViewState AS a ON n.ParentListID = a.PasswordListID " & _
                ") " & _
                "SELECT DISTINCT cteTreeViewState.PasswordListID " & _
                "FROM [cteTreeViewState]" & _
                "LEFT OUTER JOIN [PasswordLists] ON cteTreeViewState.PasswordListID = PasswordLists.PasswordListID " & _
                "INNER JOIN PasswordListsACL ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID " & _
                "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                "WHERE (PasswordLists.Folder = 0) AND ((PasswordListsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?)) " & _
                "OPTION (MAXRECURSION 0);"

            Dim command As New OleDbCommand(Sql, oleDBConnection)
            command.CommandTimeout = 0
            ' Parameters must follow the order of the markers: the list id for the CTE anchor
            ' first, then the user id twice for the two access tests.
            command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            command.Parameters.AddWithValue("@UserID", UserID)
            command.Parameters.AddWithValue("@UserID", UserID)

            Dim reader As OleDbDataReader
            reader = command.ExecuteReader()

            Dim passwordListEntries As New List(Of PasswordListPath)
            If reader.HasRows Then
                While reader.Read()
                    PasswordListIDs += reader("PasswordListID") & ","
                End While
            End If
            reader.Dispose()
            command.Dispose()
            oleDBConnection.Dispose()
            End Using
        End If

        ' Check all variables have a value to avoid SQL errors
        If PasswordListIDs = "" Then
            ' An empty result becomes "0", so the caller's IN clause reads IN (0) rather than the
            ' invalid IN ().
            PasswordListIDs = "0"
        Else
            ' TrimEnd removes the final comma, so "4,9," becomes "4,9".
            PasswordListIDs = PasswordListIDs.TrimEnd(",")
        End If

        Return PasswordListIDs

    End Function

    ''' <summary>
    ''' Shared helper returning the immediate children of a list or folder in TreeViewState that the
    ''' user can access, with id, name and folder flag, sorted by name. Unlike
    ''' DetermineAllPasswordListIDValues, it does not recurse and it includes folders.
    ''' </summary>
    Public Shared Function QueryNestedNodes(ByVal UserID As String, ByVal PasswordListID As String) As DataTable
        Dim Sql As String = ""

        ' Add Columns
        Dim table As New DataTable
        ' PasswordListID is typed Int32 and Folder Boolean, so values added from the reader are
        ' converted to those types. PasswordList defaults to String.
        table.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        table.Columns.Add("PasswordList")
        table.Columns.Add("Folder").DataType = GetType(System.Boolean)

        Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection.Open()

            Sql = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
            Sql &= "FROM [PasswordLists] "
            Sql &= "LEFT OUTER JOIN [TreeViewState] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID "
            Sql &= "INNER JOIN PasswordListsACL ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            Sql &= "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            Sql &= "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
            ' SqlClient binds parameters by name, so one @UserID parameter serves both access
            ' tests.
            Sql &= "WHERE (TreeViewState.ParentListID = @PasswordListID) AND ((PasswordListsACL.UserID = @UserID) OR (SecurityGroupsMembership.UserID = @UserID)) "
            ' GROUP BY collapses the duplicate rows produced when a child is reachable through
            ' several ACL entries or group memberships.
            Sql &= "GROUP BY PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
            Sql &= "ORDER BY PasswordLists.PasswordList"

            Dim Command As New SqlCommand(Sql, SQLConnection)
            Command.CommandTimeout = 0
            Command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Command.Parameters.AddWithValue("@UserID", UserID)

            Dim reader As SqlDataReader
            reader = Command.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    ' With no rows, the table is returned empty but with its three columns still
                    ' defined.
                    table.Rows.Add(reader("PasswordListID"), reader("PasswordList"), reader("Folder"))
                End While
            End If
            reader.Dispose()

        End Using

        Return table

    End Function

End Class
