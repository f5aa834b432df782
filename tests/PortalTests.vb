''' <summary>
''' Password Reset Portal: enrolment (PUT api/portalenroll) and the out-of-band AD sync flag
''' (GET api/PortalSecurityGroups/ADSync), both behind the portal's own API key.
''' </summary>
Public Class PortalTests
    ''' <summary>
    ''' Plaintext of the portal key. It is written encrypted to the portal settings and sent as the
    ''' key in the calls below.
    ''' </summary>
    Private Const PortalKey As String = "portalkey123"
    ''' <summary>
    ''' Shared, so the one restart is remembered across the new instance xUnit makes for each test.
    ''' </summary>
    Private Shared KeySet As Boolean

    ' The portal key is read at start (Common.QuerySystemSettings), so the program restarts once.
    Private Shared Sub SetPortalKey()
        ' Later tests skip both the update and the restart once the key is in place.
        If KeySet Then Return
        ' Updates every row of the portal settings table with the encrypted key.
        Api.Exec("UPDATE [PR_SystemSettings] SET APIKey = @k", "@k", Passwordstate.Crypto.AES_Encrypt(PortalKey))
        Api.Restart()
        ' Set only after the restart returns, so a failed restart is tried again by the next test.
        KeySet = True
    End Sub

    Private Shared Function AddUser(userID As String, policy As String, pinLength As Integer, sendEmail As Boolean) As String
        ' The SID is built from the user ID. Enrolment values are encrypted with it as a prefix,
        ' as the decrypt checks below show.
        Dim sid = "S-1-5-21-" & userID
        Api.Exec("INSERT INTO [PR_UserAccounts] (UserID, SID, FirstName, Surname, EmailAddress) VALUES (@u, @s, 'First', @u, @e)", "@u", userID, "@s", sid, "@e", userID & "@example.com")
        ' Each user gets a policy of their own with auto-enrol set. The tests match the policy
        ' name to the kind of value enrolment needs.
        Dim policyID = Api.Exec("INSERT INTO [PR_VerificationPolicies] (PolicyName, OrderIndex, PinCodeLength, AutoEnroll, SendAutoEnrollmentEmail) VALUES (@n, 1, @l, 1, @m); SELECT SCOPE_IDENTITY()", "@n", policy, "@l", pinLength, "@m", sendEmail)
        ' Links the new policy to the user. Removing this link leaves the user without a policy.
        Api.Exec("INSERT INTO [PR_VerificationPoliciesACL] (VerificationPolicyID, UserID) VALUES (@p, @u)", "@p", policyID, "@u", userID)
        Return sid
    End Function

    Private Shared Function Enrol(json As String, Optional key As String = PortalKey) As HttpResponseMessage
        ' The key travels in an APIKey header, and callers may pass a wrong one to test refusal.
        Return Api.Send("PUT", "api/portalenroll", json, New Dictionary(Of String, String) From {{"APIKey", key}})
    End Function

    <Fact>
    Public Sub EnrolsUsersUnderTheirPolicies()
        SetPortalKey()
        Dim emailSid = AddUser("enrol-email", "Email Temporary PIN Code", 0, True)
        Dim pinSid = AddUser("enrol-pin", "PIN Number", 6, False)

        Dim r = Enrol("{""UserID"":""enrol-email"",""TempPinCodeEmailAddress"":""pin@example.com""}")
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        ' The echoed request masks the key instead of returning it.
        Assert.Contains("""APIKey"":""Redacted""", Api.Body(r))
        ' Eight digits are accepted for a policy length of 6. The test below shows that five are
        ' refused.
        r = Enrol("{""UserID"":""enrol-pin"",""PINNumber"":""12345678""}")
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)

        Dim email = Api.Query("SELECT Enrolled, TempPinCodeEmailAddress FROM [PR_UserAccounts] WHERE UserID = 'enrol-email'").Rows(0)
        Assert.True(CBool(email("Enrolled")))
        ' The stored address decrypts to the SID, "¿" and the address sent.
        Assert.Equal(emailSid & "¿pin@example.com", Passwordstate.Crypto.AES_Decrypt(CType(email("TempPinCodeEmailAddress"), Byte())))
        Dim pin = Api.Query("SELECT Enrolled, PINNumber FROM [PR_UserAccounts] WHERE UserID = 'enrol-pin'").Rows(0)
        Assert.True(CBool(pin("Enrolled")))
        Assert.Equal(pinSid & "¿12345678", Passwordstate.Crypto.AES_Decrypt(CType(pin("PINNumber"), Byte())))
        ' Only the e-mail policy asks for the enrolment mail; each enrolment is audited.
        Assert.Equal("pin@example.com", Api.Exec("SELECT AdditionalBodyText FROM [QueuedEmail] WHERE ToUserID = 'enrol-email' AND Category = 'Auto-Enrollment'"))
        ' The PIN user's policy has SendAutoEnrollmentEmail off, so nothing is queued for that
        ' user.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [QueuedEmail] WHERE ToUserID = 'enrol-pin'")))
        Assert.Equal(2, CInt(Api.Exec("SELECT COUNT(*) FROM [PR_Auditing] WHERE Activity = 'Enrollment Successful' AND UserID IN ('enrol-email', 'enrol-pin')")))
    End Sub

    <Fact>
    Public Sub EnrolRefusesWhatThePolicyCannotTake()
        SetPortalKey()
        AddUser("refuse-email", "Email Temporary PIN Code", 0, False)
        AddUser("refuse-pin", "PIN Number", 6, False)
        AddUser("refuse-none", "Unknown Policy Type", 0, False)
        ' Removing the policy link leaves refuse-none with no policy, which enrolment answers with
        ' 404.
        Api.Exec("DELETE FROM [PR_VerificationPoliciesACL] WHERE UserID = 'refuse-none'")

        Assert.Equal(HttpStatusCode.Unauthorized, Enrol("{""UserID"":""refuse-email"",""TempPinCodeEmailAddress"":""a@b.c""}", "wrongkey").StatusCode)
        ' A blank UserID gets the same 404 as an unknown one.
        Assert.Equal(HttpStatusCode.NotFound, Enrol("{""UserID"":""""}").StatusCode)
        Assert.Equal(HttpStatusCode.NotFound, Enrol("{""UserID"":""nobody-here""}").StatusCode)
        Assert.Equal(HttpStatusCode.NotFound, Enrol("{""UserID"":""refuse-none""}").StatusCode)
        ' The e-mail policy needs TempPinCodeEmailAddress. Leaving it out gives 404 with the
        ' field's name in the body.
        Dim missingField = Enrol("{""UserID"":""refuse-email""}")
        Assert.Equal(HttpStatusCode.NotFound, missingField.StatusCode)
        Assert.Contains("TempPinCodeEmailAddress", Api.Body(missingField))
        ' Five digits is shorter than the policy's 6 and is refused with 403.
        Assert.Equal(HttpStatusCode.Forbidden, Enrol("{""UserID"":""refuse-pin"",""PINNumber"":""12345""}").StatusCode)
        ' Every refused request left the users unenrolled.
        Assert.Equal(0, CInt(Api.Exec("SELECT COUNT(*) FROM [PR_UserAccounts] WHERE UserID LIKE 'refuse-%' AND Enrolled = 1")))

        ' With no PIN given, the policy's length is used to generate one, returned to the caller.
        Dim generated = Enrol("{""UserID"":""refuse-pin""}")
        Assert.Equal(HttpStatusCode.OK, generated.StatusCode)
        Assert.Matches("""PINNumber"":""\d{6}""", Api.Body(generated))
    End Sub

    <Fact>
    Public Sub ADSyncSetsTheFlagWithThePortalKeyOnly()
        SetPortalKey()
        ' Clears the flag first, so the check afterwards shows that the refused calls did not set
        ' it.
        Api.Exec("UPDATE [PR_SystemSettings] SET OutOfBandADSync = 0")
        ' The key named in the keyword argument is passed as a header. No body is sent.
        Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/PortalSecurityGroups/ADSync", headers:=New Dictionary(Of String, String) From {{"APIKey", "wrongkey"}}).StatusCode)
        Assert.Equal(HttpStatusCode.Unauthorized, Api.Send("GET", "api/PortalSecurityGroups/ADSync").StatusCode)
        Assert.False(CBool(Api.Exec("SELECT OutOfBandADSync FROM [PR_SystemSettings]")))

        ' The correct portal key is also accepted from the query string, and the call sets the
        ' flag.
        Assert.Equal(HttpStatusCode.OK, Api.Send("GET", "api/PortalSecurityGroups/ADSync?APIKey=" & PortalKey).StatusCode)
        Assert.True(CBool(Api.Exec("SELECT OutOfBandADSync FROM [PR_SystemSettings]")))
    End Sub
End Class
