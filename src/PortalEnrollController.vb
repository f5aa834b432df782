' Handles an HTTP PUT that auto-enrolls one password reset portal user account in a verification
' method. PUT runs the access checks, looks the user up in PR_UserAccounts, and finds the
' auto-enroll verification policies that apply to that user directly, through a security group, or
' to everyone. It then takes the policy-specific identifier from the request body.
' FinishEnrollingUser writes the enrollment to the account row, can queue a notification email,
' and writes an audit record. Each of these steps opens its own OleDb connection from the same
' connection string with a SQL Native Client provider prefix. The request body is sent back with
' its API key masked.
Imports System
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Imports System.Data.OleDb
Imports System.Configuration
Imports System.DirectoryServices.AccountManagement
Imports System.ServiceModel.Channels
Imports System.Web.Routing
Imports BSIDAPI
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Public Class PortalEnrollController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Checks the caller, picks the user's auto-enroll policy and enrolls the user with it. It
    ''' returns 200 with the request object, whose PINNumber holds the generated PIN when one was
    ''' created here.
    ''' </summary>
    Function [PUT](ByVal PortalEnroll As PortalEnroll) As HttpResponseMessage

        Dim sql As String = ""

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' On a passive node, all key checks and database work below are skipped. The body is
        ' returned unchanged apart from the masked key.
        If Common.PassiveNode = False Then

            'check if this this request originated from a valid IP Address
            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
            End If

            Dim APIKey As String = ""

            ' A key in the APIKey header takes precedence over the one in the body. The body key
            ' is used only when the header is absent, so a header sent with an empty value is not
            ' filled in from the body.
            If Request.Headers.Contains("APIKey") Then
                APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault
            Else
                APIKey = PortalEnroll.APIKey
            End If

            ' The empty-key and wrong-key checks report the same message, so the caller cannot
            ' tell a missing key from a wrong one.
            If APIKey = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Password Reset Portal API Key. Please check if the API Key on the Password Reset Portal Administration -> Systems Setting screen has been specified, and is correct."), True)
            End If

            ' The stored portal key is compared in its string form against the text taken from the
            ' header or body.
            If SystemSettings.PortalAPIKey.ToString <> APIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Password Reset Portal API Key. Please check if the API Key on the Password Reset Portal Administration -> Systems Setting screen has been specified, and is correct."), True)
            End If

            ' Check that a UserName has been passed in
            If PortalEnroll.UserID = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("Please specify the UserID value so the user can be enrolled."), True)
            End If


            ' These hold the selected policy's settings. They are declared once for the whole
            ' request, outside the account row loop, and are overwritten by each policy row read
            ' below.
            Dim VerificationPolicyID As String = ""
            Dim PolicyName As String = ""
            Dim PinCodeLength As String = ""
            Dim AutoEnrollADAttribute As String = ""
            Dim SendAutoEnrollmentEmail As String = ""

            ' The account reader stays open on this connection while each row is processed, and an
            ' open reader occupies its connection. That is why the policy lookup below opens a
            ' second connection instead of reusing this one.
            Using objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim objCommand As New OleDbCommand(sql, objConnection)
            objConnection.Open()

            ' OleDb binds ? markers by position, so the names given to AddWithValue are only
            ' labels; the order of the Add calls decides which value fills which marker.
            sql = "SELECT * "
            sql &= "FROM [PR_UserAccounts] "
            sql &= "WHERE (UserID = ?)"

            objCommand = New OleDbCommand(sql, objConnection)
            objCommand.Parameters.AddWithValue("UserID", PortalEnroll.UserID)
            Using PRUserAccountsDR As OleDbDataReader = objCommand.ExecuteReader()
            ' Every account row matching the UserID is processed, and each row runs the policy
            ' lookup and enrollment again.
            If PRUserAccountsDR.HasRows Then
                While PRUserAccountsDR.Read


                    ' Get any policies applicable to the User Account as above.  Get all Policies where AutoEnroll for the query has been enabled
                    Using objConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                        objConnection2.Open()


                        ' The three UNION branches gather auto-enroll policies reachable in
                        ' different ways. The first finds ACL entries naming the user directly.
                        ' The second finds ACL entries for a security group the user belongs to.
                        ' The third finds ACL entries with UserID '0' and SecurityGroupID 0, which
                        ' are not tied to any user or group and are cross-joined with the accounts
                        ' table. Every branch filters on AutoEnroll = 1 and selects the same
                        ' column list, which UNION requires.
                        sql = "SELECT PR_VerificationPolicies.VerificationPolicyID, PR_VerificationPolicies.OrderIndex, PR_VerificationPolicies.PolicyName, PR_VerificationPolicies.PinCodeLength, PR_VerificationPolicies.AutoEnrollADAttribute, PR_VerificationPolicies.SendAutoEnrollmentEmail, "
                        sql &= "PR_UserAccounts.SID, PR_UserAccounts.UserID, PR_UserAccounts.FirstName, PR_UserAccounts.Surname, PR_UserAccounts.EmailAddress "
                        sql &= "FROM [PR_VerificationPolicies] "
                        sql &= "LEFT OUTER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID "
                        sql &= "INNER JOIN [PR_UserAccounts] ON PR_UserAccounts.UserID = PR_VerificationPoliciesACL.UserID  "
                        sql &= "WHERE (PR_UserAccounts.UserID = ?) AND (PR_VerificationPolicies.AutoEnroll = 1)"
                        sql &= "UNION "
                        sql &= "SELECT PR_VerificationPolicies.VerificationPolicyID, PR_VerificationPolicies.OrderIndex, PR_VerificationPolicies.PolicyName, PR_VerificationPolicies.PinCodeLength, PR_VerificationPolicies.AutoEnrollADAttribute, PR_VerificationPolicies.SendAutoEnrollmentEmail, "
                        sql &= "PR_UserAccounts.SID, PR_UserAccounts.UserID, PR_UserAccounts.FirstName, PR_UserAccounts.Surname, PR_UserAccounts.EmailAddress "
                        sql &= "FROM [PR_VerificationPolicies] "
                        sql &= "LEFT OUTER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID "
                        sql &= "LEFT OUTER JOIN PR_SecurityGroupsMembership ON PR_SecurityGroupsMembership.SecurityGroupID = PR_VerificationPoliciesACL.SecurityGroupID  "
                        sql &= "INNER JOIN [PR_UserAccounts] ON PR_UserAccounts.UserID = PR_SecurityGroupsMembership.UserID "
                        sql &= "WHERE (PR_SecurityGroupsMembership.UserID = ?) AND (PR_VerificationPolicies.AutoEnroll = 1) "
                        sql &= "UNION "
                        sql &= "SELECT PR_VerificationPolicies.VerificationPolicyID, PR_VerificationPolicies.OrderIndex, PR_VerificationPolicies.PolicyName, PR_VerificationPolicies.PinCodeLength, PR_VerificationPolicies.AutoEnrollADAttribute, PR_VerificationPolicies.SendAutoEnrollmentEmail, "
                        sql &= "PR_UserAccounts.SID, PR_UserAccounts.UserID, PR_UserAccounts.FirstName, PR_UserAccounts.Surname, PR_UserAccounts.EmailAddress "
                        sql &= "FROM [PR_UserAccounts], [PR_VerificationPolicies] "
                        sql &= "INNER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID  "
                        sql &= "WHERE (PR_VerificationPoliciesACL.UserID = '0') AND (PR_VerificationPoliciesACL.SecurityGroupID = 0) AND (PR_VerificationPolicies.AutoEnroll = 1) "
                        ' ORDER BY sorts the whole UNION result. UNION also drops duplicate rows,
                        ' so a policy reached both directly and through a group appears once when
                        ' all its selected columns are equal.
                        sql &= "ORDER BY PR_VerificationPolicies.OrderIndex, PR_VerificationPolicies.PolicyName"

                        Dim miscCommand2 As New OleDbCommand(sql, objConnection2)
                        ' Two values are bound, for the ? in the first branch and the ? in the
                        ' second; the third branch has no marker.
                        miscCommand2.Parameters.AddWithValue("UserID", PortalEnroll.UserID)
                        miscCommand2.Parameters.AddWithValue("UserID", PortalEnroll.UserID)
                        Dim miscDR2 As OleDbDataReader = miscCommand2.ExecuteReader()
                        If miscDR2.HasRows Then
                            ' Each row overwrites the variables, so after the loop they hold the
                            ' last row in OrderIndex then PolicyName order. For example, with
                            ' matching policies at OrderIndex 1 and 3, the settings of the one at
                            ' 3 are used.
                            While miscDR2.Read()
                                VerificationPolicyID = miscDR2("VerificationPolicyID").ToString()
                                PolicyName = miscDR2("PolicyName").ToString()
                                PinCodeLength = miscDR2("PinCodeLength").ToString()
                                AutoEnrollADAttribute = miscDR2("AutoEnrollADAttribute").ToString()
                                SendAutoEnrollmentEmail = miscDR2("SendAutoEnrollmentEmail").ToString()
                            End While
                        Else
                            ' The message names the account from the outer reader's current row,
                            ' since the policy query returned nothing to describe.
                            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("There does not appear to be any Verification Policies, which are configured for Auto-Enrollment, assigned to " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ")'s account."), True)
                        End If

                        miscDR2.Dispose()
                        miscCommand2.Dispose()
                        objConnection2.Dispose()

                    End Using


                    ' An empty VerificationPolicyID means no auto-enroll policy row has been read
                    ' for this user.
                    If VerificationPolicyID <> "" Then

                        ' Update the User's record in the database
                        Select Case PolicyName

                            ' Each case requires the request field that matches the chosen policy
                            ' and passes it as the AutoEnrollADAttributeValue argument. Only the
                            ' PIN case passes its value as PinNumber instead. A PolicyName that
                            ' matches none of the seven cases enrolls nothing, and the method
                            ' still returns 200.
                            Case "AuthAnvil Authentication"

                                ' A missing identifier is reported as NotFound, naming the field
                                ' the caller must supply.
                                If PortalEnroll.AuthAnvilUsername = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'AuthAnvil Authentication' applied to their account, but you have not specified the value of the 'AuthAnvilUsername' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.AuthAnvilUsername, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                            Case "Duo Authentication"

                                If PortalEnroll.DuoUserName = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'Duo Authentication' applied to their account, but you have not specified the value of the 'DuoUserName' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.DuoUserName, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                            Case "Email Temporary PIN Code"

                                If PortalEnroll.TempPinCodeEmailAddress = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'Email Temporary PIN Code' applied to their account, but you have not specified the value of the 'TempPinCodeEmailAddress' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.TempPinCodeEmailAddress, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                            Case "PIN Number"
                                ' generate a PIN Number
                                If PortalEnroll.PINNumber = "" Then
                                    ' With no PIN supplied, one is generated with both minimum and
                                    ' maximum length set to PinCodeLength, so a policy length of 6
                                    ' gives a 6-character PIN. CInt raises an exception if
                                    ' PinCodeLength is empty or not numeric.
                                    Dim PIN = RandomPassword.Generate(True, False, CInt(PinCodeLength), CInt(PinCodeLength), False, False, True, False, False, False, "", False, "", 0, 0, "P", "D", 0, "", False, "")
                                    ' The generated PIN is written back into the request object,
                                    ' so the response body returns it to the caller.
                                    PortalEnroll.PINNumber = PIN
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), "", PortalEnroll.PINNumber, SendAutoEnrollmentEmail)

                                Else
                                    ' A supplied PIN only has to reach the policy length, not
                                    ' equal it. With PinCodeLength 6, "12345" is rejected and
                                    ' "1234567" is accepted. Its characters are not checked.
                                    If PortalEnroll.PINNumber.Length < CDbl(PinCodeLength) Then
                                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The length of the Pin Number you specified for " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") does not match the minimum requirement of '" & PinCodeLength & "' as set in the Verification Policy."), True)

                                    Else
                                        FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), "", PortalEnroll.PINNumber, SendAutoEnrollmentEmail)

                                    End If

                                End If

                                Exit Select

                            Case "RADIUS Authentication"

                                If PortalEnroll.RADIUSUserName = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'RADIUS Authentication' applied to their account, but you have not specified the value of the 'RADIUSUserName' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.RADIUSUserName, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                            Case "RSA SecurID Authentication"

                                If PortalEnroll.SecurIDUserID = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'RSA SecurID Authentication' applied to their account, but you have not specified the value of the 'SecurIDUserID' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.SecurIDUserID, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                            Case "Safenet Authentication"

                                If PortalEnroll.SafeNetUserName = "" Then
                                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has the Verification Policy 'Safenet Authentication' applied to their account, but you have not specified the value of the 'SafeNetUserName' field."), True)

                                Else
                                    FinishEnrollingUser(VerificationPolicyID, PolicyName, PRUserAccountsDR("SID").ToString(), PRUserAccountsDR("UserID").ToString(), PRUserAccountsDR("FirstName").ToString(), PRUserAccountsDR("Surname").ToString(), PRUserAccountsDR("EmailAddress").ToString(), PortalEnroll.SafeNetUserName, "", SendAutoEnrollmentEmail)

                                End If
                                Exit Select

                        End Select

                    Else
                        ' Reached when the policy query yielded no row for this account.
                        Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("It appears " & PRUserAccountsDR("FirstName").ToString() & " " & PRUserAccountsDR("Surname").ToString() & " (" & PRUserAccountsDR("UserID").ToString() & ") has not been assigned to any for any Verification Policies - please check permissions applied to the Verification Policies."), True)

                    End If


                End While

            Else
                ' No row in PR_UserAccounts has the requested UserID.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("The UserID of '" & PortalEnroll.UserID & " was not found in the PR_UserAccounts table in the database."), True)

            End If

            PRUserAccountsDR.Dispose()
            End Using
            objCommand.Dispose()
            objConnection.Dispose()
            End Using

        End If

        ' change API Key in retured results, then return results in JSON
        PortalEnroll.APIKey = "Redacted"

        ' The key was masked just before this, so the returned body never carries the submitted
        ' API key. Every other field is returned as received, or as updated above.
        Return Request.CreateResponse(HttpStatusCode.OK, PortalEnroll)

    End Function


    ''' <summary>
    ''' Records one enrollment. It sets Enrolled and the policy's identifier column on the account
    ''' row matched by SID, queues the auto-enrollment email when enabled, and then writes an audit
    ''' record. PUT only calls it with one of the seven policy names handled here. The two Select
    ''' blocks must list the same names, or the column named in the UPDATE and the value bound to it
    ''' will not agree.
    ''' </summary>
    Public Sub FinishEnrollingUser(VerificationPolicyID As String, PolicyName As String, SID As String, UserID As String, FirstName As String, Surname As String, EmailAddress As String, AutoEnrollADAttributeValue As String, PinNumber As String, SendAutoEnrollmentEmail As String)

        Dim sql As String = ""
        ' This value becomes the email's AdditionalBodyText. Unlike the stored column it is never
        ' encrypted, so for the PIN policy the queued email carries the PIN itself.
        Dim UserAccountCustomColumnValue = ""

        ' This connection is used only for the UPDATE; the email and audit inserts each open their
        ' own.
        Using objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Get the column name for the Custom MFP User Account column, so we know what value to update.
            Select Case PolicyName

                Case "AuthAnvil Authentication"
                    ' Every UPDATE has exactly two markers: the policy column value first, then
                    ' the SID in the WHERE clause.
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, AuthAnvilUsername = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

                Case "Duo Authentication"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, DuoUserName = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

                Case "Email Temporary PIN Code"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, TempPinCodeEmailAddress = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

                Case "PIN Number"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, PINNumber = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = PinNumber

                Case "RADIUS Authentication"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, RADIUSUserName = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

                Case "RSA SecurID Authentication"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, SecurIDUserID = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

                Case "Safenet Authentication"
                    sql = "UPDATE [PR_UserAccounts] SET Enrolled = 1, SafeNetUserName = ? WHERE SID = ?"
                    UserAccountCustomColumnValue = AutoEnrollADAttributeValue

            End Select

            Dim command As OleDbCommand = New OleDbCommand(sql, objConnection)

            ' Parameters must be added in marker order. The policy value is added here, and SID is
            ' added after this block.
            Select Case PolicyName

                Case "AuthAnvil Authentication"
                    command.Parameters.AddWithValue("AuthAnvilUsername", AutoEnrollADAttributeValue)

                Case "Duo Authentication"
                    command.Parameters.AddWithValue("DuoUserName", AutoEnrollADAttributeValue)

                Case "Email Temporary PIN Code"
                    ' The two PIN-style policies store an encrypted string made of the account
                    ' SID, a separator character and the value. The other five policies store
                    ' their identifier as plain text.
                    command.Parameters.AddWithValue("TempPinCodeEmailAddress", Passwordstate.Crypto.AES_Encrypt(SID + "¿" + AutoEnrollADAttributeValue))

                Case "PIN Number"
                    command.Parameters.AddWithValue("PINNumber", Passwordstate.Crypto.AES_Encrypt(SID + "¿" + PinNumber))

                Case "RADIUS Authentication"
                    command.Parameters.AddWithValue("RADIUSUserName", AutoEnrollADAttributeValue)

                Case "RSA SecurID Authentication"
                    command.Parameters.AddWithValue("SecurIDUserID", AutoEnrollADAttributeValue)

                Case "Safenet Authentication"
                    command.Parameters.AddWithValue("SafeNetUserName", AutoEnrollADAttributeValue)

            End Select

            ' SID is bound last because it fills the WHERE marker, which is the final ? in every
            ' UPDATE above.
            command.Parameters.AddWithValue("SID", SID)

            ' The affected-row count is not read, so the email and audit steps run even if no row
            ' has this SID.
            objConnection.Open()
            command.ExecuteNonQuery()
            objConnection.Close()

            command.Dispose()

            ' SendAutoEnrollmentEmail arrives as the string form of the policy column, so only the
            ' exact text "True" enables the email. An account with an empty email address gets no
            ' email either way.
            If SendAutoEnrollmentEmail = "True" And EmailAddress <> "" Then

                Using objConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                    ' Log an email to the database, which will be sent by the scheduled task account
                    sql = "INSERT INTO [QueuedEmail] (Category, ToEmailAddress, ToFirstName, AdditionalBodyText, FromFirstName, FromSurname, ToUserID, VerificationPolicyID) "
                    sql &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"

                    ' The queued row ties the message to the recipient's UserID and the policy
                    ' used, with the plain identifier as extra body text.
                    Dim command1 As OleDbCommand = New OleDbCommand(sql, objConnection1)
                    command1.Parameters.AddWithValue("Category", "Auto-Enrollment")
                    command1.Parameters.AddWithValue("ToEmailAddress", EmailAddress)
                    command1.Parameters.AddWithValue("ToFirstName", FirstName)
                    command1.Parameters.AddWithValue("AdditionalBodyText", UserAccountCustomColumnValue)
                    command1.Parameters.AddWithValue("FromFirstName", "Passwordstate")
                    command1.Parameters.AddWithValue("FromSurname", "Windows Service Account")
                    command1.Parameters.AddWithValue("ToUserID", UserID)
                    command1.Parameters.AddWithValue("VerificationPolicyID", VerificationPolicyID)

                    objConnection1.Open()
                    command1.ExecuteNonQuery()
                    objConnection1.Close()

                    command1.Dispose()

                End Using

            End If

            ' Insert Audit Log record into database
            Dim IPAddress As String = Common.GetIPAddress
            Dim sUser As String = ""

            Dim Activity As String = "Enrollment Successful"
            Dim Description As String

            ' The policy name is recorded so the audit entry shows which verification method was
            ' used.
            Description = "User " & FirstName & " " & Surname & " (" & UserID & ") was successfully auto-enrolled using the Verification Method - " & PolicyName & "."

            ' This audit connection is opened, closed and disposed explicitly rather than through
            ' a Using block.
            Dim objConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim command2 As OleDbCommand

            sql = "INSERT INTO [PR_Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, Platform) "
            sql &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"

            command2 = New OleDbCommand(sql, objConnection2)
            ' The audit timestamp comes from Common.GetCurrentDateTime, not from the database
            ' clock.
            command2.Parameters.AddWithValue("AuditDate", Common.GetCurrentDateTime)
            command2.Parameters.AddWithValue("UserID", UserID)
            command2.Parameters.AddWithValue("FirstName", FirstName)
            command2.Parameters.AddWithValue("Surname", Surname)
            command2.Parameters.AddWithValue("Activity", Activity)
            command2.Parameters.AddWithValue("Description", Left(Description, 1000)) ' only store 1000 chars in DB
            ' The client IP was read from Common.GetIPAddress before the insert was built.
            command2.Parameters.AddWithValue("IPAddress", IPAddress)
            command2.Parameters.AddWithValue("Platform", 3)

            objConnection2.Open()
            command2.ExecuteNonQuery()
            objConnection2.Close()

            command2.Dispose()
            objConnection2.Dispose()

        End Using

    End Sub

End Class
