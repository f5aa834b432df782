Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Web API controller that generates passwords over GET. Web API picks among these overloads by
''' which query-string parameter names a request supplies. Each overload runs the same gates in the
''' same order: anonymous-API switch, maintenance mode, key-in-query-string rule, allowed IP ranges,
''' then the generator API key.
''' </summary>
Public Class GeneratePasswordController
    Inherits System.Web.Http.ApiController
    ' NO LONGER NEED PUT / POST / DELETE Methods
    ' EAch of the HttpGet methods added below, contain an optional APIKey parameter. This is now deprecated, but still working
    ' However if the "Prevent API Key in QS" has been selected, API will only accept APIKey in the header

    ' Default Get
    Public Function GetRandomPassword(Optional ByVal APIKey As String = "") As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        ' Each gate reads a flag from SystemSettings and passes a status code and message to
        ' Common.ShowHttpResponseMessage. Nothing in this method returns early, so stopping the
        ' request is left to that call.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        ' `And` evaluates both operands, without short-circuiting. The rule only applies when
        ' APIKey is non-empty, which means the key arrived through the query string, because a
        ' header value does not bind to this parameter.
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        ' A query-string key takes precedence over the header. When APIKey is non-empty the header
        ' is never read, so a request carrying both is judged only on the query-string value.
        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            ' Without a query-string key the APIKey header is required. These Unauthorized calls
            ' pass False as the last argument, while the Forbidden gates above pass True.
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            ' Only the first value of a repeated APIKey header is compared.
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' The configured key is turned into text with ToString and compared with the supplied key
        ' as strings, so the supplied value must match that text form exactly.
        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' Like the PasswordGeneratorID calls further down, this asks Common for generator 1 with a
        ' quantity of 1.
        Return Common.GetRandomPassword(1, 1, 0)
    End Function

    ' Get specifying the Quantity of passwords to generate
    Public Function GetRandomPassword(ByVal Qty As String, Optional ByVal APIKey As String = "") As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        ' The gate sequence is the same as in the default overload; only the quantity handed to
        ' Common differs.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' Qty is passed exactly as received from the query string. This method does not apply the
        ' regex check that the custom-options quantity overload uses.
        Return Common.GetRandomPassword(1, Qty, 0)
    End Function

    ' Get specifying custom options for generating the passwords
    Public Function GetRandomPassword(ByVal IncludeAlphaSpecial As Boolean, ByVal IncludeWordPhrases As Boolean, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal lowerCaseChars As Boolean, ByVal upperCaseChars As Boolean, ByVal numericChars As Boolean, ByVal higherAlphaRatio As Boolean, ByVal ambiguousChars As Boolean, ByVal specialChars As Boolean, ByVal specialCharsText As String, _
                                      ByVal bracketChars As Boolean, ByVal bracketCharsText As String, ByVal NumberOfWords As Integer, ByVal MaxWordLength As Integer, ByVal PrefixAppend As String, ByVal SeparateWords As String, ByVal ExcludeChars As String, ByVal GeneratePattern As Boolean, ByVal Pattern As String, Optional ByVal APIKey As String = "") As GeneratePassword
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' This parameter set returns a single GeneratePassword object rather than a sequence,
        ' unlike every other overload here.
        Dim p As New GeneratePassword
        With p
            ' All options are forwarded to RandomPassword.Generate by position, with a literal 0
            ' between SeparateWords and ExcludeChars. Any change to this argument list must keep
            ' every slot aligned with Generate's signature.
            .Password = RandomPassword.Generate(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, 0, ExcludeChars, GeneratePattern, Pattern)
        End With

        Return p

    End Function

    ' Get specifying custom options for generating the passwords
    Public Function GetRandomPassword(ByVal IncludeAlphaSpecial As Boolean, ByVal IncludeWordPhrases As Boolean, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal lowerCaseChars As Boolean, ByVal upperCaseChars As Boolean, ByVal numericChars As Boolean, ByVal higherAlphaRatio As Boolean, ByVal ambiguousChars As Boolean, ByVal specialChars As Boolean, ByVal specialCharsText As String, _
                                      ByVal bracketChars As Boolean, ByVal bracketCharsText As String, ByVal NumberOfWords As Integer, ByVal MaxWordLength As Integer, ByVal PrefixAppend As String, ByVal SeparateWords As String, ByVal ExcludeChars As String, ByVal GeneratePattern As Boolean, ByVal Pattern As String, ByVal Qty As String, Optional ByVal APIKey As String = "") As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        ' This overload takes the same options as the one above plus Qty. It generates a batch and
        ' rejects passwords repeated within that batch.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' PasswordArray records each accepted password so later ones can be checked for repeats.
        ' Passwords is the list actually returned.
        Dim Passwords As New List(Of GeneratePassword)
        Dim PasswordArray() As String
        ' The regex accepts an optional plus, a leading digit 1 to 9, more digits, and an optional
        ' point followed only by zeros. For example "5", "+12" and "3.00" pass, while "0", "007",
        ' "2.5" and "-1" fail.
        Dim RegexIntegerCheck As Regex = New Regex("^[+]?[1-9]\d*\.?[0]*$")

        ' An empty Qty and a Qty the regex rejects both get the same BadRequest message. In either
        ' case generation is skipped and Passwords stays empty.
        If Qty = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "Must specify a positive Integer for the Quantity of passwords you would like to generate.", True)
        Else
            If Not RegexIntegerCheck.IsMatch(Qty) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "Must specify a positive Integer for the Quantity of passwords you would like to generate.", True)
            Else
                ' ReDim takes an upper bound, so Qty "3" creates slots 0 to 3, and the extra last
                ' slot stays Nothing. CInt turns "+3" and "3.00" into 3, but a digit string beyond
                ' the Int32 range passes the regex and makes CInt throw an OverflowException.
                ReDim PasswordArray(CInt(Qty))

                ' The bound CDbl(Qty) - 1 is evaluated once when the loop starts, so Qty "3" runs
                ' i through 0, 1 and 2. i is a Double and becomes an array index through CInt.
                For i As Double = 0 To (CDbl(Qty) - 1)
                    Dim NewPassword As New GeneratePassword
                    NewPassword.Password = RandomPassword.Generate(IncludeAlphaSpecial, IncludeWordPhrases, minLength, maxLength, lowerCaseChars, upperCaseChars, numericChars, higherAlphaRatio, ambiguousChars, specialChars, specialCharsText, bracketChars, bracketCharsText, NumberOfWords, MaxWordLength, PrefixAppend, SeparateWords, 0, ExcludeChars, GeneratePattern, Pattern)

                    ' An empty password skips the repeat check and is always accepted, so empty
                    ' results still fill slots and let the loop end. For example, if the second
                    ' draw equals the first, index 1 is retried until a different value appears.
                    If NewPassword.Password = "" OrElse Array.IndexOf(PasswordArray, NewPassword.Password) = -1 Then
                        ' Slot i is written only when a password is accepted, so after a retry the
                        ' same index receives the later, distinct password.
                        PasswordArray(CInt(i)) = NewPassword.Password
                        Passwords.Add(NewPassword)
                    Else
                        ' if we hit a duplicate password, decrement the loop by the counter by one so we attempt to generate this password again
                        i -= 1
                    End If
                Next
            End If
        End If

        ' Erase sets the local array to Nothing. On the BadRequest paths it was never ReDim'd and
        ' is already Nothing.
        Erase PasswordArray

        Return Passwords

    End Function

    ' Get specifying custom options for generating the passwords
    Public Function GetRandomPassword(ByVal PasswordGeneratorID As Integer, Optional ByVal APIKey As String = "") As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        ' After the shared gates, this returns one password from the generator whose ID the caller
        ' names.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' The quantity is fixed at 1, and the trailing 0 is passed the same way as in every
        ' Common.GetRandomPassword call in this controller.
        Return Common.GetRandomPassword(PasswordGeneratorID, 1, 0)
    End Function

    ' Get specifying custom options for generating the passwords
    Public Function GetRandomPassword(ByVal PasswordGeneratorID As Integer, ByVal Qty As Integer, Optional ByVal APIKey As String = "") As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        ' Generator-by-ID overload with a caller-chosen quantity; its gates match the overloads
        ' above.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        Dim PathAPIKey As String = ""

        If APIKey <> "" Then
            PathAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
            End If
            PathAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        ' Qty is declared Integer here, unlike the String Qty of the other quantity overloads, and
        ' is forwarded with no range check in this method.
        Return Common.GetRandomPassword(PasswordGeneratorID, Qty, 0)
    End Function

End Class
