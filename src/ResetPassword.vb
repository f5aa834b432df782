' Resets a directory user's password over LDAP on port 636 and records the outcome in the
' PR_UserAccounts table. ResetUserPassword looks up the user's distinguished name with a
' DirectorySearcher bound as the privileged account. It then binds a separate LdapConnection with
' the same credentials and hands it to PasswordChanger, which sends a replace of unicodePwd built
' by BuildBytePWD. TranslateEx turns the response or exception into text, and the caller picks its
' JSON message by searching that text for substrings. On success the user's LastUsedPortal is
' stamped and State is set to False, the same column GetUserAuthState reads.
Imports PasswordstateAPI.Passwordstate.Crypto
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Text
Imports System.Web.HttpContext
Imports System.Net
Imports System.Security
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.Protocols
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb


Public Class ResetPassword

    ''' <summary>
    ''' Builds the SecureString one character at a time from the plain string's char array. A
    ''' Nothing argument throws on ToCharArray.
    ''' </summary>
    Shared Function ConvertToSecureString(MyPassword As String) As SecureString
        Dim pwdChars As Char() = MyPassword.ToCharArray()
        Dim ss As New SecureString()
        For Each c As Char In pwdChars
            ss.AppendChar(c)
        Next
        Return ss
    End Function

    ''' <summary>
    ''' Turns a SecureString back into plain text by reading NetworkCredential's Password property.
    ''' </summary>
    Shared Function ConvertSecureStringToString(MyPassword As SecureString) As String
        Return New NetworkCredential(String.Empty, MyPassword).Password
    End Function

    ''' <summary>
    ''' Escapes the five characters that have meaning in an LDAP search filter as a backslash plus
    ''' two hex digits. For example, "a*b" becomes "a\2ab", which then matches literally instead of
    ''' acting as a wildcard.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The JsonResponse has Success True only when the directory reports the modify succeeded.
    ''' Every failure path leaves Success False with a user-facing Message, while the detailed cause
    ''' goes to the debug log.
    ''' </summary>
    Public Function ResetUserPassword(ByVal UserName As String, ByVal newpwd As String, ByVal PA_pwd As String, ByVal PA_username As String, ByVal FQDN As String) As JsonResponse
        Dim myReturn As New JsonResponse
        myReturn.Success = False
        myReturn.Message = ""
        myReturn.ReturnFlag = ""
        Dim strReturnError As String = ""
        Dim UserID As String = ""

        UserID = UserName.Split("\")(1)
        ' The privileged password is wrapped once here and reused for both the search bind and the
        ' LdapConnection credential below.
        Dim securePassword As SecureString = ConvertToSecureString(PA_pwd)

        Try
            ' Port 636 with Encryption sends the search bind over SSL. The privileged account is
            ' passed exactly as given, domain prefix included.
            Using root As New DirectoryEntry("LDAP://" & FQDN & ":636", PA_username.ToString(), ConvertSecureStringToString(securePassword), AuthenticationTypes.Encryption)
                Dim searcher As DirectorySearcher = New DirectorySearcher(root)
                searcher.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(UserID) & ")"
                searcher.PropertiesToLoad.Add("cn")
                searcher.PropertiesToLoad.Add("distinguishedName")
                Dim searchResult As SearchResult = searcher.FindOne()
                ' When no account matches, Success stays False with only a message; no debug entry
                ' is written for this case.
                If searchResult Is Nothing Then
                    myReturn.Message = "Could not find user in Active Ditrctory - please investigate."
                Else
                    Dim userentry As DirectoryEntry = searchResult.GetDirectoryEntry()
                    userentry.AuthenticationType = AuthenticationTypes.Secure
                    Dim directoryIdentifier As String = FQDN & ":636"
                    ' This DN is the target of the modify request; the search exists only to turn
                    ' the account name into it.
                    Dim userDN As String = userentry.Properties("distinguishedName").Value

                    ' The password write goes through this second connection as a raw
                    ' ModifyRequest. It binds with Negotiate over SSL to the same host and port as
                    ' the search.
                    Using ldapCon As LdapConnection = New LdapConnection(directoryIdentifier)
                        ldapCon.SessionOptions.SecureSocketLayer = True
                        ldapCon.AuthType = AuthType.Negotiate

                        Dim credentialParts As String() = PA_username.ToString.Split("\")
                        Dim Domain As String = credentialParts(0)
                        Dim PANoDomain As String = credentialParts(1)
                        Dim networkCredential As New NetworkCredential(PANoDomain, securePassword, Domain)


                        ' Version 3 is set before Bind so that the bind itself uses LDAPv3.
                        ldapCon.SessionOptions.ProtocolVersion = 3
                        ldapCon.Bind(networkCredential)

                        ' Passing True makes PasswordChanger attach its extra server control to
                        ' the request.
                        strReturnError = PasswordChanger(ldapCon, userDN, newpwd, True)
                    End Using
                    ' The branch taken depends on TranslateEx's text. A Success result code prints
                    ' as "Success", an UnwillingToPerform code prints under that name, and "access
                    ' is denied" is searched for in the appended error text. An empty string from
                    ' TranslateEx falls through to the unexpected-error branch.
                    If Not strReturnError.ToString.ToLower.Contains("success") Then
                        Dim AuditMessage As String = ""
                        If strReturnError.ToString.ToLower.Contains("unwillingtoperform") Then
                            myReturn.Message = "Password could not be reset - The value provided for the new password does not meet the length, complexity, or history requirements of the domain."
                            AuditMessage = "Password could not be reset for UserID '" & UserName & "' - The value provided for the new password does not meet the length, complexity, or history requirements of the domain."
                        ElseIf strReturnError.ToString.ToLower.Contains("access is denied") Then
                            myReturn.Message = "Password could not be reset - Privileged Account does not have enough access rights. Please ask your Administrators to investigate."
                            AuditMessage = "Password could not be reset for UserID '" & UserName & "'- Privileged Account does not have enough access rights."
                        Else
                            myReturn.Message = "An unexpected error has occurred. Please ask your Administrators to investigate."
                            AuditMessage = "An unexpected error has occurred performing a Password reset for UserID '" & UserName & "'. Error = " & strReturnError.ToString
                        End If
                        Common.AddDebugInfoData("Password Reset Portal Error", AuditMessage, "Error")
                    Else
                        ' The two database updates run only after the directory confirms the
                        ' reset. Success is set first, so a database failure is caught below
                        ' without turning the result back into an error.
                        myReturn.Success = True
                        UpdateLastUsedPortal(UserName)
                        SetUserAuthState(UserName, False)
                    End If
                    userentry.Close()
                    userentry = Nothing
                End If
                searchResult = Nothing
                searcher.Dispose()
                searcher = Nothing
            End Using
        Catch ex As Exception
            Common.AddDebugInfoData("Password Reset Portal Error", "An unexpected error has occurred performing a Password reset for UserID '" & UserName & "'. Error = " & ex.Message, "Error")
            ' Success is already True here only when the reset went through and a later step
            ' threw. In that case the caller still sees success, and ReturnFlag "F" marks real
            ' failures only.
            If Not myReturn.Success Then
                myReturn.ReturnFlag = "F"
                myReturn.Message = "An unexpected error has occurred. Please ask your Administrators to investigate."
            End If
        End Try
        Return myReturn
    End Function

    ''' <summary>
    ''' Sends one ModifyRequest that replaces unicodePwd on the given DN. Errors from SendRequest
    ''' are caught and described, so the method returns TranslateEx's description of the outcome
    ''' instead of throwing.
    ''' </summary>
    Function PasswordChanger(ByVal ldapCon As LdapConnection, ByVal distinguishedName As String, ByVal pwdSet As String, ByVal enforceHistory As Boolean) As String
        Dim PasswordAttr As String = "unicodePwd"
        Dim pwdMods As DirectoryAttributeModification() = Nothing
        Dim pwdRequest As ModifyRequest = Nothing

        Dim dirOpMod As DirectoryAttributeModification
        dirOpMod = New DirectoryAttributeModification()
        dirOpMod.Name = PasswordAttr
        dirOpMod.Add(BuildBytePWD(pwdSet))
        ' Replace supplies only the new value, so no old password is needed for this request.
        dirOpMod.Operation = DirectoryAttributeOperation.Replace
        pwdMods = New DirectoryAttributeModification() {dirOpMod}

        pwdRequest = New ModifyRequest(distinguishedName, pwdMods)

        ' With enforceHistory set, the request carries a server-side control whose value is the
        ' BER encoding of the integer 1. The control is marked not critical, so the modify is
        ' still processed by a server that does not recognise it.
        If enforceHistory Then
            Dim oid As String = "1.2.840.113556.1.4.2239"
            Dim val As Byte() = BerConverter.Encode("{i}", CInt(1))
            Dim runControl As DirectoryControl = New DirectoryControl(oid, val, False, True)
            pwdRequest.Controls.Add(runControl)
        End If

        Dim bPerformSearch As Boolean = True

        Dim exceptionMessage As String = ""
        Dim success As Boolean = bPerformSearch

        If success Then
            Dim response As DirectoryResponse = Nothing
            Try
                response = ldapCon.SendRequest(pwdRequest)
                exceptionMessage = TranslateEx(response, Nothing, distinguishedName)
            Catch e As DirectoryOperationException
                exceptionMessage = TranslateEx(response, e, distinguishedName)
            Catch e As Exception
                exceptionMessage = TranslateEx(response, e, distinguishedName)
            End Try
        End If

        Return exceptionMessage

    End Function
    ''' <summary>
    ''' Wraps the password in double quotes and encodes it as UTF-16 little-endian, the form
    ''' unicodePwd accepts. For example, "abc" becomes the five characters "abc" in quotes, which is
    ''' 10 bytes.
    ''' </summary>
    Function BuildBytePWD(ByVal pwd As String) As Byte()
        Return (Encoding.Unicode.GetBytes(String.Format("""{0}""", pwd)))
    End Function

    ''' <summary>
    ''' A response whose ResultCode is Success takes priority; otherwise the exception decides the
    ''' text. With neither a successful response nor an exception, the result is an empty string.
    ''' </summary>
    Function TranslateEx(ByVal dr As DirectoryResponse, ByVal ex As Exception, ByVal dn As String) As String
        Dim msg As String = ""
        Dim success As Boolean = False

        If Not dr Is Nothing Then
            success = (dr.ResultCode = ResultCode.Success)
        End If

        If success Then
            msg = String.Format("Update pwd result: {0} " & vbLf & vbTab & "for {1}" & vbLf, dr.ResultCode.ToString(), dn)
        ElseIf Not success AndAlso Not ex Is Nothing Then
            If TypeOf ex Is DirectoryOperationException Then
                Dim doe As DirectoryOperationException = CType(ex, DirectoryOperationException)
                msg = String.Format("Update pwd result: {0} " & vbLf & vbTab & "for {1}" & vbLf, doe.Response.ResultCode.ToString(), dn)

                ' Directory error messages begin with a hex code before the first colon. For
                ' example, "00000005: ..." parses to 5, and Win32Exception turns that into the
                ' system's text for the code. If the prefix is not valid hex, the raw message is
                ' used instead.
                Dim errcodestr As String = doe.Response.ErrorMessage.Split(":")(0)
                Dim errcode As Integer = 0
                If Integer.TryParse(errcodestr, Globalization.NumberStyles.HexNumber, Nothing, errcode) Then
                    Try
                        Dim win32Ex As Win32Exception = New Win32Exception(errcode)
                        msg = msg & String.Format("{0} ({1}) [{2}]" & vbLf, win32Ex.Message, doe.Response.ErrorMessage, doe.Message)
                    Catch newExc As Exception
                        msg = msg & String.Format("{0} [{1}]" & vbLf, doe.Response.ErrorMessage, doe.Message)
                    End Try
                Else
                    msg = msg & String.Format("{0} [{1}]" & vbLf, doe.Response.ErrorMessage, doe.Message)
                End If
            Else
                ' Any exception other than a DirectoryOperationException gets a generic "Error"
                ' result line followed by its own message.
                msg = String.Format("Update pwd result: Error " & vbLf & vbTab & "for {0}" & vbLf, dn)
                msg = msg & String.Format("{0}" & vbLf, ex.Message)
            End If
        End If
        Return msg

    End Function

    ''' <summary>
    ''' Reads the State bit for one UserID. With no matching row it returns False; if several rows
    ''' match, the last one read wins.
    ''' </summary>
    Public Shared Function GetUserAuthState(ByVal UserID As String) As Boolean
        Dim sSQL As String = ""
        Dim myReturn As Boolean = False

        Using sqlConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConnection1.Open()

            sSQL = "SELECT State "
            sSQL += "FROM [PR_UserAccounts] "
            sSQL += "WHERE (UserID = @UserID) "

            Dim sCommand As New SqlClient.SqlCommand(sSQL, sqlConnection1)

            sCommand.Parameters.AddWithValue("@UserID", UserID)

            Dim dr As SqlClient.SqlDataReader
            dr = sCommand.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()
                    myReturn = dr("State")
                End While
            End If
            dr.Dispose()
        End Using

        Return myReturn

    End Function

    ''' <summary>
    ''' Writes State for one UserID through OleDb, where parameters are positional. The "?" marks
    ''' are filled in the order parameters are added, so State must be added before UserID. The
    ''' connection reuses the same connection string with the SQL Native Client provider prepended.
    ''' </summary>
    Public Shared Sub SetUserAuthState(ByVal UserID As String, ByVal State As Boolean)
        Dim sSQL As String = ""

        Dim objConn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        sSQL = "UPDATE [PR_UserAccounts] SET State = ? WHERE UserID = ? "

        Dim Comm As New OleDbCommand(sSQL, objConn)
        Comm.Parameters.AddWithValue("State", State)
        Comm.Parameters.AddWithValue("UserID", UserID)
        objConn.Open()
        Try
            Comm.ExecuteNonQuery()
        Finally
            ' Finally closes the connection even if the update throws, and the exception still
            ' reaches the caller.
            objConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Stamps LastUsedPortal with the database server's clock through GetDate(), not the web
    ''' server's time. Only one positional parameter is bound.
    ''' </summary>
    Public Shared Sub UpdateLastUsedPortal(ByVal UserID As String)
        Dim sSQL As String = ""

        Dim objConn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        sSQL = "UPDATE [PR_UserAccounts] SET LastUsedPortal = GetDate() WHERE UserID = ? "

        Dim Comm As New OleDbCommand(sSQL, objConn)
        Comm.Parameters.AddWithValue("UserID", UserID)
        objConn.Open()
        Try
            Comm.ExecuteNonQuery()
        Finally
            objConn.Close()
        End Try

    End Sub


End Class
