Imports Newtonsoft.Json.Linq
Imports System.Net

''' <summary>
''' The web charts (GET api/WebCharts/{action}/{id}): each test makes a user of its own with a
''' personal API key (UserAccounts.APIKey, as the program stores it), and the rows its chart reads,
''' tagged so that they can be told from other tests' rows.
''' </summary>
Public Class WebChartsTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own tag, and with it its own
    ''' user, key and row names.
    ''' </summary>
    ReadOnly T As String = "wc" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' The user id is in domain\name form. UrlID carries the same id for charts that take the user
    ''' from the URL.
    ''' </summary>
    ReadOnly UserID As String = "charts\" & T
    ReadOnly UrlID As String = "charts_" & T   ' the charts read "_" in the id as "\"
    ReadOnly Key As String = T & "key"
    ''' <summary>
    ''' Shared across instances and raised with Interlocked. Each use gives a new even day offset
    ''' from FarDay, so two tests never write PR_Statistics or remote-session rows on the same day.
    ''' </summary>
    Shared Counter As Integer
    ' Far-off days for PR_Statistics rows, which nothing else can tell apart: a new pair per use.
    Shared ReadOnly FarDay As DateTime = New DateTime(2090, 1, 1).AddDays(New Random().Next(0, 20000))

    ''' <summary>
    ''' Every test starts with its own enabled user that holds Key.
    ''' </summary>
    Public Sub New()
        Api.Init()
        AddUser(UserID, "Carl", T, Key)
    End Sub

    Shared Sub AddUser(user As String, first As String, surname As String, apiKey As String)
        ' The stored key is the user id and the key joined by "¿" and then encrypted, so a key
        ' belongs to one user. ChartsAnswerOnlyToTheUsersOwnKey relies on this when another user's
        ' valid key is refused.
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, Enabled, SiteID, APIKey) VALUES (@u, @f, @s, 'c@example.com', 1, 0, @k)",
                 "@u", user, "@f", first, "@s", surname, "@k", Passwordstate.Crypto.AES_Encrypt(user & "¿" & apiKey))
    End Sub

    Shared Function Id(sql As String, ParamArray nameValues() As Object) As Integer
        ' Appends SCOPE_IDENTITY so that one call inserts a row and returns its new identity. The
        ' name/value pairs are passed through unchanged.
        Return CInt(Api.Exec(sql & "; SELECT SCOPE_IDENTITY()", nameValues))
    End Function

    Function List(name As String, folder As Integer, parent As Integer, Optional policy As Integer = 0) As Integer
        ' The list name and TreePath carry the tag. The TreeViewState row hangs the list under its
        ' parent, where 0 means top level.
        Dim l = Id("INSERT INTO [PasswordLists] (PasswordList, Description, TreePath, Folder, SiteID, PrivatePasswordList, PasswordStrengthPolicyID) VALUES (@n, 'chart list', @t, @f, 0, 0, @p)",
                   "@n", T & name, "@t", "\" & T, "@f", folder, "@p", policy)
        Api.Exec("INSERT INTO [TreeViewState] (PasswordListID, ParentListID) VALUES (@l, @p)", "@l", l, "@p", parent)
        Return l
    End Function

    Sub Audit(table As String, activity As String, at As DateTime, Optional list As Integer = 0, Optional user As String = Nothing, Optional platform As Integer = 2)
        ' PR_Auditing rows are written without PasswordListID and SiteID. Auditing rows get both,
        ' with SiteID 0.
        Dim cols = If(table = "PR_Auditing", "", ", PasswordListID, SiteID")
        Dim vals = If(table = "PR_Auditing", "", ", @l, 0")
        ' The user defaults to this test's user. FirstName is "F" plus the user id, Surname is the
        ' tag, and Description starts with the tag, so a LIKE on the tag finds every row written
        ' here. Platform defaults to 2.
        Api.Exec("INSERT INTO [" & table & "] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, Platform" & cols & ") VALUES (@d, @u, @f, @s, @a, @t, '10.0.0.1', @pl" & vals & ")",
                 "@d", at, "@u", If(user, UserID), "@f", "F" & If(user, UserID), "@s", T, "@a", activity, "@t", T & " " & activity, "@pl", platform, "@l", list)
    End Sub

    Function Chart(action As String, id As String, query As String, headers As Dictionary(Of String, String)) As HttpResponseMessage
        ' The query must include its leading "?". A GET sends no body, and headers are passed as
        ' given, including an empty set.
        Return Api.Send("GET", "api/WebCharts/" & action & "/" & id & query, Nothing, headers)
    End Function

    Function Items(action As String, id As String, Optional query As String = "", Optional headers As Dictionary(Of String, String) = Nothing) As JArray
        ' With no headers given, only the user's key is sent; the list charts need ListHeaders as
        ' well.
        Dim r = Chart(action, id, query, If(headers, New Dictionary(Of String, String) From {{"APIKey", Key}}))
        Dim text = Api.Body(r)
        ' Any status other than OK fails with the action and the body as the message.
        Assert.True(r.StatusCode = HttpStatusCode.OK, action & ": " & text)
        Return JArray.Parse(text)
    End Function

    Function ListHeaders(list As Integer) As Dictionary(Of String, String)
        ' The list charts take the user and the list from headers, and the id in the URL is "1".
        Return New Dictionary(Of String, String) From {{"APIKey", Key}, {"UserID", UserID}, {"PasswordListID", list.ToString()}}
    End Function

    Shared Function Row(item As JToken, ParamArray names() As String) As String
        ' Joins the named fields with "|". Date tokens are cut to yyyy-MM-dd, so time of day does
        ' not matter. For example, {StrengthType: "Strong", Value: 25} with names StrengthType and
        ' Value gives "Strong|25".
        Return String.Join("|", names.Select(Function(n) If(item(n).Type = JTokenType.Date, item(n).Value(Of DateTime)().ToString("yyyy-MM-dd"), item(n).ToString())))
    End Function

    Shared Function MonthStart(monthsBack As Integer) As DateTime
        ' 0 gives the first day of this month and 1 the first day of last month; AddMonths crosses
        ' into the previous year, so from January, 1 gives December 1 of last year.
        Return New DateTime(Now.Year, Now.Month, 1).AddMonths(-monthsBack)
    End Function

    <Fact>
    Public Sub PasswordStrengthGivesEachStrengthsShareOfTheListsPasswords()
        ' The policy needs one of each character kind and a preferred length of 12, with all four
        ' weightings at 25.
        Dim policy = Id("INSERT INTO [PasswordStrengthPolicies] (PolicyName, MinimumLowerCaseCharacters, MinimumNumericCharacters, MinimumSymbolCharacters, MinimumUpperCaseCharacters, PreferredPasswordLength, RequiresUpperAndLowerCase, CalculationWeightings, PasswordStrengthCompliance, ComplianceMandatory) VALUES (@n, 1, 1, 1, 1, 12, 1, '25;25;25;25', 3, 0)", "@n", T & "policy")
        ' The other list shares the policy, so its password "qq" would show up if the chart
        ' ignored the list id.
        Dim l = List("list", 0, 0, policy), other = List("other", 0, 0, policy)
        ' 25;25;25;25 over length 12 and one of each kind: "abc" and "xyz" score 0, "Abcdef1!" 3, "Sh4red!Value#1" 4.
        For Each p In {Tuple.Create(l, "abc", 0), Tuple.Create(l, "xyz", 0), Tuple.Create(l, "Abcdef1!", 0), Tuple.Create(l, "Sh4red!Value#1", 0),
                       Tuple.Create(l, "Deleted!Value#1", 1), Tuple.Create(other, "qq", 0)}
            ' The password is encrypted together with its own PasswordID, so the row is inserted
            ' first and the password is set by a second statement.
            Dim pid = Id("INSERT INTO [Passwords] (PasswordListID, Title, UserName, Deleted) VALUES (@l, @t, 'u', @d)", "@l", p.Item1, "@t", T & p.Item2, "@d", p.Item3)
            Api.Exec("UPDATE [Passwords] SET Password = @v WHERE PasswordID = @p", "@v", Passwordstate.Crypto.AES_Encrypt(pid & "¿" & p.Item2), "@p", pid)
        Next

        Dim rows = Items("PasswordStrength", "1", , ListHeaders(l))

        ' The four undeleted passwords of l give 2/4 = 50 Very Poor and 1/4 = 25 each for Strong
        ' and Excellent. The deleted one and the other list's are left out, and strengths with no
        ' password give no item.
        Assert.Equal({"Very Poor|50", "Strong|25", "Excellent|25"}, rows.Select(Function(r) Row(r, "StrengthType", "Value")).ToArray())
    End Sub

    <Fact>
    Public Sub TopActivityCountsTheLastThirtyDaysOfTheListByUser()
        Dim l = List("list", 0, 0)
        ' Views by day back: a at 1 and 2, b at 3, 5 and 6, c at 4 and 40. Inside 30 days that
        ' makes b 3, a 2 and c 1, since c's 40-day view is too old.
        For Each a In {Tuple.Create("a", 1), Tuple.Create("b", 3), Tuple.Create("a", 2), Tuple.Create("c", 4), Tuple.Create("b", 5), Tuple.Create("b", 6), Tuple.Create("c", 40)}
            Audit("Auditing", "Password Viewed", Now.AddDays(-a.Item2), l, T & a.Item1)
        Next
        ' A view on another list, which must not raise c's count.
        Audit("Auditing", "Password Viewed", Now, List("other", 0, 0), T & "c")

        Dim rows = Items("TopActivity", "1", , ListHeaders(l))

        ' Users are ordered by count, highest first. Each item gives
        ' UserID|FirstName|Surname|Value.
        Assert.Equal({T & "b|F" & T & "b|" & T & "|3", T & "a|F" & T & "a|" & T & "|2", T & "c|F" & T & "c|" & T & "|1"},
                     rows.Select(Function(r) Row(r, "UserID", "FirstName", "Surname", "Value")).ToArray())
    End Sub

    <Fact>
    Public Sub HomePageStatisticsCountsMonthsOfTheFoldersListsForAllAndForTheUser()
        ' A folder holding two lists, the user on one directly and on the other through a group.
        Dim folder = List("folder", 1, 0)
        ' The hidden list sits in the folder but has no ACL for the user.
        Dim l1 = List("list1", 0, folder), l2 = List("list2", 0, folder), hidden = List("hidden", 0, folder)
        ' A group that is not from the directory, so membership is given by
        ' SecurityGroupsMembership alone.
        Dim group = Id("INSERT INTO [SecurityGroups] (SecurityGroupName, Description, ADSecurityGroup, SiteID) VALUES (@n, 'g', 0, 0)", "@n", T & "group")
        Api.Exec("INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID) VALUES (@g, @u)", "@g", group, "@u", UserID)
        ' Direct access has SecurityGroupID 0. On l2 the access comes only through the group, with
        ' an empty UserID.
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions) VALUES (@l, @u, 0, 'V')", "@l", l1, "@u", UserID)
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions) VALUES (@l, '', @g, 'V')", "@l", l2, "@g", group)
        ' September and December of last year: the user's own events only in September.
        Dim sep = New DateTime(Now.Year - 1, 9, 10), dec = New DateTime(Now.Year - 1, 12, 10)
        Audit("Auditing", "Password Viewed", sep, l1)
        Audit("Auditing", "Password Viewed", sep, l2, T & "x")
        Audit("Auditing", "Password Viewed", sep.AddDays(1), l2, T & "x")
        Audit("Auditing", "Password Viewed", dec, l1, T & "x")
        Audit("Auditing", "Password Viewed", dec, l2, T & "x")
        ' The hidden list's December view is in neither count, because the user cannot see that
        ' list.
        Audit("Auditing", "Password Viewed", dec, hidden, T & "x")

        Dim y = (Now.Year - 1).ToString()
        ' All Users: September has 3 (l1 once, l2 twice) and December 2 (l1, l2). My Events:
        ' September 1 and December 0. Each month is dated at its last day, newest month first
        ' within each query type.
        Dim expected = {y & "-12-31|Dec|" & y & "|2|All Users Events", y & "-09-30|Sep|" & y & "|3|All Users Events",
                        y & "-12-31|Dec|" & y & "|0|My Events", y & "-09-30|Sep|" & y & "|1|My Events"}
        Assert.Equal(expected, Items("HomePageStatistics", "1", , ListHeaders(folder)).Select(Function(r) Row(r, "LastDateMonth", "MonthValue", "YearValue", "Value", "QueryType")).ToArray())
        ' Password list 0 is every list the user has access to.
        Assert.Equal(expected, Items("HomePageStatistics", "1", , ListHeaders(0)).Select(Function(r) Row(r, "LastDateMonth", "MonthValue", "YearValue", "Value", "QueryType")).ToArray())
    End Sub

    <Fact>
    Public Sub RemoteSessionStatisticsCountsSessionsByMinute()
        ' A fresh day far from any other rows, at 10:00, so the newest three items are this
        ' test's.
        Dim at = FarDay.AddDays(Threading.Interlocked.Increment(Counter) * 2).AddHours(10)
        ' Minutes 0, 0, 1, 2, 2, 2 give counts 2, 1, 3. Seconds m × 7 (0, 7 or 14) stay inside the
        ' minute, so grouping ignores them.
        For Each m In {0, 0, 1, 2, 2, 2}
            Audit("Auditing", "Remote Session Connection", at.AddMinutes(m).AddSeconds(m * 7))
        Next
        ' A different activity at 10:03, which must not make a minute of its own.
        Audit("Auditing", "Password Viewed", at.AddMinutes(3))

        Dim rows = Items("RemoteSessionStatistics", UrlID)

        Dim d = at.ToString("dd")
        ' Newest minute first. "Jan" is only a template, replaced by the month abbreviation of at.
        Assert.Equal({"Jan|" & d & "|10:02|3", "Jan|" & d & "|10:01|1", "Jan|" & d & "|10:00|2"}.Select(Function(s) s.Replace("Jan", at.ToString("MMM"))).ToArray(),
                     rows.Take(3).Select(Function(r) Row(r, "MonthValue", "DayValue", "TimeValue", "Value")).ToArray())
    End Sub

    <Fact>
    Public Sub AuditingChartCountsTheActivityByMonthInTheAuditAndItsArchive()
        Dim activity = T & " event"
        Audit("Auditing", activity, Now)
        Audit("Auditing", activity, Now)
        ' With Platform=2 this row is not counted, leaving 2 for this month.
        Audit("Auditing", activity, Now, , , 1)            ' another platform
        Audit("Auditing", activity, MonthStart(1).AddDays(9))
        Audit("Auditing", activity, MonthStart(1).AddDays(19))
        ' Days 10, 20 and 21 of last month make 3; day 21 falls inside every month.
        Audit("Auditing", activity, MonthStart(1).AddDays(20))
        Audit("Auditing", activity, MonthStart(6))             ' before the three months
        For Each d In {MonthStart(2).AddDays(3), MonthStart(2).AddDays(4)}
            ' Archive rows two months back, written only with the columns the chart filters on.
            Api.Exec("INSERT INTO [AuditingArchive] (AuditDate, Activity, Platform, SiteID) VALUES (@d, @a, 2, 0)", "@d", d, "@a", activity)
        Next

        Dim months = {0, 1, 2}.Select(Function(k) MonthStart(k).ToString("MMM") & "|" & MonthStart(k).Month & "|" & MonthStart(k).Year & "|").ToArray()
        ' The activity is escaped because it has a space. SiteID is sent empty and ArchivedData is
        ' appended by each call.
        Dim q = "?Platform=2&ActivityType=" & Uri.EscapeDataString(activity) & "&Duration=3&SiteID=&ArchivedData="
        ' ArchivedData=0 reads only the live audit: 2 this month, 3 last month, and 0 two months
        ' back although the archive has rows then. The row six months back is outside Duration=3.
        Assert.Equal({months(0) & "2|" & activity, months(1) & "3|" & activity, months(2) & "0|" & activity},
                     Items("AuditingChart", UrlID, q & "0").Select(Function(r) Row(r, "MonthValue", "MonthInteger", "YearValue", "Value", "QueryType")).ToArray())
        ' ArchivedData=1 reads only the archive, so the two archived rows appear two months back
        ' and the live months show 0.
        Assert.Equal({months(0) & "0|" & activity, months(1) & "0|" & activity, months(2) & "2|" & activity},
                     Items("AuditingChart", UrlID, q & "1").Select(Function(r) Row(r, "MonthValue", "MonthInteger", "YearValue", "Value", "QueryType")).ToArray())
    End Sub

    <Fact>
    Public Sub AuditingChartPasswordResetsCountsThePortalsActivityByMonth()
        Dim activity = T & " reset"
        Audit("PR_Auditing", activity, Now)
        Audit("PR_Auditing", activity, MonthStart(1).AddDays(5))
        Audit("PR_Auditing", activity, MonthStart(1).AddDays(6))
        ' Another activity, which must not be counted.
        Audit("PR_Auditing", "Enrollment Successful", Now)

        Dim months = {0, 1}.Select(Function(k) MonthStart(k).ToString("MMM") & "|" & MonthStart(k).Year & "|").ToArray()
        Dim rows = Items("AuditingChartPasswordResets", UrlID, "?Platform=All Platforms&ActivityType=" & Uri.EscapeDataString(activity) & "&Duration=2")
        ' Duration=2 gives this month with 1 and last month with 2, newest first. The items carry
        ' no MonthInteger.
        Assert.Equal({months(0) & "1|" & activity, months(1) & "2|" & activity}, rows.Select(Function(r) Row(r, "MonthValue", "YearValue", "Value", "QueryType")).ToArray())
    End Sub

    ' The portal statistics charts: each column of PR_Statistics they read, under its label.
    Public Shared ReadOnly Property StatisticsCharts As TheoryData(Of String, String)
        Get
            ' Each series string is comma-separated column:label pairs, in the order the chart
            ' returns them. StatisticsChartGivesEachDaysValues splits them to build its expected
            ' items.
            Return New TheoryData(Of String, String) From {
                {"TotalUsersVSEnrolledUsers", "TotalEnrolledUsers:Enrolled Users,TotalUsers:Total Users"},
                {"UnlocksPortalVSAdmin", "AccountUnlocksPortal:Portal Unlocks,AccountUnlocksAdmin:Admin Unlocks"},
                {"ResetsPortalVSAdmin", "AccountResetsPortal:Portal Resets,AccountResetsAdmin:Admin Resets"},
                {"EnrolledUsersTrend", "TotalEnrolledUsers:Enrolled Users"},
                {"UnlocksPortal", "AccountUnlocksPortal:Portal Unlocks"},
                {"UnlocksAdmin", "AccountUnlocksAdmin:Admin Unlocks"},
                {"ResetsPortal", "AccountResetsPortal:Portal Resets"},
                {"ResetsAdmin", "AccountResetsAdmin:Admin Resets"}}
        End Get
    End Property

    ' Duration 0 lists this month's rows (and later ones) one by one.
    <Theory, MemberData(NameOf(StatisticsCharts))>
    Public Sub StatisticsChartGivesEachDaysValues(action As String, series As String)
        ' Column i on day k is given (i + 1) × 100 + k + 1, so each value names its column and
        ' day. For example, AccountUnlocksAdmin (index 3) on the second day holds 402.
        Dim columns = {"TotalUsers", "TotalEnrolledUsers", "AccountUnlocksPortal", "AccountUnlocksAdmin", "AccountResetsPortal", "AccountResetsAdmin"}
        ' Two fresh far days. The days lie after this month, which Duration 0 still returns.
        Dim days = {1, 2}.Select(Function(k) FarDay.AddDays(Threading.Interlocked.Increment(Counter) * 2)).ToArray()
        For k = 0 To 1
            Api.Exec("INSERT INTO [PR_Statistics] (StatDate, " & String.Join(", ", columns) & ") VALUES (@d, " & String.Join(", ", columns.Select(Function(c, i) ((i + 1) * 100 + k + 1).ToString())) & ")", "@d", days(k))
        Next

        ' Other tests' rows also appear, so only items on this test's two days are kept.
        Dim rows = Items(action, UrlID, "?Duration=0").Where(Function(r) days.Contains(r("LastDateMonth").Value(Of DateTime)())).ToArray()

        ' For each day in order and each series in order: "MMM dd|0|value|label". YearValue is 0
        ' for daily items. For TotalUsersVSEnrolledUsers the first day gives Enrolled Users 201,
        ' then Total Users 101.
        Dim expected = days.SelectMany(Function(d, k) series.Split(","c).Select(Function(s) d.ToString("MMM dd") & "|0|" & ((Array.IndexOf(columns, s.Split(":"c)(0)) + 1) * 100 + k + 1) & "|" & s.Split(":"c)(1)))
        Assert.Equal(expected.ToArray(), rows.Select(Function(r) Row(r, "MonthValue", "YearValue", "Value", "QueryType")).ToArray())
    End Sub

    ' Duration 1 lists the last 30 days' rows one by one; a longer one sums the rows of each month
    ' into one value at the month's last day, for as many months back, 0 where a month has none.
    <Fact>
    Public Sub StatisticsChartsTakeTheLastThirtyDaysOrSumMonths()
        ' Ten and forty days back, each at a random second of its day, so the exact timestamps can
        ' be looked for among the items.
        Dim recent = Now.AddDays(-10).Date.AddSeconds(New Random().Next(1, 80000)), old = Now.AddDays(-40).Date.AddSeconds(New Random().Next(1, 80000))
        For Each d In {recent, old}
            Api.Exec("INSERT INTO [PR_Statistics] (StatDate, AccountResetsPortal, AccountResetsAdmin) VALUES (@d, 0, 17)", "@d", d)
        Next
        ' The 30-day view returns each row's own timestamp as LastDateMonth.
        Dim days = Items("ResetsAdmin", UrlID, "?Duration=1").Select(Function(r) r("LastDateMonth").Value(Of DateTime)()).ToArray()
        Assert.Contains(recent, days)
        Assert.DoesNotContain(old, days)

        ' The chart is read before and after the inserts, and only the differences are checked,
        ' because other rows may already fall in those months.
        Dim slots = Function() Items("UnlocksPortalVSAdmin", UrlID, "?Duration=3")
        Dim before = slots()
        ' Last month's days 8 and 9 add portal unlocks 7 + 8 = 15 and admin unlocks 1 + 2 = 3.
        For Each v In {Tuple.Create(7, 1), Tuple.Create(8, 2)}
            Api.Exec("INSERT INTO [PR_Statistics] (StatDate, AccountUnlocksPortal, AccountUnlocksAdmin) VALUES (@d, @p, @a)", "@d", MonthStart(1).AddDays(v.Item1), "@p", v.Item1, "@a", v.Item2)
        Next
        Dim after = slots()

        Dim lastDay = MonthStart(0).AddDays(-1)
        ' The three Portal Unlocks months come before the three Admin Unlocks months.
        Assert.Equal({"Portal Unlocks", "Portal Unlocks", "Portal Unlocks", "Admin Unlocks", "Admin Unlocks", "Admin Unlocks"}, after.Select(Function(r) r("QueryType").ToString()).ToArray())
        ' Newest month first; a month with no rows still has an item.
        Assert.Equal({MonthStart(0), MonthStart(1), MonthStart(2)}.Select(Function(m) m.ToString("MMM") & "|" & m.Year).ToArray(), after.Take(3).Select(Function(r) Row(r, "MonthValue", "YearValue")).ToArray())
        ' Last month's item is dated at its last day, the day before this month's first.
        Assert.Equal(lastDay, after(1)("LastDateMonth").Value(Of DateTime)())
        ' Only item 1 (portal, last month) grows, by 15, and item 4 (admin, last month), by 3;
        ' every other item stays unchanged.
        Assert.Equal(after.Select(Function(r, i) If(i = 1, 15, If(i = 4, 3, 0))).ToArray(), after.Select(Function(r, i) r("Value").Value(Of Integer)() - before(i)("Value").Value(Of Integer)()).ToArray())
    End Sub

    ' The user's API key: the charts answer only when the APIKey header holds the key of the user
    ' named by the id (or the UserID header); the refusals are not audited. The portal's emergency
    ' access account needs no key for the auditing and statistics charts.
    <Fact>
    Public Sub ChartsAnswerOnlyToTheUsersOwnKey()
        Dim l = List("list", 0, 0)
        ' The query string carries every parameter any chart reads, so a refusal cannot come from
        ' a missing parameter.
        Dim refused = Sub(action As String, id As String, headers As Dictionary(Of String, String))
                          Dim r = Chart(action, id, "?Duration=0&Platform=All Platforms&ActivityType=All Activities&SiteID=&ArchivedData=0", headers)
                          Assert.True(r.StatusCode = HttpStatusCode.Unauthorized, action & " " & id & ": " & r.StatusCode.ToString() & " " & Api.Body(r))
                          Assert.Contains("""message"":""No Authorization""", Api.Body(r))
                      End Sub
        Dim other = T & "other"
        ' A real user with a valid key of its own, used to check that a key works only for its
        ' owner.
        AddUser("charts\" & other, "Olga", T, "otherkey")
        For Each action In {"TopActivity", "HomePageStatistics", "PasswordStrength"}
            ' The list charts are refused with no key, with the other user's key, and with the own
            ' key but no UserID header.
            refused(action, "1", New Dictionary(Of String, String) From {{"UserID", UserID}, {"PasswordListID", l.ToString()}})
            refused(action, "1", New Dictionary(Of String, String) From {{"APIKey", "otherkey"}, {"UserID", UserID}, {"PasswordListID", l.ToString()}})
            refused(action, "1", New Dictionary(Of String, String) From {{"APIKey", Key}, {"PasswordListID", l.ToString()}})
        Next
        For Each action In {"RemoteSessionStatistics", "AuditingChart", "AuditingChartPasswordResets", "TotalUsersVSEnrolledUsers", "ResetsAdmin"}
            ' The charts that take the user from the URL are refused with no key, with the other
            ' user's key, and with a valid key for an id that names no user.
            refused(action, UrlID, New Dictionary(Of String, String))
            refused(action, UrlID, New Dictionary(Of String, String) From {{"APIKey", "otherkey"}})
            refused(action, "charts_nobody" & T, New Dictionary(Of String, String) From {{"APIKey", Key}})
        Next
        ' No Audit call has run yet in this test, so any row carrying the tag would have been
        ' written by a refused request.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Description LIKE @t", "@t", "%" & T & "%")))

        Dim activity = T & " emergency"
        Audit("Auditing", activity, Now)
        Audit("Auditing", activity, Now)
        ' Sent with no headers at all.
        Dim rows = Items("AuditingChart", "passwordstate_emergencyaccess", "?Platform=All Platforms&ActivityType=" & Uri.EscapeDataString(activity) & "&Duration=1&SiteID=&ArchivedData=0", New Dictionary(Of String, String))
        ' Duration=1 gives a single item holding both events.
        Assert.Equal({"2|" & activity}, rows.Select(Function(r) Row(r, "Value", "QueryType")).ToArray())
        ' Only that account: the same call for a user without the key is refused.
        refused("AuditingChart", UrlID, New Dictionary(Of String, String))
    End Sub

    ' A password list id that names no list gives empty charts; one that is not a number fails the
    ' password strength chart, whose policy look-up takes an Integer.
    <Fact>
    Public Sub ListChartsOfAnUnknownOrMalformedListId()
        ' Far above any existing id, so it names no list.
        Dim unknown = CInt(Api.Exec("SELECT MAX(PasswordListID) FROM [PasswordLists]")) + 1000
        For Each action In {"PasswordStrength", "TopActivity"}
            ' An unknown list is answered with OK and an empty array, not an error.
            Assert.Empty(Items(action, "1", , ListHeaders(unknown)))
        Next
        Dim headers = ListHeaders(0)
        ' A value that is not a number.
        headers("PasswordListID") = "1 OR 1=1"
        Dim r = Chart("PasswordStrength", "1", "", headers)
        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
    End Sub

    ' HomePageStatistics over a single month (two items or fewer) answers one "No Data" item.
    <Fact>
    Public Sub HomePageStatisticsOfOneMonthHasNoData()
        ' The user's own list, so the chart finds access and data for one month only.
        Dim mine = List("mine", 0, 0)
        Api.Exec("INSERT INTO [PasswordListsACL] (PasswordListID, UserID, SecurityGroupID, Permissions) VALUES (@l, @u, 0, 'V')", "@l", mine, "@u", UserID)
        Audit("Auditing", "Password Viewed", Now, mine)
        Audit("Auditing", "Password Viewed", Now, mine, T & "x")
        ' Both events fall in this month, so the chart has one month and answers the single fixed
        ' No Data item: date 2013-01-30, empty month and year, value 1.
        Assert.Equal({"2013-01-30|||1|No Data"}, Items("HomePageStatistics", "1", , ListHeaders(mine)).Select(Function(r) Row(r, "LastDateMonth", "MonthValue", "YearValue", "Value", "QueryType")).ToArray())
    End Sub
End Class
