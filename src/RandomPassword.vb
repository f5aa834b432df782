Imports System.Web.Http
Imports System.Net.Http
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Script.Serialization
Imports System.Text

Public Class RandomPassword

    Private Shared DEFAULT_MIN_PASSWORD_LENGTH As Integer = 8
    Private Shared DEFAULT_MAX_PASSWORD_LENGTH As Integer = 10

    ' define the set of characters that will be used to generate the random password
    Private Shared PASSWORD_CHARS_LCASE As String = "abcdefghijkmnpqrstuvwxyz"
    Private Shared PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
    Private Shared PASSWORD_CHARS_NUMERIC As String = "234567893"
    Private Shared PASSWORD_CHARS_SPECIALCHARS As String = ""
    Private Shared PASSWORD_CHARS_AMBIGUOUS_LCASE As String = "lo"
    Private Shared PASSWORD_CHARS_AMBIGUOUS_UCASE As String = "IO"
    Private Shared PASSWORD_CHARS_AMBIGUOUS_NUMERIC As String = "01"
    Private Shared ReadOnly GenerateLock As New Object()

    Public Shared Function Generate(ByVal IncludeAlphaSpecial As Boolean, ByVal IncludeWordPhrases As Boolean, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal lowerCaseChars As Boolean, ByVal upperCaseChars As Boolean, ByVal numericChars As Boolean, ByVal higherAlphaRatio As Boolean, ByVal ambiguousChars As Boolean, ByVal specialChars As Boolean, ByVal specialCharsText As String, ByVal bracketChars As Boolean, ByVal bracketCharsText As String, ByVal NumberOfWords As Integer, ByVal MaxWordLength As Integer, ByVal PrefixAppend As String, ByVal SeparateWords As String, ByVal PasswordListID As Integer, ByVal PG_ExcludeChars As String, ByVal GeneratePattern As Boolean, ByVal Pattern As String) As String
        Dim bResponse As String = ""
        Dim _SQL As String = ""

        Dim dtWordDictionary As DataTable = New DataTable

        ' Create the Columns for our word dictionary DataTable
        dtWordDictionary = New DataTable
        dtWordDictionary.Columns.Add("Word")

        SyncLock GenerateLock
        ' always reset these to our defaults before generating a password
        RandomPassword.DEFAULT_MIN_PASSWORD_LENGTH = 8
        RandomPassword.DEFAULT_MAX_PASSWORD_LENGTH = 10
        RandomPassword.PASSWORD_CHARS_LCASE = "abcdefghijkmnpqrstuvwxyz"
        RandomPassword.PASSWORD_CHARS_UCASE = "ABCDEFGHJKLMNPQRSTUVWXYZ"
        RandomPassword.PASSWORD_CHARS_NUMERIC = "234567893"
        RandomPassword.PASSWORD_CHARS_SPECIALCHARS = ""
        RandomPassword.PASSWORD_CHARS_AMBIGUOUS_LCASE = "lo"
        RandomPassword.PASSWORD_CHARS_AMBIGUOUS_UCASE = "IO"
        RandomPassword.PASSWORD_CHARS_AMBIGUOUS_NUMERIC = "01"

        RandomPassword.PASSWORD_CHARS_LCASE = "abcdefghijkmnpqrstuvwxyz"
        RandomPassword.PASSWORD_CHARS_UCASE = "ABCDEFGHJKLMNPQRSTUVWXYZ"
        If bracketChars Then
            RandomPassword.PASSWORD_CHARS_SPECIALCHARS = specialCharsText & bracketCharsText
        Else
            RandomPassword.PASSWORD_CHARS_SPECIALCHARS = specialCharsText
        End If

        ' Remove any excluded characters that have been specified for usage when generating passwords
        For Each _char As String In If(PG_ExcludeChars, "")
            Dim num As Integer

            If Int32.TryParse(_char, num) Then
                ' Excluded character is a number
                RandomPassword.PASSWORD_CHARS_NUMERIC = RandomPassword.PASSWORD_CHARS_NUMERIC.Replace(_char, "")
            ElseIf _char <> _char.ToLower Then
                ' Excluded character is an uppercase alpha
                RandomPassword.PASSWORD_CHARS_UCASE = RandomPassword.PASSWORD_CHARS_UCASE.Replace(_char, "")
            ElseIf _char <> _char.ToUpper Then
                ' Excluded character is a lowercase alpha
                RandomPassword.PASSWORD_CHARS_LCASE = RandomPassword.PASSWORD_CHARS_LCASE.Replace(_char, "")
            Else
                ' Excluded character is a symbol
                RandomPassword.PASSWORD_CHARS_SPECIALCHARS = If(RandomPassword.PASSWORD_CHARS_SPECIALCHARS, "").Replace(_char, "")
                specialCharsText = If(specialCharsText, "").Replace(_char, "")
                bracketCharsText = If(bracketCharsText, "").Replace(_char, "")
            End If
        Next

        If IncludeWordPhrases = True Then

            ' Get our list of words and pharses that will be used to generate a random passphrase
            Using _SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                _SQLConnection.Open()

                _SQL = "SELECT * "
                _SQL += "FROM [WordDictionary] "
                _SQL += "WHERE Len(Word) <= " & MaxWordLength

                Dim command2 As SqlCommand = New SqlCommand(_SQL, _SQLConnection)
                Dim dataReader2 As SqlDataReader = command2.ExecuteReader

                If dataReader2.HasRows Then
                    While dataReader2.Read()
                        dtWordDictionary.Rows.Add(dataReader2("Word"))
                    End While
                End If

                dataReader2.Dispose()

            End Using
        End If

        If PasswordListID = 0 Then

            If GeneratePattern Then

                Dim PasswordPattern As String = ""

                For Each charType In Pattern.ToCharArray()
                    If charType = "l" Then
                        PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("l")
                    End If

                    If charType = "u" Then
                        PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("u")
                    End If

                    If charType = "n" Then
                        PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("n")
                    End If

                    If charType = "s" Then
                        PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("s")
                    End If
                Next

                bResponse = PasswordPattern

            Else

                bResponse = GeneratePassword(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, dtWordDictionary)

            End If

        Else
            ' We need to attempt to generate a compliant password
            Dim _RetryCount As Integer = 0
            Dim RetryCount As Short = SystemSettings.PasswordGenComplianceRetries
            Dim _PasswordStrengthPolicy As List(Of PasswordStrengthPolicy) = New List(Of PasswordStrengthPolicy)()
            _PasswordStrengthPolicy = Common.QueryPasswordStrengthPolicyByPasswordListID(PasswordListID)
            Dim _MinPwdStrengthScore As Integer = _PasswordStrengthPolicy(0).PasswordStrengthCompliance

            For _RetryCount = 0 To RetryCount ' Initially this loop will only iterate once, but if a compliant password is not found, it will retry again for another configured amount from the "System Settings" page
                If GeneratePattern Then

                    Dim PasswordPattern As String = ""

                    For Each charType In Pattern.ToCharArray()
                        If charType = "l" Then
                            PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("l")
                        End If

                        If charType = "u" Then
                            PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("u")
                        End If

                        If charType = "n" Then
                            PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("n")
                        End If

                        If charType = "s" Then
                            PasswordPattern = PasswordPattern + GeneratePasswordFromPattern("s")
                        End If
                    Next

                    bResponse = PasswordPattern

                Else
                    bResponse = GeneratePassword(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, dtWordDictionary)
                End If

                ' Check the strength of the newly generated password. If we have found a password that is compliant, break out of the loop
                If Common.GetPasswordStrength(bResponse, _PasswordStrengthPolicy(0).CalculationWeightings, _PasswordStrengthPolicy(0).PreferredPasswordLength, _PasswordStrengthPolicy(0).MinimumLowerCaseCharacters, _PasswordStrengthPolicy(0).MinimumNumericCharacters, _PasswordStrengthPolicy(0).MinimumSymbolCharacters, _PasswordStrengthPolicy(0).MinimumUpperCaseCharacters, _PasswordStrengthPolicy(0).RequiresUpperAndLowerCase) >= _MinPwdStrengthScore Then
                    Exit For
                End If
            Next
        End If

        ' Make sure the datatable is cleared out, so that the next time the code runs, we are not adding duplicate values to this
        dtWordDictionary = Nothing
        End SyncLock

        Return bResponse
    End Function

    ' Generates and returns a random password
    Public Shared Function GeneratePassword(ByVal IncludeAlphaSpecial As Boolean, ByVal IncludeWordPhrases As Boolean, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal lowerCaseChars As Boolean, ByVal upperCaseChars As Boolean, ByVal numericChars As Boolean, ByVal higherAlphaRatio As Boolean, ByVal ambiguousChars As Boolean, ByVal specialChars As Boolean, ByVal specialCharsText As String, ByVal bracketChars As Boolean, ByVal bracketCharsText As String, ByVal NumberOfWords As Integer, ByVal MaxWordLength As Integer, ByVal PrefixAppend As String, ByVal SeparateWords As String, ByVal WordDictionaryDataTable As DataTable) As String
        Dim _chars As String = ""
        Dim randomPhrase As String = ""
        Dim prefixWord As String = ""
        Dim newPassword As String = ""
        Dim randomChars As Char() = Nothing

        If IncludeAlphaSpecial = True Then

            ' Cannot do much, if no parameters have been defined correctly
            If (minLength <= 0 Or maxLength <= 0 Or minLength > maxLength) Then
                Return ""
            End If

            ' Build the set of characters from which we will be choosing the random password. 
            ' Start with the set of lower-case chars

            If lowerCaseChars Then
                _chars &= PASSWORD_CHARS_LCASE
            End If

            ' add upper-case chars
            If upperCaseChars Then
                _chars &= PASSWORD_CHARS_UCASE
            End If

            ' add numeric chars
            If numericChars Then
                _chars &= PASSWORD_CHARS_NUMERIC
            End If

            ' add ambiguous chars
            If ambiguousChars Then
                If lowerCaseChars Then _chars &= PASSWORD_CHARS_AMBIGUOUS_LCASE
                If upperCaseChars Then _chars &= PASSWORD_CHARS_AMBIGUOUS_UCASE
                If numericChars Then _chars &= PASSWORD_CHARS_AMBIGUOUS_NUMERIC
            End If

            ' add special chars

            If specialChars Then
                _chars &= specialCharsText
            End If

            If bracketChars Then
                _chars &= bracketCharsText
            End If

            ' Use higher ratio of alpha chars to non-alpha chars in generated password without excluding the other sets of characters
            If higherAlphaRatio Then
                If lowerCaseChars Then _chars &= PASSWORD_CHARS_LCASE
                If upperCaseChars Then _chars &= PASSWORD_CHARS_UCASE
                If numericChars Then _chars &= PASSWORD_CHARS_NUMERIC
            End If

            If _chars.Length = 0 Then
                Return ""
            End If

            ' create a local char array containing the chosen set of chars
            Dim charset As Char()() = New Char()() {_chars.ToCharArray()}

            ' holds at any moment, how many characters have not been processed 
            ' for the generated password
            Dim leftGroupsOrder As Integer() = New Integer(charset.Length - 1) {}

            ' initializes left groups.
            ' at the beginning, all groups [charsets] are available

            For i As Integer = 0 To leftGroupsOrder.Length - 1
                leftGroupsOrder(i) = charset(i).Length
            Next i

            ' stores the index of chars sets that are still available for the coming extraction process
            Dim availableCharGroups As Integer() = New Integer(charset.Length - 1) {}

            ' initializes available groups

            For i As Integer = 0 To availableCharGroups.Length - 1
                availableCharGroups(i) = i
            Next i

            ' this is where we hold the extracted characters

            If minLength < maxLength Then
                randomChars = New [Char](GetSecureRandomNumber(minLength - 1, maxLength)) {}
            Else
                randomChars = New [Char](minLength - 1) {}
            End If

            Dim crtLeftGroupsNumber As Integer = availableCharGroups.Length - 1

            Dim k As Integer, s As Integer, m As Integer, n As Integer
            For i As Integer = 0 To randomChars.Length - 1

                If crtLeftGroupsNumber = 0 Then
                    m = 0
                Else
                    m = GetSecureRandomNumber(0, crtLeftGroupsNumber)
                End If

                n = availableCharGroups(m)

                s = leftGroupsOrder(n) - 1

                If s = 0 Then
                    k = 0
                Else
                    k = GetSecureRandomNumber(0, s + 1)
                End If

                randomChars(i) = charset(n)(k)

                If s = 0 Then
                    leftGroupsOrder(n) = charset(n).Length
                Else
                    If s <> k Then
                        Dim temp As Char = charset(n)(s)
                        charset(n)(s) = charset(n)(k)
                        charset(n)(k) = temp
                    End If

                    leftGroupsOrder(n) -= 1
                End If

                If crtLeftGroupsNumber = 0 Then
                    crtLeftGroupsNumber = availableCharGroups.Length - 1
                Else
                    If crtLeftGroupsNumber <> m Then
                        Dim temp As Integer = availableCharGroups(crtLeftGroupsNumber)
                        availableCharGroups(crtLeftGroupsNumber) = availableCharGroups(m)
                        availableCharGroups(m) = temp
                    End If

                    crtLeftGroupsNumber -= 1
                End If
            Next i

            ' Convert password characters into a String and return the result.

            newPassword = New [String](randomChars)

        End If

        ' WORD DICTIONARY

        If IncludeWordPhrases = True Then
            If PrefixAppend = "A" And IncludeAlphaSpecial = True Then
                If SeparateWords = "D" Then
                    prefixWord = "-"
                ElseIf SeparateWords = "S" Then
                    prefixWord = " "
                Else
                    prefixWord = ""
                End If
            End If

            ' Loop through our $NumberOfWords variable and get random words from the password database for those iterations 
            Dim WordCount As Integer = 1
            For Each rowCurrent As DataRow In WordDictionaryDataTable.AsEnumerable.OrderBy(Function(r) Guid.NewGuid)
                prefixWord = prefixWord & rowCurrent(0).ToString

                If SeparateWords = "D" Then
                    prefixWord = prefixWord & "-"
                ElseIf SeparateWords = "S" Then
                    prefixWord = prefixWord & " "
                Else
                    prefixWord = prefixWord & ""
                End If

                If WordCount = NumberOfWords Then
                    Exit For
                End If

                WordCount += 1
            Next

            ' Need to now prefix or append this to the new password, based on the $PrefixAppend parameter being passed to this function
            Select Case PrefixAppend
                Case "P"
                    ' prefix
                    randomPhrase = prefixWord & newPassword
                Case "A"
                    ' append
                    randomPhrase = newPassword & prefixWord
                Case "I"
                    ' Insert

                    ' Can only insert, if we are dealing with a phrase that is not split or separated in any way
                    Dim CharIndex As Integer = 0
                    Dim leftString As String = ""
                    Dim rightString As String = ""
                    Dim strLength As Integer = 0

                    strLength = Len(newPassword)

                    If strLength > 0 Then
                        ' Determine Random Characters Within Sequence 
                        CharIndex = (From i As Integer In Enumerable.Range(1, strLength) Order By Guid.NewGuid()).First()

                        ' Choose The First Part Of The String Starting At Character 1 With Length of CharIndex
                        leftString = Left(newPassword, CharIndex)

                        ' Choose The Right Part Of The String Starting At Random Character Within String and Include The Remainder Of The String
                        rightString = Mid(newPassword, CharIndex + 1, strLength - CharIndex)

                        If SeparateWords = "N" Then
                            randomPhrase = leftString & prefixWord & rightString
                        ElseIf SeparateWords = "S" Then
                            randomPhrase = leftString & " " & prefixWord & rightString
                        Else
                            randomPhrase = leftString & "-" & prefixWord & rightString
                        End If
                    Else
                        randomPhrase = prefixWord
                    End If
            End Select

        Else
            randomPhrase = newPassword
        End If

        ' remove illegal characters at the start and end of our password string
        Dim Charsz As Char() = {"-"c, " "c}
        randomPhrase = randomPhrase.TrimStart(Charsz)
        randomPhrase = randomPhrase.TrimEnd(Charsz)

        Return randomPhrase

    End Function

    Public Shared Function GeneratePasswordFromPattern(ByVal PatternType As String) As String
        Dim _chars As String = ""
        Dim randomChars As Char() = Nothing

        If PatternType = "l" Then
            _chars = PASSWORD_CHARS_LCASE
        End If

        If PatternType = "u" Then
            _chars = PASSWORD_CHARS_UCASE
        End If

        If PatternType = "n" Then
            _chars = PASSWORD_CHARS_NUMERIC
        End If

        If PatternType = "s" Then
            _chars = PASSWORD_CHARS_SPECIALCHARS
        End If

        ' a character type with no characters to draw from (none given, or all excluded) adds nothing
        If _chars = "" Then Return ""

        ' create a local char array containing the chosen set of chars
        Dim charset As Char()() = New Char()() {_chars.ToCharArray()}

        ' holds at any moment, how many characters have not been processed 
        ' for the generated password
        Dim leftGroupsOrder As Integer() = New Integer(charset.Length - 1) {}

        ' initializes left groups.
        ' at the beginning, all groups [charsets] are available

        For i As Integer = 0 To leftGroupsOrder.Length - 1
            leftGroupsOrder(i) = charset(i).Length
        Next i

        ' stores the index of chars sets that are still available for the coming extraction process
        Dim availableCharGroups As Integer() = New Integer(charset.Length - 1) {}

        ' initializes available groups

        For i As Integer = 0 To availableCharGroups.Length - 1
            availableCharGroups(i) = i
        Next i

        ' this is where we hold the extracted characters

        randomChars = New [Char](0) {}

        Dim crtLeftGroupsNumber As Integer = availableCharGroups.Length - 1

        Dim k As Integer, s As Integer, m As Integer, n As Integer
        For i As Integer = 0 To randomChars.Length - 1

            If crtLeftGroupsNumber = 0 Then
                m = 0
            Else
                m = GetSecureRandomNumber(0, crtLeftGroupsNumber)
            End If

            n = availableCharGroups(m)

            s = leftGroupsOrder(n) - 1

            If s = 0 Then
                k = 0
            Else
                k = GetSecureRandomNumber(0, s + 1)
            End If

            randomChars(i) = charset(n)(k)

            If s = 0 Then
                leftGroupsOrder(n) = charset(n).Length
            Else
                If s <> k Then
                    Dim temp As Char = charset(n)(s)
                    charset(n)(s) = charset(n)(k)
                    charset(n)(k) = temp
                End If

                leftGroupsOrder(n) -= 1
            End If

            If crtLeftGroupsNumber = 0 Then
                crtLeftGroupsNumber = availableCharGroups.Length - 1
            Else
                If crtLeftGroupsNumber <> m Then
                    Dim temp As Integer = availableCharGroups(crtLeftGroupsNumber)
                    availableCharGroups(crtLeftGroupsNumber) = availableCharGroups(m)
                    availableCharGroups(m) = temp
                End If

                crtLeftGroupsNumber -= 1
            End If
        Next i

        ' Convert password characters into a String and return the result.
        Return New [String](randomChars)
    End Function

    ' Returns a cryptographically strong random number that is greater than or equal to minValue and less than maxValue
    Private Shared Function GetSecureRandomNumber(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If maxValue <= minValue Then
            Return minValue
        End If

        Dim range As Long = CLng(maxValue) - minValue
        Dim limit As Long = (4294967296L \ range) * range
        Dim randomBytes As Byte() = New Byte(3) {}
        Dim value As Long

        Using rngCrypto As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Do
                rngCrypto.GetBytes(randomBytes)
                value = BitConverter.ToUInt32(randomBytes, 0)
            Loop While value >= limit
        End Using

        Return CInt(minValue + (value Mod range))
    End Function

End Class
