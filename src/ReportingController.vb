' Serves a reporting Web API endpoint that checks the caller's headers and system settings, picks
' one of 49 numbered reports by id, writes an audit entry and returns the report's rows as JSON.
' GetReport runs its checks first (anonymous API setting, maintenance mode, reporting API key,
' allowed IP ranges, parameter format), then maps id to a helper that returns a DataTable. Many of
' the reports go through GetAuditingReport. It builds a SQL query against the Auditing table from
' optional user, duration, site, activity list, platform and HA filters, and copies each row into
' a table with fixed columns. The table is serialized to JSON, disposed, and sent back in an OK
' response.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Partial Public Class ReportingController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' Entry point for every report; id selects the report and the other optional parameters are
    ''' used only by the reports that need them, with an empty string meaning the filter is not
    ''' applied.
    ''' </summary>
    Public Function GetReport(ByVal id As String, Optional ByVal UserID As String = "", Optional ByVal SiteID As String = "", Optional ByVal Duration As String = "", Optional ByVal PasswordListIDs As String = "", Optional ByVal SecurityGroupName As String = "", Optional ByVal QueryExpiredPasswords As String = "") As Net.Http.HttpResponseMessage

        ' A request without a Platform header is treated as an anonymous API call, which is
        ' refused unless the anonymous API setting allows it.
        If Not Request.Headers.Contains("Platform") AndAlso Not SystemSettings.AnonAPIAllowed Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        If Request.Headers.Contains("APIKey") Then
            ' A result of 0 from the key check is treated as an invalid key; a request with no
            ' APIKey header gets the same Unauthorized message.
            If Common.ValidateReportingAPIKey(Request.Headers.GetValues("APIKey").FirstOrDefault()) = 0 Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Reporting API Key. Please check the API Key value has been specified and is correct.", True)
            End If
        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Reporting API Key. Please check the API Key value has been specified and is correct.", True)
        End If

        ' If Admin has enabled the Allowed IP Ranges feature, then we need to validate all API calls
        If Not SystemSettings.ValidIPAddress Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' The optional Reason header is not used to build the report; it is only added to the
        ' audit description further down.
        Dim Reason As String = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Sanitize Input Parameters
        If (PasswordListIDs <> "" AndAlso Not Common.ValidateNumericSQLInClause(PasswordListIDs)) Then
            ' PasswordListIDs must pass the numeric IN-clause check, which only the
            ' expiring-passwords report (17) passes on.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Input parameters malformed."), True)
        End If
        ' Duration must parse as an integer, because GetAuditingReport compares it with numbers
        ' and passes it to SQL as a month count.
        If (Duration <> "" AndAlso Not Integer.TryParse(Duration, 0)) Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Input parameters malformed."), True)
        End If

        Dim dt As New DataTable
        Dim Platform As String = ""
        ' The report number is passed on as Message to the shared helpers
        ' (QueryUserPropertiesReport, QueryPasswordsReport) that serve several report ids.
        Dim Message As String = id
        Dim ReportDescriptions As String = ""

        ' id is a string compared with integer cases, so "5" selects Case 5. An id that matches no
        ' case leaves dt as an empty table and ReportDescriptions empty, yet the audit entry is
        ' still written and an empty JSON array is returned.
        Select Case id

            Case 1
                ReportDescriptions = "What passwords can a user see?"
                dt = GetUsersPermissionsReport(UserID)

            Case 2
                ReportDescriptions = "What passwords does a user still know?"
                dt = QueryLastAccessedVSUpdated(UserID, SiteID)

            Case 3
                ReportDescriptions = "What has a user been doing lately?"
                ' Reports 3, 4, 7 and 10–11, 26–34 are filtered views of the audit log: they
                ' differ only in the user, site, activity list, platform or HA arguments passed to
                ' GetAuditingReport.
                dt = GetAuditingReport(UserID, Duration, "", "", "", "")

            Case 4
                ReportDescriptions = "What Failed login attempts have there been?"
                dt = GetAuditingReport(UserID, Duration, SiteID, "Login Attempt Failed", "", "")

            Case 5
                ReportDescriptions = "Who hasn't logged in recently?"
                dt = QueryUserPropertiesReport(Message, Duration)

            Case 6
                ReportDescriptions = "Who has one or more Security Administrator roles?"
                dt = QuerySecurityAdminsReport()

            Case 7
                ReportDescriptions = "What Remote Sessions has a user been doing lately?"
                dt = GetAuditingReport(UserID, Duration, SiteID, "Remote Session Connection", "", "")

            Case 8
                ReportDescriptions = "What user accounts are currently disabled?"
                dt = QueryUserPropertiesReport(Message, "")

            Case 9
                ReportDescriptions = "What user accounts are set to expire?"
                dt = QueryUserPropertiesReport(Message, "")

            Case 10
                ReportDescriptions = "Which users have logged in using the Emergency Access account?"
                dt = GetAuditingReport("", Duration, "", "Emergency Access Event", "", "")

            Case 11
                ReportDescriptions = "What user account impersonation has been occurring?"
                dt = GetAuditingReport("", Duration, "", "User Identity Impersonated", "", "")

            Case 12
                ReportDescriptions = "What passwords have failed Heartbeat?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 13
                ReportDescriptions = "What passwords have failed Reset?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 14
                ReportDescriptions = "What passwords require checkout?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 15
                ReportDescriptions = "What passwords are currently checked out?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 16
                ReportDescriptions = "What passwords require a Reason to be specified for access?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 17
                ReportDescriptions = "What passwords are expiring soon?"
                Dim UserID1 As String = ""
                If Request.Headers.Contains("ReportUserID") Then
                    ' The user id for this report comes from the ReportUserID header, not from the
                    ' UserID parameter. The header holds hex text that is turned into bytes and
                    ' AES-decrypted.
                    UserID1 = Passwordstate.Crypto.AES_Decrypt(Passwordstate.Crypto.ToHexBytes(Request.Headers.GetValues("ReportUserID").FirstOrDefault()))
                End If
                dt = QueryPasswordsReport(Message, SiteID, PasswordListIDs, "", Duration, QueryExpiredPasswords, UserID1)

            Case 18
                ReportDescriptions = "What passwords have recently been reset?"
                dt = QueryPasswordsReport(Message, SiteID, "", Duration, "", "", "")

            Case 19
                ReportDescriptions = "What password values have been reused?"
                dt = PasswordReuseReport(SiteID)

            Case 20
                ReportDescriptions = "What passwords have not been used lately?"
                dt = AgedPasswordReport(SiteID)

            Case 21
                ReportDescriptions = "What Passwords are not being synced?"
                dt = QueryPasswordsReport(Message, SiteID, "", "", "", "", "")

            Case 22
                ReportDescriptions = "Passwords Strength Compliance Status"
                dt = PasswordStrengthComplianceReport(SiteID)

            Case 23
                ReportDescriptions = "What permissions exist (all users and security groups)?"
                dt = ExportPermissionsReport(SiteID, "", "")

            Case 24
                ReportDescriptions = "What permissions exist for a user?"
                dt = ExportPermissionsReport(SiteID, UserID, "")

            Case 25
                ReportDescriptions = "What Permissions exist for a Security Group?"
                dt = ExportPermissionsReport(SiteID, "", SecurityGroupName)

            Case 26
                ReportDescriptions = "What permissions have changed recently?"
                ' Several activity names are passed as one comma-separated string;
                ' GetAuditingReport splits it and ORs the names together.
                dt = GetAuditingReport("", Duration, "", "Access Granted,Access Removed,Access Updated", "", "")

            Case 27
                ReportDescriptions = "Who has been approved access to passwords recently?"
                dt = GetAuditingReport("", Duration, "", "Access to Password Approved,Access to Password List Approved", "", "")

            Case 28
                ReportDescriptions = "Who has been denied access to passwords recently?"
                dt = GetAuditingReport("", Duration, "", "Access to Password Denied,Access to Password List Denied", "", "")

            Case 29
                ReportDescriptions = "Remote Session Launcher Activity"
                dt = GetAuditingReport("", Duration, "", "Remote Session Connection", "", "")

            Case 30
                ' Platform is a String, so the integer is stored as "4", which GetAuditingReport
                ' matches against Auditing.Platform.
                Platform = 4
                ReportDescriptions = "Browser Extension Activity"
                dt = GetAuditingReport("", Duration, "", "", Platform, "")

            Case 31
                Platform = 1
                ReportDescriptions = "Mobile Client Activity"
                dt = GetAuditingReport("", Duration, "", "", Platform, "")

            Case 32
                Platform = 2
                ReportDescriptions = "API Activity"
                dt = GetAuditingReport("", Duration, "", "", Platform, "")


            Case 33
                ReportDescriptions = "Self Destruct Activity"
                dt = GetAuditingReport("", Duration, "", "Self Destruct Message Read,Self Destruct Message Sent", "", "")

            Case 34
                ReportDescriptions = "Passive High Availability Module Activity"
                ' True is converted to the string "True"; any non-empty HAInstance argument only
                ' switches on the HAInstance = 1 filter.
                dt = GetAuditingReport("", Duration, "", "", "", True)

            Case 35
                ReportDescriptions = "Have I Been Pwned Compromises"
                dt = GetPwnedPasswordStatus()

            Case 36
                ReportDescriptions = "Show Passwords configured for resets and their dependencies"
                dt = QueryPasswordResetRecordsWithDependencies(SiteID)

            Case 37
                ReportDescriptions = "How many Administrators are assigned to each Shared Password List?"
                dt = TotalAdminsPerPasswordList(SiteID)

            Case 38
                ReportDescriptions = "How many Administrators are assigned to each Password Folder?"
                dt = TotalAdminsPerFolder(SiteID)

            Case 39
                ReportDescriptions = "Where are Privileged Account Credentials currently being used?"
                dt = PrivAccountUsage(SiteID)

            Case 40
                ReportDescriptions = "What security groups exist, and who are their members?"
                dt = EnumeratedSecurityGroups(SiteID)

            Case 41
                ReportDescriptions = "What authentication option is applied for each user?"
                dt = UserAuthenticationOption(SiteID)

            Case 42
                ReportDescriptions = "What Host records exist in Passwordstate, and what are each of their configuration items?"
                dt = HostsReport(SiteID)

            Case 43
                ReportDescriptions = "What permissions exist for all shared password records (enumerated permissions report)?"
                dt = EnumeratedPasswordsPermissionsReport(SiteID)

            Case 44
                ReportDescriptions = "What permissions exist for all Host Folders?"
                dt = HostFolderPermissionsReport(SiteID)

            Case 45
                ReportDescriptions = "What documents have been uploaded into Password Folders?"
                dt = PasswordFolderDocumentsReport(SiteID)

            Case 46
                ReportDescriptions = "What documents have been uploaded into Password Lists?"
                dt = PasswordListDocumentsReport(SiteID)

            Case 47
                ReportDescriptions = "What documents have been uploaded into Password records?"
                dt = PasswordRecordDocumentsReport(SiteID)

            Case 48
                ReportDescriptions = "What documents have been uploaded into Host Folders?"
                dt = HostFolderDocumentsReport(SiteID)

            Case 49
                ReportDescriptions = "What documents have been uploaded into Host records?"
                dt = HostRecordDocumentsReport(SiteID)

        End Select

        ' The audit text uses the report's description, so an unmatched id is logged with empty
        ' quotes.
        Dim AuditDescription As String = "The Web API (WebAPI) run the report '" & ReportDescriptions & "'."

        If Reason <> "" Then
            AuditDescription = AuditDescription & " Reason = " & Reason & "."
        End If

        Common.AddAuditing("Reporting", AuditDescription, 0, 0, PasswordstateEnums.AuditActivity.RunReport, "", "WebAPI", "Web API", "Account")

        ' Convert DataTable to JSON
        Dim jsonmodel As String = JsonConvert.SerializeObject(dt, New JsonConverter() {New IsoDateTimeConverter() With {.DateTimeFormat = "yyyy-MM-dd HH:mm:ss"}})
        ' The table is disposed only after serialization, because the JSON string is all the
        ' response needs.
        dt.Dispose()

        ' Create Http Response and return
        Dim response As New HttpResponseMessage(HttpStatusCode.OK)
        ' StringContent built from a plain string is sent as text/plain in UTF-8, even though the
        ' body is JSON.
        response.Content = New StringContent(jsonmodel)
        Return response

    End Function


    ''' <summary>
    ''' Builds one SQL query against the Auditing table, joined to password lists and sites. It adds
    ''' a WHERE condition and a matching parameter for each non-empty argument, then returns rows
    ''' with the highest AuditID first. The conditions in the SQL text and the parameters added
    ''' later must stay in step, or the command fails for a missing parameter.
    ''' </summary>
    Public Shared Function GetAuditingReport(UserID As String, Duration As String, SiteID As String, Activity As String, Platform As String, HAInstance As String) As DataTable

        ' Populate datatable
        Dim Query As String = ""
        Dim PathTreeLocation As String = ""
        Dim PlatformDescription As String = ""
        Dim SiteLocation As String = ""
        Dim dt As New DataTable

        ' Rows.Add below passes values by position, so the column order here must match that call.
        ' AuditID and AuditDate are typed; all other columns are strings.
        With dt.Columns
            .Add("AuditID").DataType = GetType(System.Int32)
            .Add("AuditDate").DataType = GetType(System.DateTime)
            .Add("UserID")
            .Add("FirstName")
            .Add("Surname")
            .Add("Activity")
            .Add("TreePath")
            .Add("Description")
            .Add("IPAddress")
            .Add("Platform")
            .Add("HAInstance")
            .Add("SiteLocation")
        End With

        ' Query database
        Using SqlConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            SqlConn.Open()
            Dim sqlCmd As New SqlCommand
            ' A CommandTimeout of 0 lets the query run without a time limit. This command object
            ' is replaced once the query text is built.
            sqlCmd.CommandTimeout = 0

            Query = "SELECT Auditing.*, SiteLocations.SiteLocation, PasswordLists.PasswordList, PasswordLists.TreePath "
            Query = Query & "FROM [Auditing] "
            Query = Query & "FULL OUTER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
            Query = Query & "FULL OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Auditing.SiteID "
            ' The FULL OUTER JOINs can produce rows with no audit record. A NULL AuditID fails
            ' this test, so such rows are dropped and only real audit rows remain.
            Query = Query & "WHERE (Auditing.AuditID <> 0) "
            If UserID <> "" Then Query = Query & "AND (Auditing.UserID = @UserID) "
            If Duration <> "" Then
                ' Duration 0 starts at midnight on the first day of the current month, since
                ' DATEDIFF counts whole months from day 0 and DATEADD adds them back.
                If Duration = 0 Then Query = Query & "AND (Auditing.AuditDate >= DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0)) "
                If Duration = 1 Then Query = Query & "AND (Auditing.AuditDate >=  DATEADD(DAY, -30, GETDATE())) "
                ' Durations above 1 count back that many months, for example "6" gives the last
                ' six months. A negative value adds no date filter.
                If Duration > 1 Then
                    Dim Value As Int32 = 30
                    If (Int32.TryParse(Duration, Value)) Then Value = CType(Duration, Int32) Else Value = 30

                    Query = Query & "AND (Auditing.AuditDate >=  DATEADD(MONTH, -@Duration, GETDATE())) "
                End If
            End If
            If SiteID <> "" Then Query = Query & "AND (Auditing.SiteID = @SiteID) "
            If HAInstance <> "" Then Query = Query & "AND (Auditing.HAInstance = 1) "
            If Activity <> "" Then

                ' A list such as "Access Granted,Access Removed" becomes " AND ((Auditing.Activity
                ' = @Activity0) OR (Auditing.Activity = @Activity1) ) ". Each name gets its own
                ' numbered parameter rather than being put into the SQL text.
                Query = Query & " AND ("
                Dim Activities() As String = Activity.Split(",")

                For i = 0 To Activities.Count - 1
                    Query = Query & "(Auditing.Activity = @Activity" & i & ") OR "
                Next i

                ' Every loop pass ends with "OR ", so the last three characters are cut before the
                ' group is closed.
                Query = Query.Substring(0, Query.Length - 3)
                Query = Query & ") "

            End If

            If Platform <> "" Then Query = Query & "AND (Auditing.Platform = @Platform) "
            Query = Query & "ORDER BY Auditing.AuditID DESC"

            sqlCmd = New SqlCommand(Query, SqlConn)
            sqlCmd.CommandTimeout = 0

            If UserID <> "" Then sqlCmd.Parameters.AddWithValue("@UserID", UserID)
            If Duration <> "" Then
                Dim Value As Int32 = 30
                If (Int32.TryParse(Duration, Value)) Then Value = CType(Duration, Int32) Else Value = 30

                ' @Duration is added only for values above 1, matching the only branch whose SQL
                ' refers to it. The 0 and 1 cases use fixed SQL.
                If Value > 1 Then sqlCmd.Parameters.AddWithValue("@Duration", Value)
            End If
            If SiteID <> "" Then sqlCmd.Parameters.AddWithValue("@SiteID", SiteID)
            If Platform <> "" Then sqlCmd.Parameters.AddWithValue("@Platform", Platform)
            If Activity <> "" Then
                ' The string is split again in the same way, so @Activity0, @Activity1 and so on
                ' line up with the names used in the query text.
                Dim Activities() As String = Activity.Split(",")
                For i = 0 To Activities.Count - 1
                    sqlCmd.Parameters.AddWithValue("@Activity" & i, Activities(i))
                Next i
            End If

            Dim sqlDR As SqlDataReader = sqlCmd.ExecuteReader
            If sqlDR.HasRows Then
                While sqlDR.Read()

                    ' The numeric platform code stored in the audit row is turned into a readable
                    ' label for the Platform column.
                    Select Case sqlDR("Platform")
                        Case "0"
                            PlatformDescription = "Web"
                        Case "1"
                            PlatformDescription = "Mobile"
                        Case "2"
                            PlatformDescription = "API"
                        Case "3"
                            PlatformDescription = "Windows Service"
                        Case "4"
                            PlatformDescription = "Browser Extension"
                    End Select

                    ' An empty TreePath means the audit row has no password list, so the path
                    ' column stays empty.
                    If (sqlDR("TreePath").ToString <> "") Then
                        ' The root path "\" already ends in a separator: root with list "Bank"
                        ' gives "\Bank", while "\Finance" with "Bank" gives "\Finance\Bank".
                        If (sqlDR("TreePath").ToString = "\") Then
                            PathTreeLocation = sqlDR("TreePath").ToString & sqlDR("PasswordList").ToString
                        Else
                            PathTreeLocation = sqlDR("TreePath").ToString & "\" & sqlDR("PasswordList").ToString
                        End If
                    Else
                        PathTreeLocation = ""
                    End If

                    ' Site 0 has no name in the joined SiteLocations data, so it is shown as
                    ' "Internal". Any other site uses the joined SiteLocation name.
                    If sqlDR("SiteID") = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = sqlDR("SiteLocation").ToString
                    End If

                    ' AuditID and AuditDate are passed as read so they keep the typed columns;
                    ' every other field is turned into text, so database NULLs become empty
                    ' strings.
                    dt.Rows.Add(sqlDR("AuditID"), sqlDR("AuditDate"), sqlDR("UserID").ToString, sqlDR("FirstName").ToString, sqlDR("Surname").ToString, sqlDR("Activity").ToString, PathTreeLocation, sqlDR("Description").ToString, sqlDR("IPAddress").ToString, PlatformDescription, sqlDR("HAInstance").ToString, SiteLocation)

                End While
            End If

            ' The reader and command are closed here, and the connection is closed when the Using
            ' block ends, before the table is returned.
            sqlDR.Close()
            sqlCmd.Dispose()

        End Using

        GetAuditingReport = dt

    End Function

End Class
