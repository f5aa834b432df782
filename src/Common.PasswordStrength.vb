' Holds shared password-policy helpers for the web API. They check a candidate password against
' its stored history, pick a random heartbeat time inside an operating system's hour window, and
' score password strength from 0 to 4. They also load the bad-password list and password strength
' policies. The policy objects carry the values GetPasswordStrength takes as parameters: the
' weightings string, the character minimums and the preferred length. The bad-password list is
' what CheckForBadPasswords scans. Each database method opens its own connection from the
' PasswordstateConnectionString setting and keeps only local state, so the methods can be called
' in any order.
Imports System.Web.Http
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration

Partial Public Class Common
    Inherits ApiController

    ''' <summary>
    ''' Returns the 1-based position of the first collected history value that equals Password,
    ''' searching only the first PreventPasswordReuse values, or 0 when nothing matches. A
    ''' PreventPasswordReuse of zero or less always gives 0.
    ''' </summary>
    Public Shared Function OldPasswordMatch(PreventPasswordReuse As Integer, PasswordID As String, Password As String) As Integer
        Dim Count As Integer = 1
        Dim OldPasswordMatchNumber As Integer = 0
        ' Stays False while the newest history rows equal Password. The first row that differs
        ' sets it, and rows are collected only after that.
        Dim LoopedPasswords As Boolean = False
        Dim sqlQuery As String = ""
        ' Holds the previous row's value, so a run of identical consecutive history entries is
        ' stored in the table at most once.
        Dim NewPasswordsUsed As String = ""

        '-----------------------------------------------------------------
        ' Get password from Password List to check against Password History table
        '-----------------------------------------------------------------
        Dim dtPasswordHistory As New DataTable
        ' A single string column, filled newest first; the positions counted below depend on that
        ' order.
        dtPasswordHistory.Columns.Add("Password")

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Connect to the database
            connection.Open()

            ' for details on parameterised queries, see: http://msdn.microsoft.com/en-us/library/ff648339.aspx
            sqlQuery = "SELECT * "
            sqlQuery += "FROM [PasswordHistory] "
            sqlQuery += "WHERE (PasswordID = @PasswordID) "
            ' Newest first, so the position returned counts back from the latest history entry.
            sqlQuery += "ORDER BY PasswordHistoryID DESC "

            Dim commandGetPeopleList As SqlCommand = New SqlCommand(sqlQuery, connection)
            commandGetPeopleList.Parameters.AddWithValue("@PasswordID", PasswordID)

            Dim myReader As SqlDataReader = commandGetPeopleList.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()

                    ' Trace: with history A, A, B, C, C, D (newest first) and Password X, row one
                    ' sets the flag without adding A. Row two is skipped as a repeat, then B, C
                    ' and D are added, giving the table B, C, D.
                    If LoopedPasswords Then
                        ' Every stored value is decrypted and passed through ExtractPasswordValue
                        ' before any comparison. The same call is repeated for the test, the add
                        ' and the tracking value.
                        If ExtractPasswordValue("PasswordHistory", "PasswordID", myReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader("Password")))) <> NewPasswordsUsed Then
                            dtPasswordHistory.Rows.Add(ExtractPasswordValue("PasswordHistory", "PasswordID", myReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader("Password")))))
                        End If
                        NewPasswordsUsed = ExtractPasswordValue("PasswordHistory", "PasswordID", myReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader("Password"))))
                    Else

                        ' This ensures when changing a password name or username etc, it doesn't add the current password again if the "Save Password to History" checkbox is checked
                        If ExtractPasswordValue("PasswordHistory", "PasswordID", myReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader("Password")))) <> Password Then
                            ' The row that sets the flag is not added itself; it only becomes the
                            ' value the next row is compared against.
                            LoopedPasswords = True
                        End If

                        NewPasswordsUsed = ExtractPasswordValue("PasswordHistory", "PasswordID", myReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(myReader("Password"))))

                    End If

                Loop
            End If

            myReader.Dispose()

        End Using


        '-----------------------------------------------------------------
        ' Check to see if current password matches an old password
        '-----------------------------------------------------------------
        Count = 1

        ' Example: with the table C, D and Password D, a limit of 2 returns 2 and a limit of 1
        ' returns 0.
        For Each drPasswordHistory In dtPasswordHistory.Rows
            ' Count only advances inside this check, so rows beyond the limit are still visited
            ' but ignored.
            If Count <= PreventPasswordReuse Then
                If Password = drPasswordHistory("Password") Then
                    ' If the password occurs more than once within the limit, the earliest (most
                    ' recent) position is kept.
                    If OldPasswordMatchNumber = 0 Then
                        OldPasswordMatchNumber = Count
                    End If
                End If
                Count = Count + 1
            End If
        Next

        dtPasswordHistory = Nothing


        ' return amount of passwords to go back past
        Return OldPasswordMatchNumber

    End Function

    ''' <summary>
    ''' Returns a random time as "HH:mm" inside the start/end hour window stored for the operating
    ''' system. It falls back to any hour when no window is found.
    ''' </summary>
    Public Shared Function GenerateRandomHeartbeatTime(OperatingSystem As String) As String
        ' This code came from this blog: https://social.msdn.microsoft.com/forums/en-US/9e2fa2cd-0be8-4002-8f25-de497a3f39c4/random-number-between-2-values-not-get-duplicate-number
        Dim iRandomHour As Integer = 0
        Dim iRandomMinute As Integer = 0
        Dim iStartHour As Integer = 0
        Dim iEndHour As Integer = 0

        Dim sqlQuery As String = ""

        ' Set up random number object
        Dim rndCalculateNextHeartbeat As New Random

        ' An empty operating system skips the lookup and leaves both hours at 0, which selects the
        ' no-window branch below.
        If OperatingSystem <> "" Then
            ' Goes through OleDb with the SQLNCLI11 provider prefixed to the shared connection
            ' string. OleDb binds "?" markers by position, so the parameter name given below is
            ' not used for binding.
            Using connection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' for details on parameterised queries, see: http://msdn.microsoft.com/en-us/library/ff648339.aspx
                sqlQuery = "SELECT HeartbeatStartHour, HeartbeatEndHour "
                sqlQuery += "FROM [OperatingSystems] "
                sqlQuery += "WHERE (OperatingSystem = ?)"

                Dim commandLookupUser As OleDb.OleDbCommand = New OleDb.OleDbCommand(sqlQuery, connection)
                commandLookupUser.Parameters.AddWithValue("OperatingSystem", OperatingSystem)

                Dim myReader As OleDb.OleDbDataReader = commandLookupUser.ExecuteReader()

                If myReader.HasRows Then
                    ' If several rows match, the last one read wins. No row leaves both hours at
                    ' 0.
                    While myReader.Read()

                        iStartHour = myReader("HeartbeatStartHour")
                        iEndHour = myReader("HeartbeatEndHour")

                    End While
                End If

                commandLookupUser.Dispose()

            End Using
        End If

        ' Both hours at 0 means no window: Random.Next excludes its upper bound, so any hour from
        ' 0 to 23 can come out.
        If iStartHour = 0 And iEndHour = 0 Then
            iRandomHour = rndCalculateNextHeartbeat.Next(0, 24)
        ElseIf iStartHour > iEndHour Then
            ' Start Hour is greater than the End, so need to create our numbers differently
            ' Also need to add some randomness, so we randomly create a number either above or below the End Hour
            If rndCalculateNextHeartbeat.Next(0, 2) = 0 Then
                iRandomHour = rndCalculateNextHeartbeat.Next(iStartHour, 24)
            Else
                iRandomHour = rndCalculateNextHeartbeat.Next(0, iEndHour + 1)
            End If
        Else
            ' The +1 makes the end hour itself reachable here; the step below then pulls it back.
            iRandomHour = rndCalculateNextHeartbeat.Next(iStartHour, iEndHour + 1)
        End If

        iRandomMinute = rndCalculateNextHeartbeat.Next(0, 60)

        ' An hour equal to the end hour is moved back by one, so time plus minutes stays before
        ' the end hour. Example: window 9 to 17 yields 09:00 through 16:59. In the no-window case
        ' this turns hour 0 into 23.
        If iRandomHour = iEndHour Then
            iRandomHour = iRandomHour - 1
            If iRandomHour = -1 Then
                iRandomHour = 23
            End If
        End If

        Dim tempRandomHour As String = ""
        Dim tempRandomMinute As String = ""

        ' Pads single digits with a leading zero, so 7 hours and 5 minutes becomes "07:05".
        If iRandomHour.ToString().Length = 1 Then
            tempRandomHour = "0" & iRandomHour.ToString()
        Else
            tempRandomHour = iRandomHour.ToString()
        End If

        If iRandomMinute.ToString().Length = 1 Then
            tempRandomMinute = "0" & iRandomMinute.ToString()
        Else
            tempRandomMinute = iRandomMinute.ToString()
        End If

        Return tempRandomHour.ToString() & ":" & tempRandomMinute

    End Function

    ''' <summary>
    ''' Adds one share per weighting into a running total, then maps that total onto 0 to 4 with
    ''' Floor(total / 100 * 4). With weightings summing to 100, the result stays within 0 to 4.
    ''' </summary>
    Public Shared Function GetPasswordStrength(ByVal strPassword As String, strWeightings As String, intPreferredPasswordLength As Integer, intMinLowerCaseChars As Integer, intMinimumNumericCharacters As Integer, intMinimumSymbolCharacters As Integer, intMinUpperCaseChars As Integer, boolRequiresUpperAndLowerCaseCharacters As Boolean) As Integer
        ' This function takes the values:
        ' Preferred Length; Minimum Lower Case Characters; Minimum Numeric Characters; Minimum Symbol Characters; Minimum Upper Case Characters; Requires Upper And Lowe Case
        ' and an arrary of Weightings, and returns a value from zero to 4. Larger numbers mean stronger passwords

        Dim intPasswordStrength As Integer

        '---------------------------------------------------------------------------
        ' Set up some initial working variables
        '---------------------------------------------------------------------------
        Dim decRunningTotal As Decimal
        decRunningTotal = 0

        ' Expects four semicolon-separated integers in the order length, numeric, upper/lower,
        ' symbols. Fewer parts raise IndexOutOfRangeException, and non-numeric parts fail the
        ' implicit conversion to Integer.
        Dim weightings() As String = strWeightings.Split(New Char() {";"c})
        Dim intPreferredLengthWeighting As Integer = weightings(0)
        Dim intNumericWeighting As Integer = weightings(1)
        Dim intUpperAndLowerCharsWeighting As Integer = weightings(2)
        Dim intSymbolsWeighting As Integer = weightings(3)
        '---------------------------------------------------------------------------


        '---------------------------------------------------------------------------
        ' If password is smaller than prefered password length, reduce the % of the overall weighting that the prefered password
        ' length will constitute in the overall password strength calculations. Conversely, if the password is larger than the 
        ' prefered length, the % will be over 100% - so we need to limit that to 100%
        '---------------------------------------------------------------------------
        Dim decPasswordLength As Double
        ' Integer "/" in VB yields a Double, so the ratio is fractional, then capped at 1. A
        ' preferred length of 0 gives Infinity, which the cap turns into 1. An empty password as
        ' well gives NaN, which the cap misses and which fails the later Decimal conversion.
        decPasswordLength = strPassword.Length / intPreferredPasswordLength
        If decPasswordLength > 1 Then decPasswordLength = 1

        Dim decCalculatedPasswordLength As Decimal
        decCalculatedPasswordLength = decPasswordLength * intPreferredLengthWeighting
        decRunningTotal = decRunningTotal + decCalculatedPasswordLength


        '---------------------------------------------------------------------------
        ' Add to total if numerics are found (based on weighting from the Policy)
        ' If there is no minimum number of numberic characters, gives partial score points based to the amount of numerics in the password
        '---------------------------------------------------------------------------
        Dim decCalculatedNumerics As Decimal
        ' With a minimum set, the numeric share is all or nothing. With no minimum, it scales with
        ' the length ratio rather than with how many digits are present.
        If intMinimumNumericCharacters > 0 Then
            If getRegexCount("[0-9]", strPassword) >= intMinimumNumericCharacters Then
                decCalculatedNumerics = intNumericWeighting
                decRunningTotal = decRunningTotal + decCalculatedNumerics
            End If
        Else
            decRunningTotal = decRunningTotal + (decPasswordLength * intNumericWeighting)
        End If


        '---------------------------------------------------------------------------
        ' Add to total if both lowercase and uppercase is found (based on weighting from the Policy)
        '---------------------------------------------------------------------------
        If boolRequiresUpperAndLowerCaseCharacters Then
            Dim intLowerCaseCharsInPassword As Integer = getRegexCount("[a-z]", strPassword)
            Dim intUpperCaseCharsInPassword As Integer = getRegexCount("[A-Z]", strPassword)

            ' Needs at least one ASCII letter before the minimums are checked. So with both
            ' minimums at 0, a password with no letters still earns nothing here.
            If intLowerCaseCharsInPassword > 0 Or intUpperCaseCharsInPassword > 0 Then
                If intLowerCaseCharsInPassword >= intMinLowerCaseChars And intUpperCaseCharsInPassword >= intMinUpperCaseChars Then
                    Dim decCalculatedUpperAndLowerChars As Decimal
                    decCalculatedUpperAndLowerChars = intUpperAndLowerCharsWeighting
                    decRunningTotal = decRunningTotal + decCalculatedUpperAndLowerChars
                End If
            End If
        Else
            ' When mixed case is not required, this share also scales with the length ratio.
            decRunningTotal = decRunningTotal + (decPasswordLength * intUpperAndLowerCharsWeighting)
        End If


        '---------------------------------------------------------------------------
        ' Add to total if symbols are found (based on weighting from the Policy)
        '---------------------------------------------------------------------------
        Dim decCalculatedSymbols As Decimal
        If intMinimumSymbolCharacters > 0 Then
            ' The class excludes a-z, A-Z, 0-9, commas and space, so commas and spaces never count
            ' as symbols. Non-ASCII letters do count.
            If getRegexCount("[^a-z,A-Z,0-9,\x20]", strPassword) >= intMinimumSymbolCharacters Then
                decCalculatedSymbols = intSymbolsWeighting
                decRunningTotal = decRunningTotal + decCalculatedSymbols
            End If
        Else
            decRunningTotal = decRunningTotal + (decPasswordLength * intSymbolsWeighting)
        End If


        '---------------------------------------------------------------------------
        ' Using the running total, calculate the final password strength
        ' Note that a space is not considered a symbol for the purposes of calculating password strength, as a password could be made all of spaces and get a strong score
        ' However - Blank passwords in Passwordstate are designed to be a "no password" scenario - e.g. where pass phrases are being used. So, this needs to be excluded 
        ' from the password strength calculations so passwords that include spaces for pass phrases are still strong
        '---------------------------------------------------------------------------
        intPasswordStrength = CInt(Math.Floor((decRunningTotal / 100) * 4))

        Return intPasswordStrength

    End Function

    ''' <summary>
    ''' Counts the non-overlapping matches of the pattern in testString.
    ''' </summary>
    Public Shared Function getRegexCount(regex As String, testString As String) As Integer
        Dim Count As Integer = 0

        ' In VB string comparison, Nothing equals "", so both a null and an empty string return 0
        ' without building a Regex.
        If testString <> Nothing And testString <> "" Then

            Dim regularExpression As New System.Text.RegularExpressions.Regex(regex, System.Text.RegularExpressions.RegexOptions.Compiled)
            Dim matches As System.Text.RegularExpressions.MatchCollection = regularExpression.Matches(testString)

            If matches.Count <> 0 Then
                Count = matches.Count
            End If

        End If

        Return Count
    End Function

    ''' <summary>
    ''' Loads every row of BadPasswords as a string list for CheckForBadPasswords; an empty table
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function ReturnBadPasswordsArray() As ArrayList
        Dim arrBadPasswords As New ArrayList

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            ' for details on parameterised queries, see: http://msdn.microsoft.com/en-us/library/ff648339.aspx
            Dim sqlQuery As String = "SELECT BadPassword FROM [BadPasswords] ORDER BY LEN(BadPassword) DESC"

            Dim commandPasswordStrengthPolicy As SqlCommand = New SqlCommand(sqlQuery, connection)

            Dim myReader As SqlDataReader = commandPasswordStrengthPolicy.ExecuteReader()

            If myReader.HasRows Then
                While myReader.Read()

                    arrBadPasswords.Add(myReader("BadPassword").ToString())

                End While
            End If

            myReader.Dispose()

        End Using

        Return arrBadPasswords

    End Function

    ''' <summary>
    ''' Returns one PasswordStrengthPolicy per row carrying the given ID, each filled column by
    ''' column from the reader.
    ''' </summary>
    Public Shared Function QueryPasswordStrengthPolicy(PasswordStrengthPolicyID As Integer) As IEnumerable(Of PasswordStrengthPolicy)

        Dim sqlQuery As String = ""

        Dim PasswordStrengthPolicyList As New List(Of PasswordStrengthPolicy)

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            ' for details on parameterised queries, see: http://msdn.microsoft.com/en-us/library/ff648339.aspx
            sqlQuery = "SELECT * FROM [PasswordStrengthPolicies] WHERE PasswordStrengthPolicyID = @PasswordStrengthPolicyID"
            Dim commandPasswordStrengthPolicy As SqlCommand = New SqlCommand(sqlQuery, connection)
            commandPasswordStrengthPolicy.Parameters.AddWithValue("@PasswordStrengthPolicyID", PasswordStrengthPolicyID)

            Dim myReader As SqlDataReader = commandPasswordStrengthPolicy.ExecuteReader()

            If myReader.HasRows Then
                While myReader.Read()

                    Dim objPasswordStrengthPolicy As New PasswordStrengthPolicy

                    objPasswordStrengthPolicy.PasswordStrengthPolicyID = myReader("PasswordStrengthPolicyID")
                    objPasswordStrengthPolicy.PolicyName = myReader("PolicyName").ToString()
                    objPasswordStrengthPolicy.PolicyDescription = myReader("PolicyDescription").ToString()
                    ' Values are read as text and converted implicitly to each property's type on
                    ' assignment.
                    objPasswordStrengthPolicy.MinimumLowerCaseCharacters = myReader("MinimumLowerCaseCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumNumericCharacters = myReader("MinimumNumericCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumSymbolCharacters = myReader("MinimumSymbolCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumUpperCaseCharacters = myReader("MinimumUpperCaseCharacters").ToString()
                    objPasswordStrengthPolicy.PreferredPasswordLength = myReader("PreferredPasswordLength").ToString()
                    objPasswordStrengthPolicy.RequiresUpperAndLowerCase = myReader("RequiresUpperAndLowerCase").ToString()
                    objPasswordStrengthPolicy.PasswordStrengthPolicyID = myReader("PasswordStrengthPolicyID").ToString()
                    objPasswordStrengthPolicy.CalculationWeightings = myReader("CalculationWeightings").ToString()
                    objPasswordStrengthPolicy.PasswordStrengthCompliance = myReader("PasswordStrengthCompliance").ToString()
                    objPasswordStrengthPolicy.ComplianceMandatory = myReader("ComplianceMandatory").ToString()

                    PasswordStrengthPolicyList.Add(objPasswordStrengthPolicy)

                End While
            Else
                ' When no row matches, a NotFound status and message naming the ID go to
                ' ShowHttpResponseMessage, and the list stays empty.
                ShowHttpResponseMessage(Net.HttpStatusCode.NotFound, String.Format("PasswordStrengthPolicyID '{0}' Not Found in the Database.", PasswordStrengthPolicyID), True)
            End If

            myReader.Dispose()

        End Using

        Return PasswordStrengthPolicyList

    End Function

    ''' <summary>
    ''' Finds the policy through the password list that references it. No matching list or policy
    ''' simply returns an empty list, with no NotFound message.
    ''' </summary>
    Public Shared Function QueryPasswordStrengthPolicyByPasswordListID(PasswordListID As Integer) As IEnumerable(Of PasswordStrengthPolicy)

        Dim sqlQuery As String = ""

        Dim PasswordStrengthPolicyList As New List(Of PasswordStrengthPolicy)

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            ' for details on parameterised queries, see: http://msdn.microsoft.com/en-us/library/ff648339.aspx
            sqlQuery = "SELECT * FROM [PasswordStrengthPolicies] "
            sqlQuery += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordStrengthPolicyID = PasswordStrengthPolicies.PasswordStrengthPolicyID "
            sqlQuery += "WHERE PasswordLists.PasswordListID = @PasswordListID"
            Dim commandPasswordStrengthPolicy As SqlCommand = New SqlCommand(sqlQuery, connection)
            commandPasswordStrengthPolicy.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim myReader As SqlDataReader = commandPasswordStrengthPolicy.ExecuteReader()

            If myReader.HasRows Then
                While myReader.Read()

                    Dim objPasswordStrengthPolicy As New PasswordStrengthPolicy

                    ' SELECT * returns PasswordStrengthPolicyID from both tables, but the join
                    ' condition makes them equal, so either column gives the same value.
                    objPasswordStrengthPolicy.PasswordStrengthPolicyID = myReader("PasswordStrengthPolicyID")
                    objPasswordStrengthPolicy.PolicyName = myReader("PolicyName").ToString()
                    objPasswordStrengthPolicy.PolicyDescription = myReader("PolicyDescription").ToString()
                    objPasswordStrengthPolicy.MinimumLowerCaseCharacters = myReader("MinimumLowerCaseCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumNumericCharacters = myReader("MinimumNumericCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumSymbolCharacters = myReader("MinimumSymbolCharacters").ToString()
                    objPasswordStrengthPolicy.MinimumUpperCaseCharacters = myReader("MinimumUpperCaseCharacters").ToString()
                    objPasswordStrengthPolicy.PreferredPasswordLength = myReader("PreferredPasswordLength").ToString()
                    objPasswordStrengthPolicy.RequiresUpperAndLowerCase = myReader("RequiresUpperAndLowerCase").ToString()
                    objPasswordStrengthPolicy.PasswordStrengthPolicyID = myReader("PasswordStrengthPolicyID").ToString()
                    objPasswordStrengthPolicy.CalculationWeightings = myReader("CalculationWeightings").ToString()
                    objPasswordStrengthPolicy.PasswordStrengthCompliance = myReader("PasswordStrengthCompliance").ToString()
                    objPasswordStrengthPolicy.ComplianceMandatory = myReader("ComplianceMandatory").ToString()


                    PasswordStrengthPolicyList.Add(objPasswordStrengthPolicy)

                End While
            End If

            myReader.Dispose()

        End Using

        Return PasswordStrengthPolicyList

    End Function

    ''' <summary>
    ''' Returns "True" when the password counts as bad, otherwise an empty string. The mode depends
    ''' on SystemSettings.UseRegExMatchingBadPasswords.
    ''' </summary>
    Public Shared Function CheckForBadPasswords(badPasswordsArray As ArrayList, strPassword As String) As String

        Dim intBadPassword As String = ""

        ' Only the candidate is lowercased here; the list entries are handled per mode below.
        strPassword = LCase(strPassword)

        If SystemSettings.UseRegExMatchingBadPasswords = False Then

            ' Exact mode: ArrayList.IndexOf compares with Equals, which is case-sensitive, so an
            ' entry matches only if it is stored in lower case.
            If badPasswordsArray.IndexOf(strPassword) <> -1 Then intBadPassword = "True"

        Else

            ' loop through Arraylist, checking for substring's
            For Each strBadPassword As String In badPasswordsArray
                ' Substring mode lowercases both sides and uses plain containment; no regular
                ' expression is built. Example: "password" flags "MyPassword1". An empty entry
                ' would flag every password.
                If strPassword.Contains(LCase(strBadPassword)) Then
                    intBadPassword = "True"
                    ' Stops at the first hit, since one match is enough for the "True" result.
                    Exit For
                End If
            Next

        End If

        Return intBadPassword

    End Function

End Class
