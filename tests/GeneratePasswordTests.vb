Imports Newtonsoft.Json.Linq

''' <summary>
''' Generating random passwords through api/GeneratePassword and api/GeneratePasswordWebTier, on
''' generators, words and user settings that each test writes through the SQL Server stand-in.
''' </summary>
Public Class GeneratePasswordTests
    Private Const Lower As String = "abcdefghijkmnpqrstuvwxyz"
    Private Const Upper As String = "ABCDEFGHJKLMNPQRSTUVWXYZ"
    Private Const Digits As String = "23456789"

    ''' <summary>Sets the system-wide Password Generator API key for the body, then puts the old one back.</summary>
    Private Shared Sub WithGeneratorKey(body As Action(Of Dictionary(Of String, String)))
        ' The stored value is read as it is, so a NULL setting comes back as DBNull.Value; the
        ' Finally block turns that into Nothing before writing it back.
        Dim oldKey = Api.Exec("SELECT PasswordGeneratorAPIKey FROM [SystemSettings]")
        ' A fresh key on each call, "gen" plus 32 hex digits, so no test passes on a key another
        ' test left behind.
        Dim key = "gen" & Guid.NewGuid().ToString("N")
        ' The setting holds the AES encryption of the key, while callers send the plain key in the
        ' APIKey header.
        Api.Exec("UPDATE [SystemSettings] SET PasswordGeneratorAPIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt(key))
        Try
            ' The body receives a ready header dictionary to pass to Api.Send; an assertion
            ' failing inside it still reaches the Finally block.
            body(New Dictionary(Of String, String) From {{"APIKey", key}})
        Finally
            ' Restoring in Finally keeps a failed test from leaving its temporary key as the
            ' system-wide one for the tests that follow.
            Api.Exec("UPDATE [SystemSettings] SET PasswordGeneratorAPIKey = @k", "@k", If(oldKey Is DBNull.Value, Nothing, oldKey))
        End Try
    End Sub

    ''' <summary>Writes a PasswordGenerators row from name/value pairs of its PG_ columns and returns its id.</summary>
    Private Shared Function AddGenerator(ParamArray columnValues() As Object) As Integer
        ' The defaults describe a 12-character password of lower, upper and numeric characters
        ' with every other option off. Callers override only the columns a test cares about. Every
        ' key becomes both a column name and a parameter name in the insert.
        Dim settings As New Dictionary(Of String, Object) From {
            {"PG_IncludeAlphaSpecial", True}, {"PG_IncludeWordPhrases", False}, {"PG_MinLength", 12}, {"PG_MaxLength", 12},
            {"PG_LowerCaseChars", True}, {"PG_UpperCaseChars", True}, {"PG_NumericChars", True}, {"PG_HigherAlphaRatio", False},
            {"PG_AmbiguousChars", False}, {"PG_SpecialChars", False}, {"PG_SpecialCharsText", ""}, {"PG_BracketChars", False},
            {"PG_BracketCharsText", ""}, {"PG_NumberOfWords", 0}, {"PG_MaximumWordLength", 0}, {"PG_PrefixAppendWords", ""},
            {"PG_SeparateWordsWith", ""}, {"PG_ExcludeChars", ""}, {"PG_GeneratePattern", False}, {"PG_Pattern", ""}}
        ' Arguments come as name/value pairs, so index i is a column and i + 1 its value:
        ' ("PG_MinLength", 16, "PG_MaxLength", 20) overwrites two defaults. An odd count makes the
        ' last i + 1 run past the array and throw. A name that is not among the defaults is added
        ' as a new column.
        For i = 0 To columnValues.Length - 1 Step 2
            settings(CStr(columnValues(i))) = columnValues(i + 1)
        Next
        ' A GUID-based name is unique, which lets the new row's identity be found again by name
        ' after the insert.
        Dim name = "gen-" & Guid.NewGuid().ToString("N")
        Dim args As New List(Of Object) From {"@GeneratorName", name}
        For Each s In settings
            args.Add("@" & s.Key) : args.Add(s.Value)
        Next
        ' The column list and the parameter list are both joined from settings.Keys, so they come
        ' out in the same order and each @name lines up with its column. args alternates each
        ' parameter name with its value, the shape Api.Exec takes.
        Api.Exec("INSERT INTO [PasswordGenerators] (GeneratorName, " & String.Join(", ", settings.Keys) & ") VALUES (@GeneratorName, @" & String.Join(", @", settings.Keys) & ")", args.ToArray())
        ' Reads the identity back through the unique name, since the insert itself returns
        ' nothing.
        Return CInt(Api.Exec("SELECT PasswordGeneratorID FROM [PasswordGenerators] WHERE GeneratorName = @n", "@n", name))
    End Function

    ''' <summary>
    ''' Accepts both response shapes: a JSON array of objects when several passwords come back, a
    ''' single object otherwise. It returns the Password field of each either way. Any status other
    ''' than 200 fails the test, with the body text as the message.
    ''' </summary>
    Private Shared Function Passwords(response As HttpResponseMessage) As List(Of String)
        Dim text = Api.Body(response)
        Assert.True(response.StatusCode = Net.HttpStatusCode.OK, text)
        Dim token = JToken.Parse(text)
        If token.Type = JTokenType.Array Then Return token.Select(Function(p) CStr(p("Password"))).ToList()
        Return New List(Of String) From {CStr(token("Password"))}
    End Function

    ''' <summary>
    ''' Audit rows are matched on the exact description "Failed API Call: " followed by the message.
    ''' Tests compare the count before and after a call, because other rows may already carry the
    ''' same text.
    ''' </summary>
    Private Shared Function FailedCalls(message As String) As Integer
        Return CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing] WHERE Activity = 'Failed API Call' AND Description = @d", "@d", "Failed API Call: " & message))
    End Function

    ''' <summary>
    ''' The length is checked inclusively against both bounds, then each character against the
    ''' allowed set. The password itself is the failure message, so a failure shows what was
    ''' generated.
    ''' </summary>
    Private Shared Sub AssertMadeOf(password As String, chars As String, minLength As Integer, maxLength As Integer)
        Assert.InRange(password.Length, minLength, maxLength)
        Assert.True(password.All(Function(c) chars.Contains(c)), password)
    End Sub

    <Fact>
    Public Sub GeneratePassword_DefaultQtyOptionsAndGenerators()
        ' The "qz" prefix keeps these words apart from other dictionary rows. "qzlongerthaneight"
        ' has 17 letters, more than the 9-letter maximum used below, so a correct word filter
        ' never picks it.
        Dim words = {"qzalpha", "qzbravo", "qzcharlie", "qzlongerthaneight"}
        For Each w In words
            Api.Exec("INSERT INTO [WordDictionary] (Word) VALUES (@w)", "@w", w)
        Next
        Dim upperDigits = AddGenerator("PG_MinLength", 16, "PG_MaxLength", 20, "PG_LowerCaseChars", False, "PG_ExcludeChars", "ABC234")
        ' Alpha characters off and word phrases on: three words of at most 9 letters. The test
        ' expects the separator value "D" to join them with dashes.
        Dim phrases = AddGenerator("PG_IncludeAlphaSpecial", False, "PG_IncludeWordPhrases", True, "PG_NumberOfWords", 3, "PG_MaximumWordLength", 9, "PG_PrefixAppendWords", "P", "PG_SeparateWordsWith", "D")
        ' The words of up to 9 letters (others' rows too, if any): never the long one.
        Dim shortWords = Api.Query("SELECT Word FROM [WordDictionary] WHERE LEN(Word) <= 9").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Word"))).ToList()
        ' Counted before any call, so the end of the test can show that generating passwords adds
        ' no audit row.
        Dim auditsBefore = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]"))
        Try
            WithGeneratorKey(
                Sub(key)
                    ' The default generator (row 1): 12 characters of lower, upper and numeric.
                    Dim one = Passwords(Api.Send("GET", "api/generatepassword", headers:=key))
                    ' Without Qty the endpoint returns exactly one password.
                    Assert.Single(one)
                    AssertMadeOf(one(0), Lower & Upper & Digits, 12, 12)

                    Dim three = Passwords(Api.Send("GET", "api/generatepassword?Qty=3", headers:=key))
                    ' Three distinct passwords out of three shows that each is generated
                    ' separately rather than repeated.
                    Assert.Equal(3, three.Distinct().Count())
                    three.ForEach(Sub(p) AssertMadeOf(p, Lower & Upper & Digits, 12, 12))

                    ' Explicit options: 6 lower-case characters but x, y, z, with two words appended, dash-separated.
                    Dim options = "IncludeAlphaSpecial=true&IncludeWordPhrases=true&minLength=6&maxLength=6&lowerCaseChars=true&upperCaseChars=false&numericChars=false" &
                        "&higherAlphaRatio=false&ambiguousChars=false&specialChars=false&specialCharsText=&bracketChars=false&bracketCharsText=&NumberOfWords=2" &
                        "&MaxWordLength=9&PrefixAppend=A&SeparateWords=D&ExcludeChars=xyz&GeneratePattern=false&Pattern="
                    ' Single fails the test unless exactly one password comes back.
                    Dim phrase = Passwords(Api.Send("GET", "api/generatepassword?" & options, headers:=key)).Single()
                    ' The characters come first and the two words after them, all joined by
                    ' dashes, so the split gives three parts.
                    Dim parts = phrase.Split("-"c)
                    Assert.Equal(3, parts.Length)
                    ' x, y and z are the last three letters of Lower, so replacing "xyz" leaves
                    ' exactly the 21 letters still allowed.
                    AssertMadeOf(parts(0), Lower.Replace("xyz", ""), 6, 6)
                    ' Each word must be a dictionary row of at most 9 letters, the MaxWordLength
                    ' given.
                    Assert.Contains(parts(1), shortWords)
                    Assert.Contains(parts(2), shortWords)
                    ' Qty combines with explicit options: four passwords come back.
                    Assert.Equal(4, Passwords(Api.Send("GET", "api/generatepassword?" & options & "&Qty=4", headers:=key)).Count)
                    ' The passwords of one call differ: 24 of one lower-case letter are the 24 letters.
                    Dim letters = Passwords(Api.Send("GET", "api/generatepassword?" & options.Replace("IncludeWordPhrases=true&minLength=6&maxLength=6", "IncludeWordPhrases=false&minLength=1&maxLength=1").Replace("ExcludeChars=xyz", "ExcludeChars=") & "&Qty=24", headers:=key))
                    Assert.Equal(Lower, String.Concat(letters.OrderBy(Function(c) c)))

                    ' A generator of 16 to 20 upper-case and numeric characters, without A, B, C, 2, 3, 4.
                    Dim five = Passwords(Api.Send("GET", "api/generatepassword?PasswordGeneratorID=" & upperDigits & "&Qty=5", headers:=key))
                    Assert.Equal(5, five.Count)
                    ' Upper without A, B and C, plus Digits without 2, 3 and 4: the set left after
                    ' the generator's exclusions.
                    five.ForEach(Sub(p) AssertMadeOf(p, "DEFGHJKLMNPQRSTUVWXYZ56789", 16, 20))

                    ' A generator of three dictionary words of up to 9 letters, prefixed, dash-separated.
                    Dim words3 = Passwords(Api.Send("GET", "api/generatepassword?PasswordGeneratorID=" & phrases, headers:=key)).Single().Split("-"c)
                    ' Three distinct parts shows that no word is picked twice within one password.
                    Assert.Equal(3, words3.Distinct().Count())
                    Assert.All(words3, Sub(w) Assert.Contains(w, shortWords))
                End Sub)
            ' Generating writes nothing: no audit row, the generators as they were.
            Assert.Equal(auditsBefore, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]")))
            ' PG_MinLength is still 16, so the generator row was only read, not rewritten.
            Assert.Equal(16, CInt(Api.Exec("SELECT PG_MinLength FROM [PasswordGenerators] WHERE PasswordGeneratorID = @id", "@id", upperDigits)))
        Finally
            ' Cleanup runs in Finally, so generator and word rows do not outlive a failed
            ' assertion.
            Api.Exec("DELETE FROM [PasswordGenerators] WHERE PasswordGeneratorID IN (@a, @b)", "@a", upperDigits, "@b", phrases)
            For Each w In words
                Api.Exec("DELETE FROM [WordDictionary] WHERE Word = @w", "@w", w)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub GeneratePasswordWebTier_ByGeneratorAndByUserSettings()
        ' The test expects pattern letters u, l, n and s to give an upper-case letter, a
        ' lower-case letter, a digit and a symbol. The symbol is drawn from the special text "!#"
        ' or the bracket text "[]", so "uullnns" gives seven characters.
        Dim pattern = AddGenerator("PG_GeneratePattern", True, "PG_Pattern", "uullnns", "PG_SpecialCharsText", "!#", "PG_BracketChars", True, "PG_BracketCharsText", "[]")
        ' There is no special text and brackets are off, so the "s" in "ulsn" has nothing to draw
        ' from and the password has three characters.
        Dim noSymbols = AddGenerator("PG_GeneratePattern", True, "PG_Pattern", "ulsn")
        ' A domain-style user name with its backslash, plus 12 hex digits to keep it unique.
        Dim user = "gendom\u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The user's own settings: 8 to 10 characters, upper case and digits off, special
        ' characters on with % and &. The test expects lower case plus those two symbols.
        Api.Exec("INSERT INTO [UserAccounts] (UserID, FirstName, Surname, PG_MinLength, PG_MaxLength, PG_UpperCaseChars, PG_NumericChars, PG_SpecialChars, PG_SpecialCharsText) VALUES (@u, 'Gen', 'User', 8, 10, 0, 0, 1, @s)", "@u", user, "@s", "%&")
        Dim auditsBefore = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]"))
        Try
            WithGeneratorKey(
                Sub(key)
                    ' GetRandomPassword(PasswordGeneratorID): upper, upper, lower, lower, number, number, special or bracket.
                    Dim p = Passwords(Api.Send("GET", "api/generatepasswordwebtier?PasswordGeneratorID=" & pattern, headers:=key)).Single()
                    ' Inside the character class the brackets are escaped, so the last position
                    ' allows !, #, [ and ].
                    Assert.Matches("^[" & Upper & "]{2}[" & Lower & "]{2}[" & Digits & "]{2}[!#\[\]]$", p)
                    ' A symbol in the pattern with no symbols to draw from adds nothing.
                    Assert.Matches("^[" & Upper & "][" & Lower & "][" & Digits & "]$", Passwords(Api.Send("GET", "api/generatepasswordwebtier?PasswordGeneratorID=" & noSymbols, headers:=key)).Single())

                    ' GetUserPassword(id): the user's own settings, the id's "-" standing for "\".
                    Dim own = Passwords(Api.Send("GET", "api/generatepasswordwebtier/" & user.Replace("\", "-"), headers:=key)).Single()
                    ' The length range and the character set come from the user row, not from the
                    ' default generator.
                    AssertMadeOf(own, Lower & "%&", 8, 10)
                    ' A user without a row gets the default generator.
                    AssertMadeOf(Passwords(Api.Send("GET", "api/generatepasswordwebtier/nobody-" & Guid.NewGuid().ToString("N"), headers:=key)).Single(), Lower & Upper & Digits, 12, 12)
                End Sub)
            Assert.Equal(auditsBefore, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]")))
            ' Still 8: reading the user's settings leaves the row unchanged.
            Assert.Equal(8, CInt(Api.Exec("SELECT PG_MinLength FROM [UserAccounts] WHERE UserID = @u", "@u", user)))
        Finally
            ' Cleanup in Finally removes both generators and the user, even after a failed
            ' assertion.
            Api.Exec("DELETE FROM [PasswordGenerators] WHERE PasswordGeneratorID IN (@id, @id2)", "@id", pattern, "@id2", noSymbols)
            Api.Exec("DELETE FROM [UserAccounts] WHERE UserID = @u", "@u", user)
        End Try
    End Sub
    <Fact>
    Public Sub ApiKey_HeaderOrQueryString_WebTierHeaderOnly()
        ' Saved raw, so the Finally below can write back whatever value was there, NULL included.
        Dim preventBefore = Api.Exec("SELECT PreventAPIKeyQS FROM [SystemSettings]")
        WithGeneratorKey(
            Sub(key)
                ' There are two distinct messages: this one for a request with no key, the next
                ' for a key that does not match.
                Dim missing = "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct."
                Dim wrong = "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct."
                ' Prefixing "not" guarantees the wrong key differs from the real one, while the
                ' header stays present.
                Dim wrongKey As New Dictionary(Of String, String) From {{"APIKey", "not" & key("APIKey")}}
                Dim auditsBefore = CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]"))
                ' All three routes (the generator endpoint and both web-tier forms) must refuse
                ' both cases with 401 and the matching message.
                For Each url In {"api/generatepassword", "api/generatepasswordwebtier?PasswordGeneratorID=1", "api/generatepasswordwebtier/nobody"}
                    Dim r = Api.Send("GET", url)
                    Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)
                    Assert.Contains(missing, Api.Body(r))
                    r = Api.Send("GET", url, headers:=wrongKey)
                    Assert.Equal(Net.HttpStatusCode.Unauthorized, r.StatusCode)
                    Assert.Contains(wrong, Api.Body(r))
                Next
                ' The web tier takes the key from the header only.
                Assert.Equal(Net.HttpStatusCode.Unauthorized, Api.Send("GET", "api/generatepasswordwebtier?PasswordGeneratorID=1&APIKey=" & key("APIKey")).StatusCode)
                ' An unknown key is refused without an audit row.
                Assert.Equal(auditsBefore, CInt(Api.Exec("SELECT COUNT(*) FROM [Auditing]")))

                ' api/GeneratePassword also takes the key from the query string, unless PreventAPIKeyQS is set.
                Assert.Single(Passwords(Api.Send("GET", "api/generatepassword?APIKey=" & key("APIKey"))))
                ' Counted before the flag is set, so exactly one new audit row can be tied to the
                ' refused call.
                Dim prevented = "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."
                Dim preventedBefore = FailedCalls(prevented)
                ' The flag is changed inside WithGeneratorKey, so the generator key is still valid
                ' here. The inner Finally restores the saved flag before the outer one restores
                ' the key.
                Api.Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = 1")
                Try
                    ' The same valid key, now in the query string, is refused with 403 although it
                    ' is correct.
                    Dim r = Api.Send("GET", "api/generatepassword?Qty=2&APIKey=" & key("APIKey"))
                    Assert.Equal(Net.HttpStatusCode.Forbidden, r.StatusCode)
                    Assert.Contains(prevented, Api.Body(r))
                    ' Unlike an unknown key, this refusal is audited: one more row with the
                    ' prevented message.
                    Assert.Equal(preventedBefore + 1, FailedCalls(prevented))
                    ' The header path still works while the flag is set, and Qty still applies.
                    Assert.Equal(2, Passwords(Api.Send("GET", "api/generatepassword?Qty=2", headers:=key)).Count)
                Finally
                    Api.Exec("UPDATE [SystemSettings] SET PreventAPIKeyQS = @p", "@p", preventBefore)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub QuantityAndGenerator_OutOfRangeRefused()
        ' The exact refusal text for any quantity that is not a positive integer.
        Dim positive = "Must specify a positive Integer for the Quantity of passwords you would like to generate."
        ' The highest id plus 1000 has no row, which gives an id that must be refused.
        Dim unknownId = CInt(Api.Exec("SELECT MAX(PasswordGeneratorID) FROM [PasswordGenerators]")) + 1000
        ' The expected text embeds the id; with a highest id of 42 it reads "... value of 1042.".
        Dim notFound = String.Format("No records where found for the PasswordGeneratorID value of {0}.", unknownId)
        ' Explicit options with ExcludeChars=l, used to show that the quantity check applies on
        ' this path as well.
        Dim options = "IncludeAlphaSpecial=true&IncludeWordPhrases=false&minLength=8&maxLength=8&lowerCaseChars=true&upperCaseChars=true&numericChars=true" &
            "&higherAlphaRatio=false&ambiguousChars=false&specialChars=false&specialCharsText=&bracketChars=false&bracketCharsText=&NumberOfWords=0" &
            "&MaxWordLength=0&PrefixAppend=&SeparateWords=&ExcludeChars=l&GeneratePattern=false&Pattern="
        WithGeneratorKey(
            Sub(key)
                Dim positiveBefore = FailedCalls(positive)
                ' Zero, negative, non-numeric and empty quantities, on the default path, with a
                ' generator id and with explicit options: each must be refused.
                Dim refused = {"api/generatepassword?Qty=0", "api/generatepassword?Qty=-2", "api/generatepassword?Qty=abc", "api/generatepassword?Qty=",
                               "api/generatepassword?PasswordGeneratorID=1&Qty=0", "api/generatepassword?" & options & "&Qty=0"}
                For Each url In refused
                    Dim r = Api.Send("GET", url, headers:=key)
                    Assert.Equal(Net.HttpStatusCode.BadRequest, r.StatusCode)
                    Assert.Contains(positive, Api.Body(r))
                Next
                ' Each refused call adds one audit row, six in all.
                Assert.Equal(positiveBefore + refused.Length, FailedCalls(positive))

                ' A sign or a zero fraction still reads as a positive integer.
                Assert.Equal(2, Passwords(Api.Send("GET", "api/generatepassword?Qty=%2B2", headers:=key)).Count)
                ' "2.0" also reads as 2, as does "%2B2", which is "+2" URL-encoded.
                Assert.Equal(2, Passwords(Api.Send("GET", "api/generatepassword?Qty=2.0", headers:=key)).Count)

                ' A generator id that has no row is refused; 0 reads as the default generator 1.
                Dim notFoundBefore = FailedCalls(notFound)
                ' Both endpoints refuse the unknown generator id with 404 and the same message.
                For Each url In {"api/generatepassword?PasswordGeneratorID=" & unknownId, "api/generatepasswordwebtier?PasswordGeneratorID=" & unknownId}
                    Dim r = Api.Send("GET", url, headers:=key)
                    Assert.Equal(Net.HttpStatusCode.NotFound, r.StatusCode)
                    Assert.Contains(notFound, Api.Body(r))
                Next
                ' Each refusal is audited: two more rows.
                Assert.Equal(notFoundBefore + 2, FailedCalls(notFound))
                ' Id 0 gives the default generator's 12 characters of lower case, upper case and
                ' digits.
                AssertMadeOf(Passwords(Api.Send("GET", "api/generatepassword?PasswordGeneratorID=0", headers:=key)).Single(), Lower & Upper & Digits, 12, 12)
            End Sub)
    End Sub
    <Fact>
    Public Sub CharacterSetsAndWordPlacement()
        WithGeneratorKey(
            Sub(key)
                ' Nothing excluded: Web API binds the empty ExcludeChars as Nothing.
                Dim generate = Function(options As String) Passwords(Api.Send("GET", "api/generatepassword?" & options & "&higherAlphaRatio=false&ExcludeChars=&GeneratePattern=false&Pattern=", headers:=key)).Single()
                ' Each character is drawn once before any repeats, so a password as long as the set holds all of it:
                ' lower case with the ambiguous l and o, the special and the bracket characters.
                Dim all = Lower & "lo" & "!@" & "()"
                ' all has 24 + 2 + 2 + 2 = 30 characters, and the minimum and maximum are both 30.
                ' With ambiguousChars on, l and o join the lower-case set.
                Dim p = generate("IncludeAlphaSpecial=true&IncludeWordPhrases=false&minLength=" & all.Length & "&maxLength=" & all.Length &
                                 "&lowerCaseChars=true&upperCaseChars=false&numericChars=false&ambiguousChars=true&specialChars=true&specialCharsText=!@" &
                                 "&bracketChars=true&bracketCharsText=()&NumberOfWords=0&MaxWordLength=0&PrefixAppend=&SeparateWords=")
                ' Comparing the sorted sequences shows each of the 30 characters appears exactly
                ' once, whatever the order.
                Assert.Equal(all.OrderBy(Function(c) c), p.OrderBy(Function(c) c))
                ' Excluded symbols leave the special and the bracket characters: "!" and ")" twice each.
                p = Passwords(Api.Send("GET", "api/generatepassword?IncludeAlphaSpecial=true&IncludeWordPhrases=false&minLength=4&maxLength=4&lowerCaseChars=false&upperCaseChars=false&numericChars=false&higherAlphaRatio=false" &
                                   "&ambiguousChars=false&specialChars=true&specialCharsText=!@&bracketChars=true&bracketCharsText=()&NumberOfWords=0&MaxWordLength=0&PrefixAppend=&SeparateWords=&ExcludeChars=@(&GeneratePattern=false&Pattern=", headers:=key)).Single()
                ' Sorting puts "!" before ")" by character code, so four characters give "!!))"
                ' only when both remaining symbols appear twice.
                Assert.Equal("!!))", String.Concat(p.OrderBy(Function(c) c)))

                ' Words only (the alpha part off), space-separated, the trailing space trimmed.
                Dim dictionary = Api.Query("SELECT Word FROM [WordDictionary] WHERE LEN(Word) <= 8").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Word"))).ToList()
                ' Alpha off and lengths 0, two words of at most 8 letters. The test expects
                ' PrefixAppend P with SeparateWords S to give two words split by one space.
                p = generate("IncludeAlphaSpecial=false&IncludeWordPhrases=true&minLength=0&maxLength=0&lowerCaseChars=false&upperCaseChars=false&numericChars=false" &
                             "&ambiguousChars=false&specialChars=false&specialCharsText=&bracketChars=false&bracketCharsText=&NumberOfWords=2&MaxWordLength=8&PrefixAppend=P&SeparateWords=S")
                ' Splitting gives exactly two parts only if the trailing space is gone; a kept
                ' space would add an empty third part.
                Dim parts = p.Split(" "c)
                Assert.Equal(2, parts.Length)
                Assert.All(parts, Sub(w) Assert.Contains(w, dictionary))

                ' One word inserted, unseparated, somewhere inside 8 upper-case characters.
                p = generate("IncludeAlphaSpecial=true&IncludeWordPhrases=true&minLength=8&maxLength=8&lowerCaseChars=false&upperCaseChars=true&numericChars=false" &
                             "&ambiguousChars=false&specialChars=false&specialCharsText=&bracketChars=false&bracketCharsText=&NumberOfWords=1&MaxWordLength=8&PrefixAppend=I&SeparateWords=N")
                ' Lower case is off for the characters, so the first run of a to z is the whole
                ' inserted word.
                Dim word = Text.RegularExpressions.Regex.Match(p, "[a-z]+").Value
                Assert.Contains(word, dictionary)
                ' Removing the word must leave exactly the 8 upper-case characters.
                AssertMadeOf(p.Replace(word, ""), Upper, 8, 8)
                ' The word is not at the start, which tells insertion apart from prefix placement.
                Assert.False(p.StartsWith(word), p)
            End Sub)
    End Sub
End Class
