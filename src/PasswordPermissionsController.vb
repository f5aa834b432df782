' Lets a caller give, change and remove access to a single password record for one user account or
' one security group: POST adds, PUT changes and DELETE removes. Each verb runs the same gates in
' order: the anonymous-API switch, the passive high-availability node, maintenance mode, choice of
' API key from the query string or the body, the query-string key policy, the blank-key check and
' the system-wide IP ranges. PerformPrechecks then loads the record's password list from the
' database. It checks the list's HMAC, API key, per-list IP ranges and private flag, and for add
' and change it also checks site location. Only after that does the verb's worker look up a named
' or numbered security group and call the shared Common grant, modify or remove routine.
' PerformPrechecks writes the record's list ID, title and list name onto the request object, so
' the later steps read database values for those fields.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http

''' <summary>
''' Web API maps POST, PUT and DELETE requests to the public methods by their verb names; every
''' other member is a private helper that they call.
''' </summary>
Public Class PasswordPermissionsController
    Inherits ApiController

    ''' <summary>
    ''' Adds a new permission. The PasswordPermission object is bound from the request body, and
    ''' APIKey can also come from the query string. On success it returns 201 Created with the
    ''' object as PerformPrechecks completed it (list ID, title and list name filled in) and with
    ''' its APIKey masked.
    ''' </summary>
    Function [POST](ByVal [PasswordPermission] As PasswordPermission, Optional APIKey As String = "") As HttpResponseMessage

        ' Set True only on the body branch below and left False on the query-string branch, so the
        ' query-string policy check further down fires for any non-empty APIKey argument.
        Dim QueryStringAPIKeyUsedForAuth As Boolean = False
        Dim APIKeyToUse As String = ""

        ' These gate checks come before anything else, so a disabled anonymous API is reported
        ' even when the key and body are invalid.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
        End If

        ' Adding data is refused on a passive high-availability node before this controller opens
        ' any database connection.
        If Common.PassiveNode Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.")
        End If

        Common.CheckMaintenanceMode()

        ' Key precedence: a non-empty query-string APIKey is used even when the body also carries
        ' a key, and the body key is used only when the query string is empty. If both are empty,
        ' APIKeyToUse stays empty and the blank-key check below reports 401.
        If APIKey <> "" Then
            QueryStringAPIKeyUsedForAuth = False
            APIKeyToUse = APIKey
        ElseIf [PasswordPermission].APIKey <> "" Then
            APIKeyToUse = [PasswordPermission].APIKey
            QueryStringAPIKeyUsedForAuth = True
        End If

        'check if supplied API Key is in query string, but is not allowed
        If SystemSettings.PreventAPIKeyQS = True And QueryStringAPIKeyUsedForAuth = False And APIKey <> "" Then
            ' Reached whenever PreventAPIKeyQS is on and a query-string key was supplied, whether
            ' or not the body also had one; a key sent only in the body passes this check.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead.")
        End If

        ' Empty here means neither source supplied a key. Whether the key fits this password's
        ' list is checked later, in PerformPrechecks.
        If APIKeyToUse = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "APIKey is blank - please specify appropriate System Setting or Password List API Key.")
        End If

        ' System-wide IP allow-list. A password list can carry its own encrypted ranges as well,
        ' and PerformPrechecks checks those separately.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).")
        End If

        ' The optional Reason header is passed on to the grant routine. Only its first value is
        ' used, and a missing header gives an empty string.
        Dim MyReason As String = ""
        If Request.Headers.Contains("Reason") Then
            MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Must run before AddPasswordPermissions. It uppercases Permission, fills in
        ' PasswordListID, Title and PasswordList from the database, and validates the key and the
        ' grantee fields; the grant call then reads those filled-in values. False selects the add
        ' rules, which include the V/M permission check and the site-location check.
        PerformPrechecks([PasswordPermission], APIKeyToUse, False)
        AddPasswordPermissions([PasswordPermission], MyReason)

        ' Masked before the object is serialised, so the response does not echo the key back to
        ' the caller.
        [PasswordPermission].APIKey = "Redacted"
        Return Request.CreateResponse(Of [PasswordPermission])(HttpStatusCode.Created, [PasswordPermission])

    End Function


    ''' <summary>
    ''' Changes an existing permission. It uses the same gates and key precedence as POST, but the
    ''' worker needs exactly one existing ACL row for the grantee, holding a different permission.
    ''' On success it returns 200 OK with the key masked.
    ''' </summary>
    Function [PUT](ByVal [PasswordPermission] As PasswordPermission, Optional APIKey As String = "") As HttpResponseMessage

        Dim QueryStringAPIKeyUsedForAuth As Boolean = False
        Dim APIKeyToUse As String = ""

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
        End If

        ' Same passive-node refusal as for POST, since a change is also a write.
        If Common.PassiveNode Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.")
        End If

        Common.CheckMaintenanceMode()

        ' The same key precedence as in POST: a non-empty query-string key wins over the body key.
        If APIKey <> "" Then
            QueryStringAPIKeyUsedForAuth = False
            APIKeyToUse = APIKey
        ElseIf [PasswordPermission].APIKey <> "" Then
            APIKeyToUse = [PasswordPermission].APIKey
            QueryStringAPIKeyUsedForAuth = True
        End If

        'check if supplied API Key is in query string, but is not allowed
        If SystemSettings.PreventAPIKeyQS = True And QueryStringAPIKeyUsedForAuth = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead.")
        End If

        If APIKeyToUse = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "APIKey is blank - please specify appropriate System Setting or Password List API Key.")
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).")
        End If

        Dim MyReason As String = ""
        ' The Reason header is passed to ModifyPasswordAccess here; only its first value is used.
        If Request.Headers.Contains("Reason") Then
            MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The add rules (ForDelete False) apply here too, so a change must still name V or M and
        ' pass the site-location check.
        PerformPrechecks([PasswordPermission], APIKeyToUse, False)
        UpdatePasswordPermissions([PasswordPermission], MyReason)

        [PasswordPermission].APIKey = "Redacted"
        ' 200 rather than 201 because no new ACL row is created; the body echoes the completed
        ' object with its key masked.
        Return Request.CreateResponse(Of [PasswordPermission])(HttpStatusCode.OK, [PasswordPermission])

    End Function


    ''' <summary>
    ''' Removes a permission. It takes the same PasswordPermission body as the other verbs and
    ''' replies 204 No Content with an empty body on success.
    ''' </summary>
    Function [Delete](ByVal [PasswordPermission] As PasswordPermission, Optional APIKey As String = "") As HttpResponseMessage

        Dim QueryStringAPIKeyUsedForAuth As Boolean = False
        Dim APIKeyToUse As String = ""

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        If Common.PassiveNode Then
            ' This passive-node message speaks of deletions, unlike the wording used for POST and
            ' PUT.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Deletions to data are not allowed on the High Availability instance of Passwordstate."), True)
        End If

        Common.CheckMaintenanceMode()

        ' The same key precedence as in POST and PUT.
        If APIKey <> "" Then
            QueryStringAPIKeyUsedForAuth = False
            APIKeyToUse = APIKey
        ElseIf [PasswordPermission].APIKey <> "" Then
            APIKeyToUse = [PasswordPermission].APIKey
            QueryStringAPIKeyUsedForAuth = True
        End If

        'check if supplied API Key is in query string, but is not allowed
        If SystemSettings.PreventAPIKeyQS = True And QueryStringAPIKeyUsedForAuth = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        If APIKeyToUse = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim MyReason As String = ""
        If Request.Headers.Contains("Reason") Then
            MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' ForDelete True relaxes the prechecks: Permission may be blank or any value, the
        ' site-location check is skipped, and the private-list message is worded for deletion.
        PerformPrechecks([PasswordPermission], APIKeyToUse, True)
        DeletePasswordPermissions([PasswordPermission], MyReason)

        ' No body is returned, so the key-masking step used by POST and PUT is not needed here.
        Return New HttpResponseMessage(HttpStatusCode.NoContent)

    End Function


    ''' <summary>
    ''' Works out who receives access and calls Common.GrantPasswordAccess. A user ID is passed
    ''' straight through. A group is first looked up by ID or by name to get its stored ID, its name
    ''' and whether it is an Active Directory group, and that flag picks the account-type string
    ''' passed to the grant.
    ''' </summary>
    Private Sub AddPasswordPermissions(ByVal [PasswordPermission] As PasswordPermission, ByVal MyReason As String)

        Dim SQL As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""
        Dim AccountTypeString As String = ""

        ' The group lookup runs only when no user ID is given; PerformPrechecks has already
        ' refused a request that names both a user and a group.
        If [PasswordPermission].ApplyPermissionsForUserID = "" Then

            ' Each helper reads the named connection string from configuration and opens and
            ' disposes its own connection; no connection is shared between methods.
            Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                con.Open()

                SQL = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SQL += "FROM [SecurityGroups] "
                ' ID is preferred over name. PerformPrechecks refuses requests that give both, so
                ' only one predicate and its matching parameter are built.
                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    SQL += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SQL += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim command As New SqlClient.SqlCommand(SQL, con)

                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    command.Parameters.AddWithValue("@SecurityGroupID", [PasswordPermission].ApplyPermissionsForSecurityGroupID)
                Else
                    command.Parameters.AddWithValue("@SecurityGroupName", [PasswordPermission].ApplyPermissionsForSecurityGroupName)
                End If

                ' If no group matches, the three locals stay empty and the Local Security Group
                ' branch below runs with an empty ID. On the add path, however, the site-location
                ' check has already looked the group up and reported a missing ID or name.
                Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

                If Reader.HasRows Then
                    ' If several rows share a name, the last row read wins. On add and change,
                    ' shared names are caught earlier by ReturnSiteIDForSecurityGroupName.
                    While Reader.Read()
                        SecurityGroupID = Reader("SecurityGroupID").ToString()
                        SecurityGroupName = Reader("SecurityGroupName").ToString()

                        ' ADSecurityGroup is read as a Boolean whose ToString gives "True" or
                        ' "False". Any other value, including a database null, is treated as a
                        ' local group.
                        If Reader("ADSecurityGroup").ToString() = "True" Then
                            AccountTypeString = "Active Directory Security Group"
                        Else
                            AccountTypeString = "Local Security Group"
                        End If
                    End While
                End If

            End Using

        End If

        If [PasswordPermission].ApplyPermissionsForUserID <> "" Then

            ' User path: the user ID itself is the grantee ID and the group-name argument is
            ' empty.
            Common.GrantPasswordAccess("User Account", [PasswordPermission].ApplyPermissionsForUserID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordID, [PasswordPermission].Title, [PasswordPermission].PasswordList, "", [PasswordPermission].Permission, "", False, "", False, False, MyReason)

        Else

            ' Only the account-type string differs between the two group calls. The ID and name
            ' come from the lookup, not from the request, so a group given by name is granted
            ' under its stored ID.
            If AccountTypeString = "Active Directory Security Group" Then
                Common.GrantPasswordAccess("Active Directory Security Group", SecurityGroupID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordID, [PasswordPermission].Title, [PasswordPermission].PasswordList, SecurityGroupName, [PasswordPermission].Permission, "", False, "", False, False, MyReason)
            Else
                Common.GrantPasswordAccess("Local Security Group", SecurityGroupID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordID, [PasswordPermission].Title, [PasswordPermission].PasswordList, SecurityGroupName, [PasswordPermission].Permission, "", False, "", False, False, MyReason)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Resolves the group the same way as AddPasswordPermissions. It then runs
    ''' CheckPasswordPermissionsExist before Common.ModifyPasswordAccess, so a change is refused
    ''' unless exactly one ACL row exists for the grantee on this password and that row holds a
    ''' different permission.
    ''' </summary>
    Private Sub UpdatePasswordPermissions(ByVal [PasswordPermission] As PasswordPermission, ByVal MyReason As String)

        Dim SQL As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""
        Dim AccountTypeString As String = ""


        ' As in the add path, the group lookup is skipped whenever a user ID is present.
        If [PasswordPermission].ApplyPermissionsForUserID = "" Then

            Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                con.Open()

                SQL = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SQL += "FROM [SecurityGroups] "
                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    SQL += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SQL += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim command As New SqlClient.SqlCommand(SQL, con)

                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    command.Parameters.AddWithValue("@SecurityGroupID", [PasswordPermission].ApplyPermissionsForSecurityGroupID)
                Else
                    command.Parameters.AddWithValue("@SecurityGroupName", [PasswordPermission].ApplyPermissionsForSecurityGroupName)
                End If

                Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

                If Reader.HasRows Then
                    While Reader.Read()
                        SecurityGroupID = Reader("SecurityGroupID").ToString()
                        SecurityGroupName = Reader("SecurityGroupName").ToString()

                        If Reader("ADSecurityGroup").ToString() = "True" Then
                            AccountTypeString = "Active Directory Security Group"
                        Else
                            AccountTypeString = "Local Security Group"
                        End If
                    End While
                End If

            End Using

        End If

        ' Must come after the group lookup, because for groups it searches PasswordsACL by the
        ' resolved SecurityGroupID, not by the name the client sent.
        CheckPasswordPermissionsExist([PasswordPermission], SecurityGroupID, SecurityGroupName)

        If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
            ' ModifyPasswordAccess takes the list name before the password ID and title, an
            ' argument order that differs from GrantPasswordAccess; keep this order when editing
            ' these calls.
            Common.ModifyPasswordAccess("User Account", [PasswordPermission].ApplyPermissionsForUserID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordList, [PasswordPermission].PasswordID, [PasswordPermission].Title, "", [PasswordPermission].Permission, MyReason)
        Else
            If AccountTypeString = "Active Directory Security Group" Then
                Common.ModifyPasswordAccess("Active Directory Security Group", SecurityGroupID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordList, [PasswordPermission].PasswordID, [PasswordPermission].Title, SecurityGroupName, [PasswordPermission].Permission, MyReason)
            Else
                Common.ModifyPasswordAccess("Local Security Group", SecurityGroupID, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordList, [PasswordPermission].PasswordID, [PasswordPermission].Title, SecurityGroupName, [PasswordPermission].Permission, MyReason)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Resolves the grantee like the other workers and confirms a matching ACL row exists. It then
    ''' calls Common.RemovePasswordAccess with either the user ID or the group ID, the other left
    ''' empty, and finally Common.RecommendPasswordReset for the record.
    ''' </summary>
    Private Sub DeletePasswordPermissions(ByVal [PasswordPermission] As PasswordPermission, ByVal MyReason As String)

        Dim SQL As String = ""
        ' Never assigned, so RecommendPasswordReset always receives an empty reason.
        Dim RecommendReason As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""

        ' The delete path skips the site-location check, so this lookup is the only place where a
        ' group given by name is resolved for a delete.
        If [PasswordPermission].ApplyPermissionsForUserID = "" Then

            Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                con.Open()

                SQL = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SQL += "FROM [SecurityGroups] "
                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    SQL += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SQL += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim command As New SqlClient.SqlCommand(SQL, con)

                If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
                    command.Parameters.AddWithValue("@SecurityGroupID", [PasswordPermission].ApplyPermissionsForSecurityGroupID)
                Else
                    command.Parameters.AddWithValue("@SecurityGroupName", [PasswordPermission].ApplyPermissionsForSecurityGroupName)
                End If

                Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader
                ' Counts matching rows so that a name shared by several groups can be refused. A
                ' lookup by ID yields at most the rows for that ID.
                Dim GroupCount As Int32 = 0

                ' Delete skips the site check, which is where duplicate group names are
                ' rejected. Here more than one matching row is refused as well.
                If Reader.HasRows Then
                    While Reader.Read()
                        SecurityGroupID = Reader("SecurityGroupID").ToString()
                        SecurityGroupName = Reader("SecurityGroupName").ToString()
                        GroupCount += 1
                    End While
                End If

                ' Example: two groups with the same name give GroupCount 2 and a 400 Bad Request
                ' asking for the ID property. One match gives 1 and continues. No match gives 0
                ' and continues with an empty ID and name.
                If GroupCount > 1 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & [PasswordPermission].ApplyPermissionsForSecurityGroupName & "' found. You will instead need to delete permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are removed."), True)
                End If

            End Using

        End If

        ' For groups this searches PasswordsACL by the resolved ID, so an unknown group name
        ' arrives here with an empty SecurityGroupID and is reported as having no matching
        ' permissions.
        CheckPasswordPermissionsExistForDelete([PasswordPermission], SecurityGroupID, SecurityGroupName)

        If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
            ' Permission is passed through as sent, after PerformPrechecks uppercased it; on this
            ' path it may be blank.
            Common.RemovePasswordAccess([PasswordPermission].PasswordID, [PasswordPermission].Title, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordList, [PasswordPermission].ApplyPermissionsForUserID, "", [PasswordPermission].Permission)
        Else
            Common.RemovePasswordAccess([PasswordPermission].PasswordID, [PasswordPermission].Title, [PasswordPermission].PasswordListID, [PasswordPermission].PasswordList, "", SecurityGroupID, [PasswordPermission].Permission)
        End If
        ' Called after the removal for both user and group grantees, with an empty reason and an
        ' empty last argument.
        Common.RecommendPasswordReset([PasswordPermission].PasswordListID, [PasswordPermission].PasswordID, RecommendReason, [PasswordPermission].Title, "")

    End Sub


    ''' <summary>
    ''' Checks the request against the database in stages. First it maps PasswordID to its list and
    ''' copies the list ID, title and list name onto the request object. Next it checks Permission
    ''' and the grantee fields. Finally it reads the list row to verify its HMAC, the API key, the
    ''' per-list IP ranges and the private flag, plus site location when ForDelete is False. The
    ''' callers rely on these changes to the argument.
    ''' </summary>
    Private Sub PerformPrechecks(ByVal [PasswordPermission] As PasswordPermission, ByVal APIKey As String, ByVal ForDelete As Boolean)

        ' Uppercases Permission so that later comparisons and the stored value use one case; for
        ' example "m" becomes "M".
        [PasswordPermission].Permission = [PasswordPermission].Permission.ToString.ToUpper()

        Dim SQL As String = ""
        Dim command As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader

        Dim IPRangesOK As Boolean = True
        Dim PasswordListID As String = ""
        Dim IPRangesAES As String = ""


        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            ' Because of the inner join, a password whose list row is missing is treated the same
            ' as an unknown PasswordID.
            SQL = "SELECT Passwords.PasswordListID, Passwords.Title, PasswordLists.PasswordList "
            SQL += "FROM [Passwords] "
            SQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQL += "WHERE (Passwords.PasswordID = @PasswordID) "

            command = New SqlClient.SqlCommand(SQL, con)
            command.Parameters.AddWithValue("@PasswordID", [PasswordPermission].PasswordID)
            reader = command.ExecuteReader

            ' PasswordID is expected to match at most one row; if several did, the last row read
            ' would set the fields.
            If reader.HasRows Then
                While reader.Read()
                    PasswordListID = reader("PasswordListID").ToString()
                    [PasswordPermission].PasswordListID = PasswordListID
                    [PasswordPermission].Title = reader("Title").ToString()
                    [PasswordPermission].PasswordList = reader("PasswordList").ToString()
                End While
            End If

        End Using

        ' The local PasswordListID is set only by the query above, so empty here means the
        ' password was not found. Any PasswordListID sent by the client plays no part in this
        ' check.
        If PasswordListID = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordID '{0}' Not Found in the Database.", [PasswordPermission].PasswordID), True)
        End If


        ' Both permission checks apply only to add and change. On delete a blank or other value is
        ' accepted, and CheckPasswordPermissionsExistForDelete treats a blank one as matching any
        ' row.
        If [PasswordPermission].Permission = "" And ForDelete = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Permission property is blank, which is not allowed when applying permissions to a Password record."), True)
        End If

        ' Permission is already uppercase, so only exactly "V" or "M" pass; for example "view" has
        ' become "VIEW" and is refused.
        If ([PasswordPermission].Permission.ToUpper() <> "V" And [PasswordPermission].Permission.ToUpper() <> "M") And ForDelete = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("An invalid Permission property was specified when applying permissions to a Password record - only V or M can be used."), True)
        End If


        ' Exactly one grantee must be named: a user ID, a group ID or a group name. These three
        ' checks refuse the cases of none, a user together with a group, and a group ID together
        ' with a group name.
        If [PasswordPermission].ApplyPermissionsForUserID = "" And [PasswordPermission].ApplyPermissionsForSecurityGroupID = "" And [PasswordPermission].ApplyPermissionsForSecurityGroupName = "" Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if permissions are being applied for a User Account or Security group for the Password record."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if you are deleting permissions for a User Account or Security group for the Password record."), True)
            End If
        End If
        ' Either group field counts here, so a user ID sent with only a group name is refused as
        ' well.
        If [PasswordPermission].ApplyPermissionsForUserID <> "" And ([PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Or [PasswordPermission].ApplyPermissionsForSecurityGroupName <> "") Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Password record, specify either a User's account or Security Group - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Password record, specify either a User's account or Security Group - not both."), True)
            End If
        End If
        ' Giving both a group ID and a group name would make the workers' ID-first lookup silently
        ' ignore the name, so this case is refused outright.
        If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" And [PasswordPermission].ApplyPermissionsForSecurityGroupName <> "" Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Password record, specify either the Security Group ID or Name - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Password record, specify either the Security Group ID or Name - not both."), True)
            End If
        End If


        ' A second connection reads the full list row for the ID just loaded, so every list-level
        ' check uses stored values rather than request fields.
        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            SQL = "SELECT PasswordLists.* "
            SQL += "FROM [PasswordLists] "
            SQL += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            command = New SqlClient.SqlCommand(SQL, con)
            command.Parameters.AddWithValue("@PasswordListID", [PasswordPermission].PasswordListID)
            ' If the list row were missing, none of the checks inside the loop would run; the
            ' inner join above reports that case earlier as a missing password.
            reader = command.ExecuteReader

            If reader.HasRows Then
                While reader.Read()

                    ' Check HMAC hash
                    If Passwordstate.Crypto.ValidateHMACHash(reader("PasswordListID") & reader("PrivatePasswordList") & reader("AuthenticationType"), reader("GUID")) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' Check the passed in API Key is correct for the Password List
                    If Common.ValidateAPIKey([PasswordPermission].PasswordListID, APIKey) = 0 Then
                        ' A return value of 0 from ValidateAPIKey counts as failure. The message
                        ' names the PasswordID because the list ID was derived from it.
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", [PasswordPermission].PasswordID), True)
                    End If

                    ' APIAllowedIPRanges is stored encrypted: CheckNullByte is applied to the raw
                    ' column, then AES_Decrypt. An empty result means the list sets no IP ranges
                    ' of its own.
                    IPRangesAES = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(reader("APIAllowedIPRanges")))

                    If IPRangesAES <> "" Then
                        ' With ranges set,
                        ' AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList decides
                        ' against the decrypted ranges whether the call is allowed.
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(IPRangesAES) Then
                            IPRangesOK = True
                        Else
                            IPRangesOK = False
                        End If
                    Else
                        IPRangesOK = True
                    End If

                    ' Uses the same message as the system-wide IP check in the verbs, so a caller
                    ' cannot tell which range list refused them.
                    If Not IPRangesOK Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    ' Private lists are refused for every verb; only the wording differs between
                    ' the delete and the add/change cases.
                    If reader("PrivatePasswordList").ToString() = "True" Then
                        If ForDelete = False Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & [PasswordPermission].PasswordListID & " is a Private Password List, and cannot have permissions manually applied to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & [PasswordPermission].PasswordListID & " is a Private Password List, so you are unable to delete permissions for it."), True)
                        End If
                    End If

                    ' Site rules apply only when adding or changing, so a permission can be
                    ' removed whatever site the grantee is on.
                    If ForDelete = False Then
                        ' SiteID comes from the list row and is passed as text.
                        ' CheckSiteLocationForUserOrSecurityGroup treats "0" as the Internal site
                        ' named in its messages.
                        CheckSiteLocationForUserOrSecurityGroup([PasswordPermission], reader("SiteID").ToString())
                    End If

                End While
            End If
            ' The reader is disposed here, but the connection's Using block is what closes the
            ' connection.
            reader.Dispose()

        End Using

    End Sub


    ''' <summary>
    ''' List-level counterpart of CheckPasswordPermissionsExist: it works on a PLPermission against
    ''' PasswordListsACL. It reports Forbidden when the grantee has no row for the list, and again
    ''' when a row already holds the requested permission (compared without regard to case). Unlike
    ''' the password-level check, it does not count duplicate rows.
    ''' </summary>
    Private Sub CheckPasswordListPermissionsExist(ByVal [PLPermission] As PLPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)

        Dim SQL As String = ""
        Dim command As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Dim PasswordListPermissionsExist As Boolean = False

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            ' User ID takes priority. Otherwise the resolved group ID passed in is matched, and
            ' SecurityGroupName appears only in messages.
            If [PLPermission].ApplyPermissionsForUserID <> "" Then
                SQL = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                SQL = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            command = New SqlClient.SqlCommand(SQL, con)

            If [PLPermission].ApplyPermissionsForUserID <> "" Then
                command.Parameters.AddWithValue("@PasswordListID", [PLPermission].PasswordListID)
                command.Parameters.AddWithValue("@UserID", [PLPermission].ApplyPermissionsForUserID)
            Else
                command.Parameters.AddWithValue("@PasswordListID", [PLPermission].PasswordListID)
                command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            reader = command.ExecuteReader

            If reader.HasRows Then
                While reader.Read()
                    ' Every row is compared, and a match in any row sets the flag.
                    If reader("Permissions").ToString().ToUpper() = [PLPermission].Permission.ToUpper() Then
                        PasswordListPermissionsExist = True
                    End If
                End While
            Else
                ' Zero rows means there is nothing to change, which is refused with its own
                ' message rather than treated as a fresh grant.
                If [PLPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordListID " & [PLPermission].PasswordListID & " for UserID '" & [PLPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordListID " & [PLPermission].PasswordListID & " for Security Group '" & SecurityGroupName & "'."), True)

                End If
            End If

            ' This runs after the no-rows branch, so a grantee whose rows all differ from the
            ' requested permission passes both checks.
            If PasswordListPermissionsExist Then
                If [PLPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & [PLPermission].Permission & "' applied to PasswordListID " & [PLPermission].PasswordListID & " for UserID '" & [PLPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & [PLPermission].Permission & "' applied to PasswordListID " & [PLPermission].PasswordListID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            command.Dispose()

        End Using

    End Sub


    ''' <summary>
    ''' Precondition for a change on PasswordsACL. The grantee must already have a row for this
    ''' password, no row may already hold the requested permission, and there must be only one row.
    ''' Example: one row "V" with a request for "M" passes; one row "M" with a request for "m"
    ''' (uppercased earlier) is refused as already applied; two rows are refused as duplicates.
    ''' </summary>
    Private Sub CheckPasswordPermissionsExist(ByVal [PasswordPermission] As PasswordPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)

        Dim SQL As String = ""
        Dim PasswordPermissionsExist As Boolean = False
        Dim PasswordPermissionsCount As Int32 = 0

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                SQL = "SELECT * FROM [PasswordsACL] WHERE (PasswordID = @PasswordID) AND (UserID = @UserID) "
            Else
                ' For groups the search uses the resolved ID passed in; an empty ID matches no row
                ' and leads to the no-permissions message.
                SQL = "SELECT * FROM [PasswordsACL] WHERE (PasswordID = @PasswordID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            Dim command As New SqlClient.SqlCommand(SQL, con)

            If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                command.Parameters.AddWithValue("@PasswordID", [PasswordPermission].PasswordID)
                command.Parameters.AddWithValue("@UserID", [PasswordPermission].ApplyPermissionsForUserID)
            Else
                command.Parameters.AddWithValue("@PasswordID", [PasswordPermission].PasswordID)
                command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            If Reader.HasRows Then
                While Reader.Read()
                    ' The stored value is uppercased as well, so a row stored as "v" still counts
                    ' as matching "V".
                    If Reader("Permissions").ToString().ToUpper() = [PasswordPermission].Permission.ToUpper() Then
                        PasswordPermissionsExist = True
                    End If
                    ' Counted for every row whether or not it matches, so duplicates are refused
                    ' even when neither row holds the requested permission.
                    PasswordPermissionsCount += 1
                End While
            Else
                ' With no rows, the two later checks find nothing to refuse; any refusal comes
                ' from this message.
                If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordID " & [PasswordPermission].PasswordID & " for UserID '" & [PasswordPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordID " & [PasswordPermission].PasswordID & " for Security Group '" & SecurityGroupName & "'."), True)

                End If
            End If

            If PasswordPermissionsExist Then
                If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & [PasswordPermission].Permission & "' applied to PasswordID " & [PasswordPermission].PasswordID & " for UserID '" & [PasswordPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & [PasswordPermission].Permission & "' applied to PasswordID " & [PasswordPermission].PasswordID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            ' More than one row for the same grantee and password is treated as a state that must
            ' be fixed in the user interface before this endpoint will change it.
            If PasswordPermissionsCount > 1 Then
                If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for PasswordID " & [PasswordPermission].PasswordID & " for UserID '" & [PasswordPermission].ApplyPermissionsForUserID & "'. You will need to resolve this manually via the user interface first."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for PasswordID " & [PasswordPermission].PasswordID & " for Security Group '" & SecurityGroupName & "'. You will need to resolve this manually via the user interface first."), True)
                End If
            End If

            command.Dispose()

        End Using

    End Sub


    ''' <summary>
    ''' Delete precondition for list ACLs. At least one row for the grantee on the list must match
    ''' the requested permission (case ignored), or any row counts when Permission is blank. Zero
    ''' rows and unmatched rows give the same "no matching Permissions" message, and duplicates are
    ''' not counted.
    ''' </summary>
    Private Sub CheckPasswordListPermissionsExistForDelete(ByVal [PLPermission] As PLPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)

        Dim SQL As String = ""
        Dim PasswordListPermissionsExist As Boolean = False

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            If [PLPermission].ApplyPermissionsForUserID <> "" Then
                SQL = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                SQL = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            Dim command As New SqlClient.SqlCommand(SQL, con)

            If [PLPermission].ApplyPermissionsForUserID <> "" Then
                command.Parameters.AddWithValue("@PasswordListID", [PLPermission].PasswordListID)
                command.Parameters.AddWithValue("@UserID", [PLPermission].ApplyPermissionsForUserID)
            Else
                command.Parameters.AddWithValue("@PasswordListID", [PLPermission].PasswordListID)
                command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            If Reader.HasRows Then
                While Reader.Read()

                    ' A blank Permission matches any row; for example, rows "V" and "M" both match
                    ' "", while "X" matches neither.
                    If [PLPermission].Permission = "" Then
                        PasswordListPermissionsExist = True
                    ElseIf Reader("Permissions").ToString().ToUpper() = [PLPermission].Permission.ToUpper() Then
                        PasswordListPermissionsExist = True
                    End If

                End While
            End If

            ' One check covers both the no-rows case and the rows-without-a-match case.
            If PasswordListPermissionsExist = False Then
                If [PLPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordListID " & [PLPermission].PasswordListID & " for UserID '" & [PLPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordListID " & [PLPermission].PasswordListID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            command.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Password-level version of the delete check above. It searches PasswordsACL by PasswordID
    ''' together with either the user ID or the resolved group ID, and treats a blank Permission as
    ''' matching any row.
    ''' </summary>
    Private Sub CheckPasswordPermissionsExistForDelete(ByVal [PasswordPermission] As PasswordPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)

        Dim SQL As String = ""
        Dim PasswordPermissionsExist As Boolean = False

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                SQL = "SELECT * FROM [PasswordsACL] WHERE (PasswordID = @PasswordID) AND (UserID = @UserID) "
            Else
                SQL = "SELECT * FROM [PasswordsACL] WHERE (PasswordID = @PasswordID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            Dim command As New SqlClient.SqlCommand(SQL, con)

            If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                command.Parameters.AddWithValue("@PasswordID", [PasswordPermission].PasswordID)
                command.Parameters.AddWithValue("@UserID", [PasswordPermission].ApplyPermissionsForUserID)
            Else
                command.Parameters.AddWithValue("@PasswordID", [PasswordPermission].PasswordID)
                command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            If Reader.HasRows Then
                While Reader.Read()

                    ' A blank Permission can reach this point only on delete, since
                    ' PerformPrechecks refuses it for add and change.
                    If [PasswordPermission].Permission = "" Then
                        PasswordPermissionsExist = True
                    ElseIf Reader("Permissions").ToString().ToUpper() = [PasswordPermission].Permission.ToUpper() Then
                        PasswordPermissionsExist = True
                    End If

                End While
            End If

            ' Runs after the loop, so one matching row among several is enough to allow the
            ' removal.
            If PasswordPermissionsExist = False Then
                If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordID " & [PasswordPermission].PasswordID & " for UserID '" & [PasswordPermission].ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordID " & [PasswordPermission].PasswordID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            command.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Requires a grantee from a compatible site. If the list is on site "0" (Internal), the
    ''' grantee must also be on "0". If the list is on any other site, the grantee may be on "0" or
    ''' on that same site. Examples: list 0 with user 3 is refused; list 5 with user 0 is allowed;
    ''' list 5 with user 5 is allowed; list 5 with user 3 is refused.
    ''' </summary>
    Private Sub CheckSiteLocationForUserOrSecurityGroup(ByVal [PasswordPermission] As PasswordPermission, ByVal PasswordListSiteID As String)

        Dim SecuritySiteID As String = ""

        If [PasswordPermission].ApplyPermissionsForUserID <> "" Then
            ' The lookup helper reports an unknown user itself; the site IDs are compared as text.
            SecuritySiteID = ReturnSiteIDForUserID([PasswordPermission].ApplyPermissionsForUserID)
            If PasswordListSiteID = "0" Then
                If SecuritySiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
                End If
            Else
                ' An Internal grantee ("0") is accepted on any remote-site list, so only a grantee
                ' on a different remote site is refused.
                If SecuritySiteID <> "0" Then ' it wont be an internal user account - but we need to check if it is the same Remote Site Location as the Password List
                    If SecuritySiteID <> PasswordListSiteID Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Password List - the User Account must be from 'Internal', or the same Remote Site Location as the Password List."), True)
                    End If
                End If
            End If
        End If

        If [PasswordPermission].ApplyPermissionsForSecurityGroupID <> "" Then
            ' Group ID and group name are each checked in their own block, and PerformPrechecks
            ' has already refused requests that give both.
            SecuritySiteID = ReturnSiteIDForSecurityGroupID([PasswordPermission].ApplyPermissionsForSecurityGroupID)
            If PasswordListSiteID = "0" Then
                If SecuritySiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
                End If
            Else
                If SecuritySiteID <> "0" Then ' it wont be an internal security group - but we need to check if it is the same Remote Site Location as the Password List
                    If SecuritySiteID <> PasswordListSiteID Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - the Security Group must be from 'Internal', or the same Remote Site Location as the Password List."), True)
                    End If
                End If
            End If
        End If

        If [PasswordPermission].ApplyPermissionsForSecurityGroupName <> "" Then
            ' The name lookup also refuses a name shared by several groups; this is where
            ' duplicate names are caught for add and change.
            SecuritySiteID = ReturnSiteIDForSecurityGroupName([PasswordPermission].ApplyPermissionsForSecurityGroupName)

            If PasswordListSiteID = "0" Then
                If SecuritySiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
                    Exit Sub
                End If
            Else
                If SecuritySiteID <> "0" Then ' it wont be an internal security group - but we need to check if it is the same Remote Site Location as the Password List
                    If SecuritySiteID <> PasswordListSiteID Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - the Security Group must be from 'Internal', or the same Remote Site Location as the Password List."), True)
                    End If
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Returns the user's SiteID as text. An unknown UserID is reported as Forbidden and MySiteID
    ''' stays empty. UserID is typed Object and is used both as the parameter value and in the
    ''' message text.
    ''' </summary>
    Private Function ReturnSiteIDForUserID(ByVal UserID As Object) As String

        Dim SQL As String = ""
        Dim MySiteID As String = ""

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            SQL = "SELECT SiteID "
            SQL += "FROM [UserAccounts] "
            SQL += "WHERE (UserID = @UserID)"

            Dim command As New SqlClient.SqlCommand(SQL, con)
            command.Parameters.AddWithValue("@UserID", UserID)

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            ' If several rows matched, the SiteID of the last row read is returned.
            If Reader.HasRows Then
                While Reader.Read()
                    MySiteID = Reader("SiteID").ToString()
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("UserID of " & UserID & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If
        End Using

        Return MySiteID

    End Function


    ''' <summary>
    ''' Same pattern as ReturnSiteIDForUserID, for a security group ID: the SiteID is returned as
    ''' text, and an unknown ID is reported as Forbidden.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupID(ByVal SecurityGroupID As Object) As String

        Dim SQL As String = ""
        Dim MySiteID As String = ""

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            SQL = "SELECT SiteID "
            SQL += "FROM [SecurityGroups] "
            SQL += "WHERE (SecurityGroupID = @SecurityGroupID)"

            Dim command As New SqlClient.SqlCommand(SQL, con)
            command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            If Reader.HasRows Then
                While Reader.Read()
                    MySiteID = Reader("SiteID").ToString()
                End While
            Else
                ' The wording mentions a password list even though this controller applies
                ' permissions to a single password.
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupID of " & SecurityGroupID & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If
        End Using

        Return MySiteID

    End Function


    ''' <summary>
    ''' Same as the ID lookup but searches by name, and counts rows so that a name shared by several
    ''' groups is refused with 400 Bad Request. Example: one match returns its SiteID; two matches
    ''' set SiteCount to 2 and report the duplicate; no match reports not found and leaves SiteCount
    ''' at 0.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupName(ByVal SecurityGroupName As Object) As String

        Dim SQL As String = ""
        Dim MySiteID As String = ""
        Dim SiteCount As Int32 = 0

        Using con = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            con.Open()

            SQL = "SELECT SiteID "
            SQL += "FROM [SecurityGroups] "
            SQL += "WHERE (SecurityGroupName = @SecurityGroupName)"

            Dim command As New SqlClient.SqlCommand(SQL, con)
            command.Parameters.AddWithValue("@SecurityGroupName", SecurityGroupName)

            Dim Reader As SqlClient.SqlDataReader = command.ExecuteReader

            If Reader.HasRows Then
                While Reader.Read()
                    MySiteID = Reader("SiteID").ToString()
                    SiteCount += 1
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupName of " & SecurityGroupName & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If

            ' Checked after the no-rows branch; a count of 0 or 1 passes this test.
            If SiteCount > 1 Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & SecurityGroupName & "' found. You will instead need to apply permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are applied."), True)
            End If

        End Using

        ' For a name shared by several groups this is the SiteID of the last row read.
        Return MySiteID

    End Function


End Class
