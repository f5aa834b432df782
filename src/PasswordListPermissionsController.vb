' Web API actions grant, change and remove one user account's or security group's permission on a
' password list. Each action runs the same gate sequence first: the server-wide anonymous-API,
' passive-node and maintenance checks, choosing the API key from the query string or the body, and
' the server-wide IP rule. PerformPrechecks then validates the body and the password list row. The
' matching private Add, Update or Delete routine resolves the list name and, for groups, the
' group's ID, name and kind, and passes them to Common.GrantListAccess, ModifyListAccess or
' RemoveListAccess. Each database step opens its own short-lived connection from the configured
' connection string.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.IO
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' The controller keeps no fields of its own beyond the inherited Request. The PLPermission body
''' object is passed through every helper and changed along the way: Permission is uppercased by
''' PerformPrechecks, and APIKey is overwritten before the response.
''' </summary>
Public Class PasswordListPermissionsController
    Inherits ApiController

    ''' <summary>
    ''' Grants a new permission and answers 201 Created, echoing the request body. APIKey is a
    ''' simple parameter and binds from the query string, while PLPermission binds from the body;
    ''' the query key takes precedence when both are given.
    ''' </summary>
    Function POST(PLPermission As PLPermission, Optional APIKey As String = "") As HttpResponseMessage
        Dim IsAppUsingAPIKeyForAuth As Boolean = False
        Dim MyAPIKey As String = ""

        ' These server-wide settings are checked before any key or body field is examined. The
        ' passive-node wording here speaks of updates or additions.
        If SystemSettings.AnonAPIAllowed = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        If Common.PassiveNode = True Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)

        ' The maintenance-mode test is delegated wholly to Common and sits between the server-wide
        ' gates and the key handling.
        Common.CheckMaintenanceMode()

        ' A non-empty query-string key wins and sets IsAppUsingAPIKeyForAuth to False; the body
        ' key is used only when the query key is empty, and then the flag is True. Example: query
        ' "k1" with body "k2" gives MyAPIKey "k1"; an empty query with body "k2" gives "k2"; both
        ' empty leave MyAPIKey empty.
        If APIKey <> "" Then 'Try System Setting
            IsAppUsingAPIKeyForAuth = False
            MyAPIKey = APIKey
        ElseIf PLPermission.APIKey <> "" Then
            MyAPIKey = PLPermission.APIKey
            IsAppUsingAPIKeyForAuth = True
        End If

        ' The flag is False exactly when the query key was taken, so this test reduces to
        ' PreventAPIKeyQS being on and a query key being present. A key sent only in the body
        ' never meets this condition.
        If SystemSettings.PreventAPIKeyQS = True And IsAppUsingAPIKeyForAuth = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        ' Blank here means neither source supplied a key. Whether a non-blank key actually belongs
        ' to the list is checked later, in PerformPrechecks, through Common.ValidateAPIKey.
        If MyAPIKey = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        ' SystemSettings.ValidIPAddress is the server-wide allowed-range test. A second range
        ' list, stored per password list, is checked in PerformPrechecks.
        If SystemSettings.ValidIPAddress = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

        Dim MyReason As String = ""
        ' Only the first value of a Reason header is kept, and without the header the reason stays
        ' empty. It reaches the Common access routine unchanged.
        If Request.Headers.Contains("Reason") Then MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()

        ' ForDelete False makes Permission mandatory and limited to V, M or A. It also turns on
        ' the site-location check for the target user or group.
        PerformPrechecks(PLPermission, MyAPIKey, False)

        AddPasswordListPermissions(PLPermission, MyReason)

        ' The key is overwritten before the body is serialized into the response, so the caller's
        ' key is not sent back. Permission in the response is already the uppercased value set by
        ' PerformPrechecks.
        PLPermission.APIKey = "Redacted"
        Return Request.CreateResponse(HttpStatusCode.Created, PLPermission)
    End Function

    ''' <summary>
    ''' Changes the permission of an existing grant and answers 200 OK. The gates match POST;
    ''' UpdatePasswordListPermissions additionally needs exactly one existing ACL row for the
    ''' target, holding a permission other than the requested one.
    ''' </summary>
    Function PUT(PLPermission As PLPermission, Optional APIKey As String = "") As HttpResponseMessage
        Dim IsAppUsingAPIKeyForAuth As Boolean = False
        Dim MyAPIKey As String = ""

        If SystemSettings.AnonAPIAllowed = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        If Common.PassiveNode = True Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)

        Common.CheckMaintenanceMode()

        If APIKey <> "" Then 'Try System Setting
            IsAppUsingAPIKeyForAuth = False
            MyAPIKey = APIKey
        ElseIf PLPermission.APIKey <> "" Then
            MyAPIKey = PLPermission.APIKey
            IsAppUsingAPIKeyForAuth = True
        End If

        If SystemSettings.PreventAPIKeyQS = True And IsAppUsingAPIKeyForAuth = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        If MyAPIKey = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        If SystemSettings.ValidIPAddress = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

        Dim MyReason As String = ""
        If Request.Headers.Contains("Reason") Then MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()

        ' The same ForDelete False rules apply as for POST, so an update must also send V, M or A
        ' and pass the site-location check.
        PerformPrechecks(PLPermission, MyAPIKey, False)

        UpdatePasswordListPermissions(PLPermission, MyReason)

        PLPermission.APIKey = "Redacted"
        Return Request.CreateResponse(HttpStatusCode.OK, PLPermission)
    End Function

    '############################################################################################

    Function Delete(PLPermission As PLPermission, Optional APIKey As String = "") As HttpResponseMessage
        ' Delete answers 204 No Content with no body, so unlike POST and PUT there is no APIKey to
        ' redact. Its passive-node message speaks of deletions.
        Dim IsAppUsingAPIKeyForAuth As Boolean = False
        Dim MyAPIKey As String = ""

        If SystemSettings.AnonAPIAllowed = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        If Common.PassiveNode = True Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Deletions to data are not allowed on the High Availability instance of Passwordstate."), True)

        Common.CheckMaintenanceMode()

        If APIKey <> "" Then 'Try System Setting
            IsAppUsingAPIKeyForAuth = False
            MyAPIKey = APIKey
        ElseIf PLPermission.APIKey <> "" Then
            MyAPIKey = PLPermission.APIKey
            IsAppUsingAPIKeyForAuth = True
        End If

        If SystemSettings.PreventAPIKeyQS = True And IsAppUsingAPIKeyForAuth = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        If MyAPIKey = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        If SystemSettings.ValidIPAddress = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

        Dim MyReason As String = ""
        If Request.Headers.Contains("Reason") Then MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()

        ' ForDelete True lets Permission be blank or any text and skips the site-location check. A
        ' blank Permission later matches any existing ACL row in
        ' CheckPasswordListPermissionsExistForDelete.
        PerformPrechecks(PLPermission, MyAPIKey, True)

        DeletePasswordListPermissions(PLPermission, MyReason)

        Return New HttpResponseMessage(HttpStatusCode.NoContent)
    End Function


    '############################################################################################
    '############################################################################################

    Private Sub AddPasswordListPermissions(PLPermission As PLPermission, ByVal MyReason As String)
        ' Gathers the values Common.GrantListAccess needs and picks the grantee kind. It runs
        ' after PerformPrechecks, which reads the same list row and looks up the user or group for
        ' the site check.
        Dim SqlQuery As String = ""
        Dim PasswordListName As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""
        Dim AccessType As String = ""

        ' A connection is opened just to read the list's display name. If the ID matched no row,
        ' the name stays empty.
        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT PasswordLists.PasswordList "
            SqlQuery += "FROM [PasswordLists] "
            SqlQuery += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    PasswordListName = SQLReader("PasswordList").ToString
                End While
            End If
        End Using


        ' Group details are read only when no UserID was given. PerformPrechecks reports requests
        ' that name both a user and a group, or both a group ID and a group name.
        If PLPermission.ApplyPermissionsForUserID = "" Then

            ' Check Security Group type
            Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnection1.Open()

                SqlQuery = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SqlQuery += "FROM [SecurityGroups] "

                ' The WHERE clause and its parameter are chosen by the same test. The command
                ' therefore always carries exactly the one parameter its text refers to.
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SqlQuery += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SqlQuery += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupID", PLPermission.ApplyPermissionsForSecurityGroupID)
                Else
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupName", PLPermission.ApplyPermissionsForSecurityGroupName)
                End If

                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
                If SQLReader.HasRows Then
                    While SQLReader.Read
                        SecurityGroupID = SQLReader("SecurityGroupID").ToString
                        SecurityGroupName = SQLReader("SecurityGroupName").ToString

                        ' ADSecurityGroup is read as a bit column, whose Boolean value converts to
                        ' the text "True" or "False", so every other case counts as local. If
                        ' several rows match, the last row read supplies the ID, name and kind.
                        If SQLReader("ADSecurityGroup").ToString = "True" Then
                            AccessType = "Active Directory Security Group"
                        Else
                            AccessType = "Local Security Group"
                        End If
                    End While
                End If
            End Using
        End If

        ' A user grant passes the request's UserID and an empty group name. A group grant passes
        ' the resolved SecurityGroupID, so a request made by name still reaches GrantListAccess
        ' with an ID. The mobile access value always comes from
        ' SystemSettings.MobileAccessPermissionsDefault, not from the request.
        If PLPermission.ApplyPermissionsForUserID <> "" Then
            Common.GrantListAccess("User Account", PLPermission.ApplyPermissionsForUserID, PLPermission.PasswordListID, PasswordListName, "", PLPermission.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, False, MyReason)
        Else
            If AccessType = "Active Directory Security Group" Then
                Common.GrantListAccess("Active Directory Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, False, MyReason)
            Else
                Common.GrantListAccess("Local Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, False, MyReason)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same list and group lookups as AddPasswordListPermissions. It then checks the
    ''' existing ACL rows with CheckPasswordListPermissionsExist before calling
    ''' Common.ModifyListAccess.
    ''' </summary>
    Private Sub UpdatePasswordListPermissions(PLPermission As PLPermission, ByVal MyReason As String)
        Dim SqlQuery As String = ""
        Dim PasswordListName As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""
        Dim AccessType As String = ""

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT PasswordLists.PasswordList "
            SqlQuery += "FROM [PasswordLists] "
            SqlQuery += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)

            ' This reader is used only to take the list name, which ModifyListAccess receives
            ' together with the ID.
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    PasswordListName = SQLReader("PasswordList").ToString
                End While
            End If
        End Using


        If PLPermission.ApplyPermissionsForUserID = "" Then

            ' Check Security Group type
            Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnection1.Open()

                SqlQuery = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SqlQuery += "FROM [SecurityGroups] "
                ' The lookup is by ID or by name, as in the add path. For PUT, a name shared by
                ' several groups was already reported as BadRequest by
                ' ReturnSiteIDForSecurityGroupName during the prechecks.
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SqlQuery += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SqlQuery += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupID", PLPermission.ApplyPermissionsForSecurityGroupID)
                Else
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupName", PLPermission.ApplyPermissionsForSecurityGroupName)
                End If

                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
                If SQLReader.HasRows Then
                    While SQLReader.Read
                        SecurityGroupID = SQLReader("SecurityGroupID").ToString
                        SecurityGroupName = SQLReader("SecurityGroupName").ToString

                        ' The same "True" text test decides between the Active Directory and local
                        ' branches further down.
                        If SQLReader("ADSecurityGroup").ToString = "True" Then
                            AccessType = "Active Directory Security Group"
                        Else
                            AccessType = "Local Security Group"
                        End If
                    End While
                End If
            End Using
        End If

        ' The resolved SecurityGroupID, not the request's value, is used for the ACL lookup, so a
        ' group named by name is matched on its ID. For users the request's UserID is used
        ' directly.
        CheckPasswordListPermissionsExist(PLPermission, SecurityGroupID, SecurityGroupName)

        If PLPermission.ApplyPermissionsForUserID <> "" Then
            ' ModifyListAccess receives the new permission letter, already uppercased, along with
            ' the system default for mobile access.
            Common.ModifyListAccess("User Account", PLPermission.ApplyPermissionsForUserID, PLPermission.PasswordListID, PasswordListName, "", PLPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
        Else
            If AccessType = "Active Directory Security Group" Then
                Common.ModifyListAccess("Active Directory Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
            Else
                Common.ModifyListAccess("Local Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same lookups as the add and update paths.
    ''' CheckPasswordListPermissionsExistForDelete then confirms a matching ACL row before
    ''' Common.RemoveListAccess runs, and Common.RecommendPasswordReset is called last.
    ''' </summary>
    Private Sub DeletePasswordListPermissions(PLPermission As PLPermission, ByVal MyReason As String)
        Dim SqlQuery As String = ""
        Dim PasswordListName As String = ""
        Dim SecurityGroupID As String = ""
        Dim SecurityGroupName As String = ""
        Dim AccessType As String = ""

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT PasswordLists.PasswordList "
            SqlQuery += "FROM [PasswordLists] "
            SqlQuery += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)

            ' The list name read here is passed both to RemoveListAccess and to
            ' RecommendPasswordReset.
            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    PasswordListName = SQLReader("PasswordList").ToString
                End While
            End If
        End Using


        ' Delete skips the site check, where duplicate group names are counted, so more than one
        ' matching row is refused here as well.
        If PLPermission.ApplyPermissionsForUserID = "" Then

            ' Check Security Group type
            Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                SQLConnection1.Open()

                SqlQuery = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                SqlQuery += "FROM [SecurityGroups] "
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SqlQuery += "WHERE (SecurityGroupID = @SecurityGroupID)"
                Else
                    SqlQuery += "WHERE (SecurityGroupName = @SecurityGroupName)"
                End If

                Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
                If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupID", PLPermission.ApplyPermissionsForSecurityGroupID)
                Else
                    SQLCmd.Parameters.AddWithValue("@SecurityGroupName", PLPermission.ApplyPermissionsForSecurityGroupName)
                End If

                Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
                ' GroupCount counts every row matched by the ID or the name. For example, two
                ' groups sharing the requested name give 2, which triggers the BadRequest below.
                Dim GroupCount As Int32 = 0
                If SQLReader.HasRows Then
                    While SQLReader.Read
                        SecurityGroupID = SQLReader("SecurityGroupID").ToString
                        SecurityGroupName = SQLReader("SecurityGroupName").ToString
                        GroupCount += 1

                        ' The kind is taken from the last row read. With a single match, that row
                        ' decides which RemoveListAccess branch runs.
                        If SQLReader("ADSecurityGroup").ToString = "True" Then
                            AccessType = "Active Directory Security Group"
                        Else
                            AccessType = "Local Security Group"
                        End If
                    End While
                End If
                If GroupCount > 1 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & PLPermission.ApplyPermissionsForSecurityGroupName & "' found. You will instead need to delete permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are removed."), True)
                End If
            End Using
        End If

        ' The group ID passed here is the one resolved above. If no group row matched, it is still
        ' empty when the ACL query runs.
        CheckPasswordListPermissionsExistForDelete(PLPermission, SecurityGroupID, SecurityGroupName)

        If PLPermission.ApplyPermissionsForUserID <> "" Then
            ' PLPermission.Permission is forwarded as given after uppercasing, so a blank value
            ' reaches RemoveListAccess blank.
            Common.RemoveListAccess("User Account", PLPermission.ApplyPermissionsForUserID, PLPermission.PasswordListID, PasswordListName, "", PLPermission.Permission, MyReason)
        Else
            If AccessType = "Active Directory Security Group" Then
                Common.RemoveListAccess("Active Directory Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, MyReason)
            Else
                Common.RemoveListAccess("Local Security Group", SecurityGroupID, PLPermission.PasswordListID, PasswordListName, SecurityGroupName, PLPermission.Permission, MyReason)
            End If
        End If

        ' This runs after the access removal on each of the three branches, with only the list ID
        ' and list name filled in.
        Common.RecommendPasswordReset(PLPermission.PasswordListID, "", PasswordListName, "", "")

    End Sub

    ''' <summary>
    ''' Checks the shape of the body, then loads the list row and applies the per-list checks in a
    ''' fixed order: HMAC integrity, API key, per-list IP ranges, propagation, private list, folder,
    ''' and, for add and update only, the site match. ForDelete changes the wording of the messages
    ''' and relaxes the Permission and site rules.
    ''' </summary>
    Private Sub PerformPrechecks(PLPermission As PLPermission, ByVal APIKey As String, ByVal ForDelete As Boolean)
        Dim SqlQuery As String = ""
        Dim AllowedIPRange As Boolean = True
        Dim MyAllowedIPs As String = ""

        ' Uppercasing in place changes the caller's object, so every later comparison, the ACL
        ' match and the echoed response all see the uppercase letter. For example, "m" becomes "M"
        ' and passes the V/M/A test.
        PLPermission.Permission = PLPermission.Permission.ToString.ToUpper

        If PLPermission.PasswordListID = "" Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordListID not specified for API when applying Password List Permissions."), True)
        ' With ForDelete True both Permission tests are skipped, so a delete may send blank or any
        ' text. For example, "X" passes here and fails only later, when no ACL row holds "X".
        If PLPermission.Permission = "" And ForDelete = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Permission property is blank, which is not allowed when applying permissions to a Password List."), True)
        If PLPermission.Permission.ToUpper <> "V" And PLPermission.Permission.ToUpper <> "M" And PLPermission.Permission.ToUpper <> "A" And ForDelete = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("An invalid Permission property was specified when applying permissions to a Password List - only V, M or A can be used."), True)

        ' Exactly one target must be chosen: UserID, SecurityGroupID or SecurityGroupName. These
        ' three tests report no target, a user together with either group field, and a group ID
        ' together with a group name. For example, UserID "5" with SecurityGroupName "Admins"
        ' gives the user-or-group message.
        If PLPermission.ApplyPermissionsForUserID = "" And PLPermission.ApplyPermissionsForSecurityGroupID = "" And PLPermission.ApplyPermissionsForSecurityGroupName = "" Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if permissions are being applied for a User Account or Security group for the Password List."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if you are deleting permissions for a User Account or Security group for the Password List."), True)
            End If
        End If

        If PLPermission.ApplyPermissionsForUserID <> "" And (PLPermission.ApplyPermissionsForSecurityGroupID <> "" Or PLPermission.ApplyPermissionsForSecurityGroupName <> "") Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Password List, specify either a User's account or Security Group - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Password List, specify either a User's account or Security Group - not both."), True)
            End If
        End If

        If (PLPermission.ApplyPermissionsForSecurityGroupID <> "" And PLPermission.ApplyPermissionsForSecurityGroupName <> "") Then
            If ForDelete = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Password List, specify either the Security Group ID or Name - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Password List, specify either the Security Group ID or Name - not both."), True)
            End If
        End If

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            ' All columns are selected because the checks below need PasswordListID,
            ' PrivatePasswordList, AuthenticationType, GUID, APIAllowedIPRanges,
            ' PropagatePermissions, Folder and SiteID from this one row.
            SqlQuery = "SELECT PasswordLists.* "
            SqlQuery += "FROM [PasswordLists] "
            SqlQuery += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    ' The HMAC input is the string concatenation of the list ID, the private flag
                    ' and the authentication type. It is validated against the bytes stored in the
                    ' GUID column of the same row.
                    If Not Crypto.ValidateHMACHash(SQLReader("PasswordListID") & SQLReader("PrivatePasswordList") & SQLReader("AuthenticationType"), CType(SQLReader("GUID"), Byte())) Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)

                    ' A return value of 0 from Common.ValidateAPIKey is treated as failure for
                    ' this list ID and key pair; any other value lets the checks continue.
                    If Common.ValidateAPIKey(PLPermission.PasswordListID, APIKey) = 0 Then Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", PLPermission.PasswordListID), True)

                    ' The per-list ranges are stored encrypted and may be null, so
                    ' Common.CheckNullByte is applied before AES_Decrypt. An empty result means
                    ' the list has no range restriction, and AllowedIPRange stays True.
                    MyAllowedIPs = Crypto.AES_Decrypt(Common.CheckNullByte(SQLReader("APIAllowedIPRanges")))
                    If MyAllowedIPs <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(MyAllowedIPs) Then AllowedIPRange = True Else AllowedIPRange = False
                    Else
                        AllowedIPRange = True
                    End If
                    If AllowedIPRange = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

                    ' PropagatePermissions, PrivatePasswordList and Folder are bit columns
                    ' compared by their "True" text. Each one blocks both adding and deleting, and
                    ' ForDelete chooses the wording.
                    If SQLReader("PropagatePermissions").ToString = "True" Then
                        If ForDelete = False Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is receiving permissions from a propagating parent folder, and cannot have permissions manually applied to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is receiving permissions from a propagating parent folder, so you are unable to delete permissions for it."), True)
                        End If
                    End If
                    If SQLReader("PrivatePasswordList").ToString = "True" Then
                        If ForDelete = False Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is a Private Password List, and cannot have permissions manually applied to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is a Private Password List, so you are unable to delete permissions for it."), True)
                        End If
                    End If
                    If SQLReader("Folder").ToString = "True" Then
                        If ForDelete = False Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is Folder and not a Password List, and cannot have permissions manually applied to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("PasswordList of ID " & PLPermission.PasswordListID & " is Folder and not a Password List, so you are unable to delete permissions for it."), True)
                        End If
                    End If

                    ' Site matching runs only for add and update. It is also where an unknown
                    ' UserID, group ID or group name, or a group name shared by several groups,
                    ' gets reported.
                    If ForDelete = False Then CheckSiteLocationForUserOrSecurityGroup(PLPermission, SQLReader("SiteID").ToString)
                End While
            Else
                ' HasRows False means the ID matched no list, which is reported as 404 NotFound
                ' rather than Forbidden.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordListID '{0}' Not Found in the Database.", PLPermission.PasswordListID), True)
            End If

            SQLReader.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Used by update: the target must already hold exactly one ACL row on the list, with a
    ''' permission different from the requested one. Example: one row "V" with request "M" passes;
    ''' request "V" gives the already-applied message; no rows give the no-permissions message; rows
    ''' "V" and "A" with request "M" give the duplicate-permissions message.
    ''' </summary>
    Private Sub CheckPasswordListPermissionsExist(PLPermission As PLPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)
        Dim SqlQuery As String = ""
        Dim DuplicatePermissions As Boolean = False
        Dim ExistingPermissions As Integer = 0

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            ' The query text and its parameters are picked by the same UserID test. The user query
            ' binds @UserID, and the group query binds the SecurityGroupID resolved by the caller.
            If PLPermission.ApplyPermissionsForUserID <> "" Then
                SqlQuery = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                SqlQuery = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            If PLPermission.ApplyPermissionsForUserID <> "" Then
                SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)
                SQLCmd.Parameters.AddWithValue("@UserID", PLPermission.ApplyPermissionsForUserID)
            Else
                SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)
                SQLCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    ' The stored Permissions text is compared case-insensitively with the
                    ' uppercased request. DuplicatePermissions only records a match, while
                    ' ExistingPermissions counts every row for the more-than-one test below.
                    If SQLReader("Permissions").ToString.ToUpper = PLPermission.Permission.ToUpper Then DuplicatePermissions = True
                    ExistingPermissions = ExistingPermissions + 1
                End While
            Else
                If PLPermission.ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for UserID '" & CStr(PLPermission.ApplyPermissionsForUserID) & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for Security Group '" & CStr(SecurityGroupName) & "'."), True)
                End If
            End If
            ' The duplicate-type test comes before the row-count test. With two rows, one of which
            ' equals the request, the already-applied message is issued first.
            If DuplicatePermissions Then
                If PLPermission.ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & CStr(PLPermission.Permission) & "' applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for UserID '" & CStr(PLPermission.ApplyPermissionsForUserID) & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & CStr(PLPermission.Permission) & "' applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for Security Group '" & CStr(SecurityGroupName) & "'."), True)
                End If
            End If
            If ExistingPermissions > 1 Then
                If PLPermission.ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for PasswordListID " & CStr(PLPermission.PasswordListID) & " for UserID '" & CStr(PLPermission.ApplyPermissionsForUserID) & "'. You will need to resolve this manually via the user interface first."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for PasswordListID " & CStr(PLPermission.PasswordListID) & " for Security Group '" & CStr(SecurityGroupName) & "'. You will need to resolve this manually via the user interface first."), True)
                End If
            End If

            SQLCmd.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Used by delete. Unlike the update check, this passes as soon as one row matches, and extra
    ''' rows are not refused. Example: rows "V" and "M" with request "M" pass, request "A" fails,
    ''' and a blank request passes.
    ''' </summary>
    Private Sub CheckPasswordListPermissionsExistForDelete(PLPermission As PLPermission, ByVal SecurityGroupID As String, ByVal SecurityGroupName As String)
        Dim SqlQuery As String = ""
        Dim PermissionExists As Boolean = False

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            If PLPermission.ApplyPermissionsForUserID <> "" Then
                SqlQuery = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                SqlQuery = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            If PLPermission.ApplyPermissionsForUserID <> "" Then
                SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)
                SQLCmd.Parameters.AddWithValue("@UserID", PLPermission.ApplyPermissionsForUserID)
            Else
                SQLCmd.Parameters.AddWithValue("@PasswordListID", PLPermission.PasswordListID)
                SQLCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    ' If Permission being passed in is blank, then just check there is at least one permission - if it is not blank, then match up the requested permission type (M, V or A), and delete only that permission
                    If PLPermission.Permission = "" Then
                        PermissionExists = True
                    Else
                        If SQLReader("Permissions").ToString.ToUpper = PLPermission.Permission.ToUpper Then PermissionExists = True
                    End If
                End While
            End If

            ' PermissionExists stays False both when there are no rows and when no row carries the
            ' requested letter, so both cases share one message.
            If PermissionExists = False Then
                If PLPermission.ApplyPermissionsForUserID <> "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for UserID '" & CStr(PLPermission.ApplyPermissionsForUserID) & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to PasswordListID " & CStr(PLPermission.PasswordListID) & " for Security Group '" & CStr(SecurityGroupName) & "'."), True)
                End If
            End If

            SQLCmd.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Compares the site of the target user or group with the list's SiteID, where "0" is the value
    ''' the messages call Internal. An Internal list needs an Internal target; a list on another
    ''' site accepts an Internal target or one from the same site. Example: list "3" with user "0"
    ''' or "3" passes, user "5" fails; list "0" with user "3" fails.
    ''' </summary>
    Private Sub CheckSiteLocationForUserOrSecurityGroup(PLPermission As PLPermission, ByVal PasswordListSiteID As String)
        Dim SiteID As String = ""

        If PLPermission.ApplyPermissionsForUserID <> "" Then
            SiteID = ReturnSiteIDForUserID(PLPermission.ApplyPermissionsForUserID)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
            Else
                If SiteID <> "0" And SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Password List - the User Account must be from 'Internal', or the same Remote Site Location as the Password List."), True)
            End If
        End If

        ' The three blocks are tested independently, and the SiteID variable is reused between
        ' them. Which block runs depends on which target field PerformPrechecks left set.
        If PLPermission.ApplyPermissionsForSecurityGroupID <> "" Then
            SiteID = ReturnSiteIDForSecurityGroupID(PLPermission.ApplyPermissionsForSecurityGroupID)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
            Else
                If SiteID <> "0" And SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - the Security Group must be from 'Internal', or the same Remote Site Location as the Password List."), True)
            End If
        End If

        ' A name lookup goes through ReturnSiteIDForSecurityGroupName, which also reports names
        ' shared by several groups before this comparison uses the site.
        If PLPermission.ApplyPermissionsForSecurityGroupName <> "" Then
            SiteID = ReturnSiteIDForSecurityGroupName(PLPermission.ApplyPermissionsForSecurityGroupName)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - they both must be set to 'Internal'."), True)
            Else
                If SiteID <> "0" And SiteID <> PasswordListSiteID Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Password List - the Security Group must be from 'Internal', or the same Remote Site Location as the Password List."), True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the SiteID of the user as text, from the last row read. An unknown UserID gets a
    ''' Forbidden message and leaves SiteID empty, which fails both comparisons: "" differs from
    ''' "0", and from any other list site too.
    ''' </summary>
    Private Function ReturnSiteIDForUserID(ByVal UserID As Object) As String
        Dim SqlQuery As String = ""
        Dim SiteID As String = ""

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT SiteID "
            SqlQuery += "FROM [UserAccounts] "
            SqlQuery += "WHERE (UserID = @UserID)"

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@UserID", UserID)

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    SiteID = SQLReader("SiteID").ToString
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("UserID of " & UserID & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If
        End Using

        Return SiteID
    End Function

    ''' <summary>
    ''' Same pattern as ReturnSiteIDForUserID, looked up by SecurityGroupID; an unknown ID gets a
    ''' Forbidden message and an empty SiteID.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupID(ByVal SecurityGroupID As Object) As String
        Dim SqlQuery As String = ""
        Dim SiteID As String = ""

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT SiteID "
            SqlQuery += "FROM [SecurityGroups] "
            SqlQuery += "WHERE (SecurityGroupID = @SecurityGroupID)"

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    SiteID = SQLReader("SiteID").ToString
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupID of " & SecurityGroupID & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If
        End Using

        Return SiteID
    End Function

    ''' <summary>
    ''' Also counts the matching rows. A name shared by several groups gives BadRequest, pointing to
    ''' the group-ID property, because the name alone cannot pick one group's site. With one match,
    ''' SiteID is that group's site.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupName(ByVal SecurityGroupName As Object) As String
        Dim SqlQuery As String = ""
        Dim SiteID As String = ""
        Dim GroupCount As Integer = 0

        Using SQLConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConnection1.Open()

            SqlQuery = "SELECT SiteID "
            SqlQuery += "FROM [SecurityGroups] "
            SqlQuery += "WHERE (SecurityGroupName = @SecurityGroupName)"

            Dim SQLCmd As New SqlCommand(SqlQuery, SQLConnection1)
            SQLCmd.Parameters.AddWithValue("@SecurityGroupName", SecurityGroupName)

            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()
            If SQLReader.HasRows Then
                While SQLReader.Read
                    SiteID = SQLReader("SiteID").ToString
                    GroupCount = GroupCount + 1
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupName of " & SecurityGroupName & " was not found in the database when trying to apply Permissions to a Password List."), True)
            End If

            ' The count is tested after the reader loop, so an unknown name is reported as not
            ' found, and a duplicated name as BadRequest, in separate branches.
            If GroupCount > 1 Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & SecurityGroupName & "' found. You will instead need to apply permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are applied."), True)
            End If
        End Using

        Return SiteID
    End Function


End Class
