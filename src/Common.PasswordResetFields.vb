' Updates the password-reset, heartbeat and validation settings of one row in the Passwords table
' from a PasswordPut, writing only the properties that are not Nothing. A first pass builds the
' SET list and counts real changes, and a second pass adds SqlCommand parameters under the same
' conditions, so every placeholder in the SQL gets a value. Host names and AD domain NetBIOS names
' are looked up and their IDs stored. A heartbeat schedule also sets NextAgentSchedule. The
' statement runs only when at least one counted field was supplied.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net
Imports System.Web.Http

Partial Public Class Common
    Inherits ApiController

#Region "Common Functions"

    ''' <summary>
    ''' SiteID decides whether NextAgentSchedule receives the computed heartbeat date or NULL. The
    ''' row is picked by MyPassword.PasswordID.
    ''' </summary>
    Public Shared Sub UpdatePasswordResetAndValidationFields(MyPassword As PasswordPut, SiteID As String)
        ' Counts the SET clauses that are real changes. It gates execution at the end, because a
        ' statement with no counted clause could be just "SET WHERE", which is not valid SQL.
        Dim counter As Integer = 0
        Dim sql As String = ""
        Dim HostID As String = ""
        Dim ADDomainID As String = ""

        ' Nothing gives DateTime.MinValue here. The value is only read when HeartbeatSchedule is
        ' supplied, which always assigns it first.
        Dim NextAgentScheduleDate As DateTime = Nothing
        Dim CurrentTime As DateTime = GetCurrentDateTime()

        ' The connection is created up front, so it is disposed on both paths: by the Using block,
        ' or explicitly when nothing runs.
        Dim conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' Each clause added below ends with a trailing comma, which is stripped once the list is
        ' complete.
        sql = "UPDATE [Passwords] SET "

        If Not IsNothing(MyPassword.AccountTypeID) Then
            sql = sql & " AccountTypeID = @AccountTypeID,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.EnablePasswordResetSchedule) Then
            sql = sql & " EnablePasswordResetSchedule = @EnablePasswordResetSchedule,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.PasswordResetSchedule) Then
            sql = sql & " PasswordResetSchedule = @PasswordResetSchedule,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.AddDaysToExpiryDate) Then
            sql = sql & " AddDaysToExpiryDate = @AddDaysToExpiryDate,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.PasswordResetEnabled) Then
            sql = sql & " PasswordResetEnabled = @PasswordResetEnabled,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.ScriptID) Then
            ' The referenced script ID is checked before its clause is added. Privileged account
            ' and validation script IDs follow the same pattern below.
            CheckResetScriptExists(MyPassword.ScriptID)
            sql = sql & " ScriptID = @ScriptID,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.PrivilegedAccountID) Then
            CheckPrivilegedAccountExists(MyPassword.PrivilegedAccountID)
            sql = sql & " PrivilegedAccountID = @PrivilegedAccountID,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.HeartbeatEnabled) Then
            sql = sql & " HeartbeatEnabled = @HeartbeatEnabled,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.HeartbeatSchedule) Then
            sql = sql & " HeartbeatSchedule = @HeartbeatSchedule,"
            counter += 1

            Dim ScheduleArr() As String = MyPassword.HeartbeatSchedule.Split(":")
            ' Split(":") must yield hour and minute parts, or indexing ScheduleArr(1) throws. For
            ' example, "2:30" gives 02:30 on the date of CurrentTime.
            Dim HeartbeatTime As DateTime = CurrentTime.Date.AddHours(ScheduleArr(0)).AddMinutes(ScheduleArr(1))
            NextAgentScheduleDate = HeartbeatTime

            ' A time already past today moves to the next day. For example, at 14:00 a schedule of
            ' "9:00" gives today 09:00, which is earlier, so the result becomes tomorrow 09:00.
            If NextAgentScheduleDate < GetCurrentDateTime() Then
                NextAgentScheduleDate = NextAgentScheduleDate.AddHours(24)
            End If
        End If

        If Not IsNothing(MyPassword.ValidationScriptID) Then
            CheckValidationScriptExists(MyPassword.ValidationScriptID)
            sql = sql & " ValidationScriptID = @ValidationScriptID,"
            counter += 1
        End If

        If Not IsNothing(MyPassword.HostName) Then
            HostID = QueryHostID(MyPassword.HostName)

            ' An unknown host name adds no HostID clause and no count, so it alone cannot trigger
            ' the update.
            If HostID = "" Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Host Name was not found in the database."), True)
            Else
                sql = sql & " HostID = @HostID,"
                counter += 1
            End If
        End If

        If Not IsNothing(MyPassword.ADDomainNetBIOS) Then
            ADDomainID = QueryADDomainID(MyPassword.ADDomainNetBIOS)

            If ADDomainID = "" Then
                ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The ADDomainNetBIOS value was not found in the database."), True)
            Else
                sql = sql & " ADDomainID = @ADDomainID,"
                counter += 1
            End If
        End If

        ' This clause is not counted itself, because the HeartbeatSchedule clause that always
        ' comes with it already counted.
        If Not IsNothing(MyPassword.HeartbeatSchedule) Then
            sql = sql & " NextAgentSchedule = @NextAgentSchedule,"
        End If

        If Not IsNothing(MyPassword.ValidatewithPrivAccount) Then
            sql = sql & " ValidatewithPrivAccount = @ValidatewithPrivAccount,"
            ' An omitted flag arrives as False, so only True counts as a change on its own.
            If MyPassword.ValidatewithPrivAccount Then counter += 1
        End If

        ' Removes the last ", " so the WHERE clause follows the final assignment directly. For
        ' example, "SET HostID = @HostID," becomes "SET HostID = @HostID".
        sql = sql.TrimEnd(",", " ")
        sql = sql & " WHERE (PasswordID = @PasswordID)"

        ' The parameter blocks below must use the same conditions as the SET list above. A
        ' placeholder without a matching parameter would make execution fail.
        Dim cmd As New SqlCommand(sql, conn)

        If Not IsNothing(MyPassword.AccountTypeID) Then
            cmd.Parameters.AddWithValue("@AccountTypeID", MyPassword.AccountTypeID)
        End If

        If Not IsNothing(MyPassword.EnablePasswordResetSchedule) Then
            cmd.Parameters.AddWithValue("@EnablePasswordResetSchedule", MyPassword.EnablePasswordResetSchedule)
        End If

        If Not IsNothing(MyPassword.PasswordResetSchedule) Then
            Dim Hours As String = ""
            Dim Minutes As String = ""

            Dim ScheduleArr() As String = MyPassword.PasswordResetSchedule.Split(":")
            ' Hours and minutes are zero-padded to two digits, so "2:5" is stored as "02:05". The
            ' heartbeat schedule below is normalised the same way.
            Hours = ScheduleArr(0).ToString.PadLeft(2, "0")
            Minutes = ScheduleArr(1).ToString.PadLeft(2, "0")

            cmd.Parameters.AddWithValue("@PasswordResetSchedule", Hours + ":" + Minutes)
        End If

        If Not IsNothing(MyPassword.AddDaysToExpiryDate) Then
            cmd.Parameters.AddWithValue("@AddDaysToExpiryDate", MyPassword.AddDaysToExpiryDate)
        End If

        If Not IsNothing(MyPassword.PasswordResetEnabled) Then
            cmd.Parameters.AddWithValue("@PasswordResetEnabled", MyPassword.PasswordResetEnabled)
        End If

        If Not IsNothing(MyPassword.ScriptID) Then
            cmd.Parameters.AddWithValue("@ScriptID", MyPassword.ScriptID)
        End If

        If Not IsNothing(MyPassword.PrivilegedAccountID) Then
            cmd.Parameters.AddWithValue("@PrivilegedAccountID", MyPassword.PrivilegedAccountID)
        End If

        If Not IsNothing(MyPassword.HeartbeatEnabled) Then
            cmd.Parameters.AddWithValue("@HeartbeatEnabled", MyPassword.HeartbeatEnabled)
        End If

        If Not IsNothing(MyPassword.HeartbeatSchedule) Then
            Dim Hours As String = ""
            Dim Minutes As String = ""

            Dim ScheduleArr() As String = MyPassword.HeartbeatSchedule.Split(":")
            Hours = ScheduleArr(0).ToString.PadLeft(2, "0")
            Minutes = ScheduleArr(1).ToString.PadLeft(2, "0")

            cmd.Parameters.AddWithValue("@HeartbeatSchedule", Hours + ":" + Minutes)
        End If

        If Not IsNothing(MyPassword.ValidationScriptID) Then
            cmd.Parameters.AddWithValue("@ValidationScriptID", MyPassword.ValidationScriptID)
        End If

        If Not IsNothing(MyPassword.HostName) Then
            cmd.Parameters.AddWithValue("@HostID", HostID)
        End If

        If Not IsNothing(MyPassword.ADDomainNetBIOS) Then
            cmd.Parameters.AddWithValue("@ADDomainID", ADDomainID)
        End If

        If Not IsNothing(MyPassword.HeartbeatSchedule) Then

            ' A SiteID of "0" stores NULL in NextAgentSchedule instead of the computed next run
            ' date.
            If SiteID <> "0" Then
                cmd.Parameters.AddWithValue("@NextAgentSchedule", NextAgentScheduleDate)
            Else
                cmd.Parameters.AddWithValue("@NextAgentSchedule", DBNull.Value)
            End If

        End If

        If Not IsNothing(MyPassword.ValidatewithPrivAccount) Then
            cmd.Parameters.AddWithValue("@ValidatewithPrivAccount", MyPassword.ValidatewithPrivAccount)
        End If

        ' PasswordID is always bound, because the WHERE clause needs it whatever fields were
        ' supplied.
        cmd.Parameters.AddWithValue("@PasswordID", MyPassword.PasswordID)

        ' Only executes when at least one counted clause exists, so an uncounted
        ' ValidatewithPrivAccount of False cannot run on its own.
        If counter > 0 Then
            Using conn

                conn.Open()

                cmd.ExecuteNonQuery()

            End Using
        Else
            ' The command and connection were never opened on this path, but they are disposed
            ' here because the Using block above does not run.
            cmd.Dispose()
            conn.Dispose()
        End If

    End Sub

#End Region

End Class
