' Builds three tabular reports over shared, non-deleted password entries. Each report opens a
' database connection from the configured connection string, runs one joined query that can be
' narrowed to a single site, and flattens every reader row into a DataTable that is handed back to
' the caller. The reuse report decrypts each stored password, compares every entry with every
' other, and keeps only values held by more than one entry. It then sorts them, tags each group
' with a shared number and drops the password column. The aged report lists each password beside
' its latest audit entry. The strength report decrypts, scores each password against its list's
' policy, can override that score from a bad-password list, and flags compliance. The three
' functions share no state, so they can be called in any order, but they all derive domain/host,
' site location and display path in the same way.
Imports PasswordstateAPI.BsidApi
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.DataSetExtensions
Imports System.Web.HttpContext
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.Linq
Imports System.Collections
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Web.Http.Results
Imports System.Net.Http.Headers

Partial Public Class ReportingController : Inherits System.Web.Http.ApiController

#Region "Reporting"

    ''' <summary>
    ''' Returns the entries whose decrypted password is also held by at least one other entry, with
    ''' a DuplicatationIDs value per group. An empty SiteID covers every site. Example: entries with
    ''' values A, B, A, C, B keep rows 1, 2, 3 and 5. Sorted, these read A, A, B, B and get group
    ''' IDs 1, 1, 2, 2, and the C entry is dropped.
    ''' </summary>
    Public Shared Function PasswordReuseReport(SiteID As String) As DataTable

        Dim SQLCmd As String = ""
        ' Running group number that DuplicatationIDs takes from the numbering loop further down.
        Dim iCount As Integer = 0
        Dim ADDomainHost As String = ""
        Dim PasswordsTreePath As String = ""
        Dim SiteLocation As String = ""

        ' dt is the source that the outer loop walks, and dtHolding is an identical copy that the
        ' inner loop scans. dtFinal is the output. Rows.Add fills columns by position, so the
        ' column order below must stay in step with the value order in each Rows.Add call.
        Dim dt As New DataTable
        Dim dtHolding As New DataTable
        Dim dtFinal As New DataTable

        ' Main data table columns
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("TreePath")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Password")
        dt.Columns.Add("Description")
        dt.Columns.Add("AccountType")
        dt.Columns.Add("ImageFileName")
        dt.Columns.Add("DomainOrHost")
        dt.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dt.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        dt.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        dt.Columns.Add("Dependencies").DataType = GetType(Integer)
        dt.Columns.Add("SiteLocation")
        dt.Columns.Add("LinkedPassword")


        ' Comparison data table columns
        dtHolding.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dtHolding.Columns.Add("TreePath")
        dtHolding.Columns.Add("PasswordList")
        dtHolding.Columns.Add("PasswordID").DataType = GetType(Integer)
        dtHolding.Columns.Add("Title")
        dtHolding.Columns.Add("UserName")
        dtHolding.Columns.Add("Password")
        dtHolding.Columns.Add("Description")
        dtHolding.Columns.Add("AccountType")
        dtHolding.Columns.Add("ImageFileName")
        dtHolding.Columns.Add("DomainOrHost")
        dtHolding.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dtHolding.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        dtHolding.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        dtHolding.Columns.Add("Dependencies").DataType = GetType(Integer)
        dtHolding.Columns.Add("SiteLocation")
        dtHolding.Columns.Add("LinkedPassword")


        ' Datatable for storing duplicates
        dtFinal.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dtFinal.Columns.Add("TreePath")
        dtFinal.Columns.Add("PasswordList")
        dtFinal.Columns.Add("PasswordID").DataType = GetType(Integer)
        dtFinal.Columns.Add("Title")
        dtFinal.Columns.Add("UserName")
        dtFinal.Columns.Add("Password")
        dtFinal.Columns.Add("Description")
        dtFinal.Columns.Add("AccountType")
        dtFinal.Columns.Add("ImageFileName")
        dtFinal.Columns.Add("DomainOrHost")
        dtFinal.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dtFinal.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        dtFinal.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        dtFinal.Columns.Add("Dependencies").DataType = GetType(Integer)
        dtFinal.Columns.Add("SiteLocation")
        ' DuplicatationIDs sits between SiteLocation and LinkedPassword, so the Rows.Add that
        ' fills dtFinal passes an empty string in that slot. Moving this column means changing
        ' that call as well.
        dtFinal.Columns.Add("DuplicatationIDs")
        dtFinal.Columns.Add("LinkedPassword")


        ' The Using block closes the connection even if the query or the decryption throws partway
        ' through.
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            conn.Open()

            ' The INNER JOIN leaves out passwords with no list. The WHERE clause leaves out
            ' private lists, folders and deleted entries. CombinedTreePath collapses the doubled
            ' backslash that appears when TreePath is the root "\". For example, "\" + "\" + "Web"
            ' gives "\\Web", which becomes "\Web", so the ordering follows the real full path.
            SQLCmd = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description As PasswordListDescription, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.Password, Passwords.LinkID, "
            SQLCmd += "AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.HeartbeatPoll, Passwords.HeartbeatStatus, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies, PasswordLists.SiteID, "
            SQLCmd += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
            SQLCmd += "FROM [Passwords] "
            SQLCmd += "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
            SQLCmd += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            SQLCmd += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            SQLCmd += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            SQLCmd += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            SQLCmd += "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
            ' The filter and its parameter are only added together when a site is given, so the
            ' placeholder never appears without a value.
            If SiteID <> "" Then SQLCmd += "AND (PasswordLists.SiteID = @SiteID) "
            SQLCmd += "ORDER BY CombinedTreePath ASC"

            Dim cmd As New SqlCommand(SQLCmd, conn)
            ' A timeout of zero lets the command run without limit, so a large vault is not cut
            ' off mid-scan.
            cmd.CommandTimeout = 0
            If SiteID <> "" Then cmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            Dim Password As String = ""
            Dim LinkedPasswordYesNo As String = ""

            If rdr.HasRows Then
                While rdr.Read()
                    ' The domain NetBIOS name takes priority over the host name. When both are
                    ' null, ToString on DBNull yields an empty string and the column stays blank.
                    If rdr("ADDomainNetBIOS").ToString() <> "" Then
                        ADDomainHost = rdr("ADDomainNetBIOS").ToString()
                    Else
                        If rdr("HostName").ToString() <> "" Then
                            ADDomainHost = rdr("HostName").ToString()
                        Else
                            ADDomainHost = ""
                        End If
                    End If

                    ' Site ID 0 is always shown as "Internal", whatever the SiteLocations join
                    ' returned.
                    If rdr("SiteID").ToString() = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = rdr("SiteLocation").ToString()
                    End If

                    ' This avoids a double separator at the root. "\" + "Web" gives "\Web", while
                    ' "\Infra" + "\" + "Web" gives "\Infra\Web", which matches the
                    ' CombinedTreePath used for ordering.
                    If rdr("TreePath").ToString() = "\" Then
                        PasswordsTreePath = rdr("TreePath").ToString() + rdr("PasswordList").ToString()
                    Else
                        PasswordsTreePath = rdr("TreePath").ToString() + "\" + rdr("PasswordList").ToString()
                    End If

                    ' The stored bytes pass through CheckNullByte and AES_Decrypt, then through
                    ' ExtractPasswordValue with the table, key column, ID and column names. The
                    ' string result is the value that the reuse comparison works on.
                    Password = Common.ExtractPasswordValue("Passwords", "PasswordID", rdr("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Password")))).ToString()

                    ' Entries whose value resolves to empty are never stored, so blank passwords
                    ' can't form a reuse group. This is also why tmpSearchString is empty only
                    ' before the first row of dtFinal.
                    If Password <> "" Then

                        ' Any non-empty LinkID marks the entry as linked. The flag is carried
                        ' through to the output unchanged.
                        If rdr("LinkID").ToString() <> "" Then
                            LinkedPasswordYesNo = "Yes"
                        Else
                            LinkedPasswordYesNo = ""
                        End If

                        ' PasswordID and Dependencies are passed as strings, and the DataTable
                        ' converts them to the Integer column type. Null dates and ResetStatus go
                        ' in as DBNull.
                        dt.Rows.Add(rdr("PasswordListID"), PasswordsTreePath, rdr("PasswordList").ToString(), rdr("PasswordID").ToString(), rdr("Title").ToString(), rdr("UserName"), Password, rdr("Description").ToString(), rdr("AccountType").ToString(), rdr("ImageFileName").ToString(), ADDomainHost, rdr("ResetStatus"), rdr("LastUpdated"), rdr("ExpiryDate"), rdr("Dependencies").ToString(), SiteLocation, LinkedPasswordYesNo)

                        ' The same values go into the holding copy so the inner loop has its own
                        ' table to enumerate while the outer loop walks dt.
                        dtHolding.Rows.Add(rdr("PasswordListID"), PasswordsTreePath, rdr("PasswordList").ToString(), rdr("PasswordID").ToString(), rdr("Title").ToString(), rdr("UserName"), Password, rdr("Description").ToString(), rdr("AccountType").ToString(), rdr("ImageFileName").ToString(), ADDomainHost, rdr("ResetStatus"), rdr("LastUpdated"), rdr("ExpiryDate"), rdr("Dependencies").ToString(), SiteLocation, LinkedPasswordYesNo)

                    End If

                End While
            End If

            ' Marks the loaded rows as unchanged before the comparison pass.
            dt.AcceptChanges()

            rdr.Dispose()

        End Using

        Dim SearchCount As Integer = 0
        Dim tmpSearchString As String = ""

        ' Each row is compared with every row, including itself, so SearchCount is always at least
        ' 1 and only a count above 1 means real reuse. This takes n² comparisons. Three entries
        ' sharing a value each count 3, and all three are copied to dtFinal.
        For Each dr As DataRow In dt.Rows

            For Each drHold As DataRow In dtHolding.Rows

                If dr.Item("Password") = drHold.Item("Password") Then
                    SearchCount = SearchCount + 1
                End If

            Next

            If SearchCount > 1 Then
                dtFinal.Rows.Add(dr("PasswordListID"), dr("TreePath"), dr("PasswordList").ToString(), dr("PasswordID").ToString(), dr("Title").ToString(), dr("UserName"), dr("Password"), dr("Description").ToString(), dr("AccountType").ToString(), dr("ImageFileName").ToString(), dr("DomainOrHost"), dr("ResetStatus"), dr("LastUpdated"), dr("ExpiryDate"), dr("Dependencies").ToString(), dr("SiteLocation"), "", dr("LinkedPassword"))
            End If

            ' The count must be reset for every outer row, or matches from earlier rows would push
            ' later, unique passwords over the threshold.
            SearchCount = 0

            dtFinal.AcceptChanges()
        Next

        ' Sorting on Password and materialising with ToTable places equal values next to each
        ' other. The numbering loop below depends on that, because it only compares each row with
        ' the one before it.
        dtFinal.DefaultView.Sort = "Password asc"
        dtFinal = dtFinal.DefaultView.ToTable

        ' Numbering walks the sorted rows and starts a new group whenever the value differs from
        ' the previous row. For example, values A, A, B, B, B get 1, 1, 2, 2, 2.
        For Each dr As DataRow In dtFinal.Rows

            ' True only for the first row, which opens group 1.
            If tmpSearchString = "" Then
                iCount = iCount + 1
                dr("DuplicatationIDs") = iCount

                dr.EndEdit()
                dtFinal.AcceptChanges()
            Else
                ' Same value as the previous row, so the row joins the current group without
                ' incrementing the counter.
                If tmpSearchString = dr("Password").ToString() Then
                    dr("DuplicatationIDs") = iCount

                    dr.EndEdit()
                    dtFinal.AcceptChanges()
                Else
                    iCount = iCount + 1
                    dr("DuplicatationIDs") = iCount

                    dr.EndEdit()
                    dtFinal.AcceptChanges()
                End If
            End If

            ' Holds this row's value for the next row's comparison.
            tmpSearchString = dr("Password").ToString()

        Next

        dt.Dispose()
        dtHolding.Dispose()
        ' The decrypted values are removed only after grouping has used them, so the returned
        ' table shows reuse only through the shared DuplicatationIDs.
        dtFinal.Columns.Remove("Password")

        Return dtFinal

    End Function

    ''' <summary>
    ''' Returns one row per password, paired with its highest-numbered audit entry and ordered by
    ''' that entry's date, oldest first. Passwords without any audit rows are left out by the INNER
    ''' JOIN on Auditing. An empty SiteID covers every site.
    ''' </summary>
    Public Shared Function AgedPasswordReport(SiteID As String) As DataTable
        Dim SQLCmd As String = ""
        Dim ADDomainHost As String = ""
        Dim PasswordsTreePath As String = ""
        Dim SiteLocation As String = ""

        Dim dt As New DataTable

        ' Main data table columns
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("TreePath")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Description")
        dt.Columns.Add("AccountType")
        dt.Columns.Add("ImageFileName")
        dt.Columns.Add("DomainOrHost")
        dt.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dt.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        dt.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        dt.Columns.Add("Dependencies").DataType = GetType(Integer)
        dt.Columns.Add("SiteLocation")
        ' The three audit columns sit at the end, matching the last three values of the Rows.Add
        ' call in the read loop.
        dt.Columns.Add("AuditDate").DataType = GetType(DateTime)
        dt.Columns.Add("Audit Activity")
        dt.Columns.Add("Audit Description")

        ' This report goes through OLE DB by putting a provider prefix in front of the same
        ' configured connection string. That is why it uses an OleDbCommand and positional
        ' placeholders.
        Using conn As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            conn.Open()

            SQLCmd = "SELECT Auditing.AuditDate, Auditing.Activity, Auditing.Description AS AuditDescription, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description As PasswordListDescription, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, "
            SQLCmd += "AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.HeartbeatPoll, Passwords.HeartbeatStatus, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies, PasswordLists.SiteID, "
            SQLCmd += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
            SQLCmd += "FROM [Passwords] "
            SQLCmd += "INNER JOIN [Auditing] ON Passwords.PasswordID = Auditing.PasswordID "
            SQLCmd += "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
            SQLCmd += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            SQLCmd += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            SQLCmd += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            SQLCmd += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' The subquery takes the highest AuditID per PasswordID, among non-deleted passwords
            ' in non-private lists. The IN clause then keeps exactly one audit row per password in
            ' the outer join.
            SQLCmd += "WHERE (Auditing.AuditID IN "
            SQLCmd += "    (SELECT MAX(Auditing.AuditID) AS AuditID "
            SQLCmd += "    FROM [Auditing] "
            SQLCmd += "    INNER JOIN [Passwords] ON Passwords.PasswordID = Auditing.PasswordID "
            SQLCmd += "    INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
            SQLCmd += "    WHERE (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) GROUP BY Auditing.PasswordID)) "
            ' OLE DB binds "?" placeholders by position and ignores the parameter name. If more
            ' placeholders are added, the order of the AddWithValue calls must follow their order
            ' in the text.
            If SiteID <> "" Then SQLCmd += "AND (PasswordLists.SiteID = ?) "
            SQLCmd += "ORDER BY Auditing.AuditDate ASC"

            Dim cmd As New OleDbCommand(SQLCmd, conn)
            ' Zero means no command timeout, as in the reuse report.
            cmd.CommandTimeout = 0
            If SiteID <> "" Then cmd.Parameters.AddWithValue("SiteID", SiteID)
            Dim rdr As OleDbDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()
                    ' Uses the same domain-before-host choice as the other reports, and leaves the
                    ' value blank when neither is set.
                    If rdr("ADDomainNetBIOS").ToString() <> "" Then
                        ADDomainHost = rdr("ADDomainNetBIOS").ToString()
                    Else
                        If rdr("HostName").ToString() <> "" Then
                            ADDomainHost = rdr("HostName").ToString()
                        Else
                            ADDomainHost = ""
                        End If
                    End If

                    If rdr("SiteID").ToString() = "0" Then
                        SiteLocation = "Internal"
                    Else
                        SiteLocation = rdr("SiteLocation").ToString()
                    End If

                    ' Builds the display path in the same way as the other reports, without a
                    ' doubled backslash at the root.
                    If rdr("TreePath").ToString() = "\" Then
                        PasswordsTreePath = rdr("TreePath").ToString() + rdr("PasswordList").ToString()
                    Else
                        PasswordsTreePath = rdr("TreePath").ToString() + "\" + rdr("PasswordList").ToString()
                    End If

                    ' Values are positional. AuditDate fills the DateTime column, while Activity
                    ' and AuditDescription are stringified into the two text columns.
                    dt.Rows.Add(rdr("PasswordListID"), PasswordsTreePath, rdr("PasswordList").ToString(), rdr("PasswordID").ToString(), rdr("Title").ToString(), rdr("UserName"), rdr("Description").ToString(), rdr("AccountType").ToString(), rdr("ImageFileName").ToString(), ADDomainHost, rdr("ResetStatus"), rdr("LastUpdated"), rdr("ExpiryDate"), rdr("Dependencies").ToString(), SiteLocation, rdr("AuditDate"), rdr("Activity").ToString(), rdr("AuditDescription").ToString())

                End While
            End If

            dt.AcceptChanges()

            rdr.Dispose()

        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Returns each password with its strength label, whether it meets its list's policy threshold,
    ''' and whether it matched the bad-password list. An empty SiteID covers every site.
    ''' </summary>
    Public Shared Function PasswordStrengthComplianceReport(SiteID As String) As DataTable
        Dim SQLCmd As String = ""
        Dim PlainTextPassword As String = ""
        Dim ComplianceYesNo As String = ""
        Dim BadPasswordYesNo As String = ""
        Dim ADDomainHost As String = ""
        Dim SiteLocation As String = ""
        Dim PasswordsTreePath As String = ""

        ' The bad-password list is loaded once before the query rather than for each row. When the
        ' indicator is "5" it stays empty and is never consulted.
        Dim BadPasswordList As New ArrayList

        Dim dt As New DataTable

        ' Main data table columns
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("TreePath")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Description")
        dt.Columns.Add("AccountType")
        dt.Columns.Add("ImageFileName")
        dt.Columns.Add("DomainOrHost")
        dt.Columns.Add("ResetStatus").DataType = GetType(Boolean)
        dt.Columns.Add("LastUpdated").DataType = GetType(DateTime)
        dt.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        dt.Columns.Add("Dependencies").DataType = GetType(Integer)
        dt.Columns.Add("SiteLocation")
        dt.Columns.Add("Password Strength")
        dt.Columns.Add("Password Strength Compliant")
        dt.Columns.Add("Bad Password")

        ' Get the Bad password list into an array
        If SystemSettings.BadPasswordStrengthIndicator <> "5" Then
            BadPasswordList = Common.ReturnBadPasswordsArray()
        End If

        ' Both values are overwritten for each scored entry, and the label is taken from the
        ' numeric score, 0 to 4.
        Dim PasswordStrength As Integer = 0
        Dim PasswordStrengthText As String = ""

        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            conn.Open()

            ' The INNER JOIN to PasswordStrengthPolicies leaves out entries whose list has no
            ' policy. The policy columns selected here feed both the scoring call and the
            ' compliance threshold.
            SQLCmd = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.Password, "
            SQLCmd += "AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.HeartbeatPoll, Passwords.HeartbeatStatus, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, (SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS Dependencies, PasswordLists.SiteID, "
            SQLCmd += "REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, "
            SQLCmd += "PasswordStrengthPolicies.MinimumLowerCaseCharacters, PasswordStrengthPolicies.MinimumNumericCharacters, PasswordStrengthPolicies.MinimumSymbolCharacters, PasswordStrengthPolicies.MinimumUpperCaseCharacters, PasswordStrengthPolicies.PreferredPasswordLength, PasswordStrengthPolicies.RequiresUpperAndLowerCase, PasswordStrengthPolicies.CalculationWeightings, PasswordStrengthPolicies.PasswordStrengthCompliance "
            SQLCmd += "FROM [Passwords] "
            SQLCmd += "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
            SQLCmd += "INNER JOIN [PasswordStrengthPolicies] ON PasswordStrengthPolicies.PasswordStrengthPolicyID = PasswordLists.PasswordStrengthPolicyID "
            SQLCmd += "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            SQLCmd += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            SQLCmd += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            SQLCmd += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            SQLCmd += "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
            If SiteID <> "" Then SQLCmd += "AND (PasswordLists.SiteID = @SiteID) "
            SQLCmd += "ORDER BY CombinedTreePath ASC"

            Dim cmd As New SqlCommand(SQLCmd, conn)
            cmd.CommandTimeout = 0
            If SiteID <> "" Then cmd.Parameters.AddWithValue("@SiteID", SiteID)
            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()


                    ' The check is made on the raw stored column before decryption, so entries
                    ' with nothing stored are skipped without being scored.
                    If rdr("Password").ToString() <> "" Then

                        ' Decrypts through the same chain as the reuse report, to produce the
                        ' plain value that gets scored.
                        PlainTextPassword = Common.ExtractPasswordValue("Passwords", "PasswordID", rdr("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Password")))).ToString()

                        ' Check the password strength of the password
                        PasswordStrength = Common.GetPasswordStrength(PlainTextPassword, rdr("CalculationWeightings"), rdr("PreferredPasswordLength"), rdr("MinimumLowerCaseCharacters"), rdr("MinimumNumericCharacters"), rdr("MinimumSymbolCharacters"), rdr("MinimumUpperCaseCharacters"), rdr("RequiresUpperAndLowerCase"))

                        ' Maps the 0 to 4 score to the label shown in the Password Strength
                        ' column.
                        Select Case PasswordStrength
                            Case 0
                                PasswordStrengthText = "Very Poor"
                            Case 1
                                PasswordStrengthText = "Weak"
                            Case 2
                                PasswordStrengthText = "Average"
                            Case 3
                                PasswordStrengthText = "Strong"
                            Case 4
                                PasswordStrengthText = "Excellent"
                        End Select

                        ' Bad Password Strength Override. Don't do this override if the indicator is set to not enforce bad passwords
                        If SystemSettings.BadPasswordStrengthIndicator <> "5" Then

                            ' Check if the password is a bad password
                            If Common.CheckForBadPasswords(BadPasswordList, PlainTextPassword) <> "" Then
                                ' CheckForBadPasswords returning any non-empty string counts as a
                                ' match. The score is then replaced by the configured indicator
                                ' value, which can raise a score as well as lower it. For example,
                                ' with indicator 1, a computed score of 4 becomes 1, "Weak".
                                BadPasswordYesNo = "Yes"

                                ' Override the password strength
                                Select Case SystemSettings.BadPasswordStrengthIndicator
                                    Case 0
                                        PasswordStrength = 0
                                        PasswordStrengthText = "Very Poor"
                                    Case 1
                                        PasswordStrength = 1
                                        PasswordStrengthText = "Weak"
                                    Case 2
                                        PasswordStrength = 2
                                        PasswordStrengthText = "Average"
                                    Case 3
                                        PasswordStrength = 3
                                        PasswordStrengthText = "Strong"
                                    Case 4
                                        PasswordStrength = 4
                                        PasswordStrengthText = "Excellent"
                                End Select

                            Else
                                ' Clears the flag left over from the previous row. When the
                                ' indicator is "5" this code never runs, so the column stays blank
                                ' for every row.
                                BadPasswordYesNo = ""
                            End If

                        End If

                        ' Check the password strength compliance
                        If PasswordStrength >= CInt(rdr("PasswordStrengthCompliance")) Then
                            ' The comparison uses the final score, after any bad-password
                            ' override. For example, a threshold of 3 and a score of 2 give "No",
                            ' while a score of 3 or more gives "Yes".
                            ComplianceYesNo = "Yes"
                        Else
                            ComplianceYesNo = "No"
                        End If


                        ' The domain/host, site and path rules are the same as in the other two
                        ' reports, so the three reports show an entry the same way.
                        If rdr("ADDomainNetBIOS").ToString() <> "" Then
                            ADDomainHost = rdr("ADDomainNetBIOS").ToString()
                        Else
                            If rdr("HostName").ToString() <> "" Then
                                ADDomainHost = rdr("HostName").ToString()
                            Else
                                ADDomainHost = ""
                            End If
                        End If

                        If rdr("SiteID").ToString() = "0" Then
                            SiteLocation = "Internal"
                        Else
                            SiteLocation = rdr("SiteLocation").ToString()
                        End If

                        If rdr("TreePath").ToString() = "\" Then
                            PasswordsTreePath = rdr("TreePath").ToString() + rdr("PasswordList").ToString()
                        Else
                            PasswordsTreePath = rdr("TreePath").ToString() + "\" + rdr("PasswordList").ToString()
                        End If

                        ' Positional values end with the three computed columns, in the order they
                        ' were added to dt.
                        dt.Rows.Add(rdr("PasswordListID"), PasswordsTreePath, rdr("PasswordList").ToString(), rdr("PasswordID").ToString(), rdr("Title").ToString(), rdr("UserName"), rdr("Description").ToString(), rdr("AccountType").ToString(), rdr("ImageFileName").ToString(), ADDomainHost, rdr("ResetStatus"), rdr("LastUpdated"), rdr("ExpiryDate"), rdr("Dependencies").ToString(), SiteLocation, PasswordStrengthText, ComplianceYesNo, BadPasswordYesNo)
                    End If

                End While
            End If

        End Using

        ' Returns the rows without calling AcceptChanges, unlike the other two reports, so they
        ' stay in the Added state.
        Return dt
    End Function

#End Region


End Class
