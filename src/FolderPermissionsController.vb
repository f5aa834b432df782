' Handles Web API requests that grant, change and remove a user's or security group's permission
' on a folder, which is stored as a PasswordLists row whose Folder column marks it as a folder
' rather than a password list. Each verb runs the same gate sequence: anonymous API switch,
' passive-node block, maintenance mode, API key source and presence, and system IP ranges. It then
' reads an optional Reason header and calls PerformPrechecks before the matching Add, Update or
' Delete routine. PerformPrechecks must come first, because besides validating it overwrites
' FolderName and PropagatePermissions on the request object from the folder row, and the write
' routines rely on both. The write routines resolve a security group by ID or name, choose a
' principal type string, and hand the ACL change and optional propagation to Common.
Imports System.Data.SqlClient
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Configuration
Imports System.Web.Http.Controllers
Imports System.Security.Principal
Imports Newtonsoft
Imports Newtonsoft.Json

''' <summary>
''' One instance serves one request, and no fields are kept. All state lives in locals and in the
''' bound FolderPermission object, which each step reads and mutates in turn. Every database step
''' opens its own connection from the same named connection string.
''' </summary>
Public Class FolderPermissionsController
    Inherits System.Web.Http.ApiController

#Region "POST"
    ''' <summary>
    ''' Creates a permission entry. A query-string key wins over a body key when both are present,
    ''' and UsingAPIKey ends up True only when the body key is taken. Example: APIKey=abc in the
    ''' query plus a body key gives MyAPIKey=abc and UsingAPIKey=False, so with PreventAPIKeyQS on
    ''' the query-string check below reports a 403.
    ''' </summary>
    Function POST(FolderPermission As FolderPermission, Optional APIKey As String = "") As HttpResponseMessage

        ' Check Anon API Enabled
        If Not SystemSettings.AnonAPIAllowed Then
            ' These gates report through Common.ShowHttpResponseMessage, and their order decides
            ' which status a caller sees when several conditions hold at once.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Check Passive Node
        If Common.PassiveNode Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
        End If

        ' Check Maintenance Mode
        Common.CheckMaintenanceMode()

        ' Setting API Key variables
        Dim UsingAPIKey As Boolean = False : Dim MyAPIKey As String = ""
        If APIKey <> "" Then
            ' UsingAPIKey stays False on this branch, which is exactly the condition the
            ' query-string ban below tests for.
            UsingAPIKey = False : MyAPIKey = APIKey
        ElseIf FolderPermission.APIKey <> "" Then
            MyAPIKey = FolderPermission.APIKey : UsingAPIKey = True
        End If

        ' Check API Key is allowed
        If SystemSettings.PreventAPIKeyQS And UsingAPIKey = False And APIKey <> "" Then
            ' Only a query-string key can trip this, since UsingAPIKey is False with a non-blank
            ' APIKey only after the first branch above.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        ' Check API Key is not blank
        If MyAPIKey = "" Then
            ' MyAPIKey is blank only when neither the query string nor the body supplied a key.
            ' The key's validity for this folder is checked later, in PerformPrechecks.
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        ' Check API Key is Valid IP
        If Not SystemSettings.ValidIPAddress Then
            ' This is the system-wide allow-list; a per-folder range list is checked separately in
            ' PerformPrechecks.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' Get Reason
        Dim Reason As String = ""
        ' Reason is optional, and when the header repeats only its first value is kept. In this
        ' controller it is passed on only to the Common propagation calls.
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Runs before AddFolderPermissions because it upper-cases Permission and fills FolderName
        ' and PropagatePermissions from the folder row, replacing any values the client sent.
        PerformPrechecks(FolderPermission, MyAPIKey, False)
        AddFolderPermissions(FolderPermission, Reason)

        ' Clean-up API Key
        FolderPermission.APIKey = "Redacted"

        ' The key was overwritten just above, so the 201 body echoes the request without the
        ' caller's API key.
        Return Request.CreateResponse(HttpStatusCode.Created, FolderPermission)

    End Function
#End Region

#Region "PUT"
    ''' <summary>
    ''' Changes the letter of an existing permission entry. The gates are identical to POST,
    ''' followed by PerformPrechecks in non-delete mode and UpdateFolderPermissions, and the answer
    ''' is 200 with the redacted request object.
    ''' </summary>
    Function PUT(FolderPermission As FolderPermission, Optional APIKey As String = "") As HttpResponseMessage

        ' Check Anon API Enabled
        If Not SystemSettings.AnonAPIAllowed Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Check Passive Node
        If Common.PassiveNode Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
        End If

        ' Check Maintenance Mode
        Common.CheckMaintenanceMode()

        ' Setting API Key variables
        Dim UsingAPIKey As Boolean = False : Dim MyAPIKey As String = ""
        If APIKey <> "" Then
            UsingAPIKey = False : MyAPIKey = APIKey
        ElseIf FolderPermission.APIKey <> "" Then
            MyAPIKey = FolderPermission.APIKey : UsingAPIKey = True
        End If

        ' Check API Key is allowed
        If SystemSettings.PreventAPIKeyQS And UsingAPIKey = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        ' Check API Key is not blank
        If MyAPIKey = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        ' Check API Key is Valid IP
        If Not SystemSettings.ValidIPAddress Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' Get Reason
        Dim Reason As String = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Non-delete mode, so Permission must be V, M or A, and the user's or group's site
        ' location is compared with the folder's.
        PerformPrechecks(FolderPermission, MyAPIKey, False)
        UpdateFolderPermissions(FolderPermission, Reason)

        ' Clean-up API Key
        FolderPermission.APIKey = "Redacted"

        Return Request.CreateResponse(HttpStatusCode.OK, FolderPermission)

    End Function
#End Region

#Region "DELETE"
    ''' <summary>
    ''' Removes a permission entry. The gates match POST apart from the passive-node wording.
    ''' PerformPrechecks runs in delete mode, which allows a blank Permission and skips the
    ''' site-location check.
    ''' </summary>
    Function Delete(FolderPermission As FolderPermission, Optional APIKey As String = "") As HttpResponseMessage

        ' Check Anon API Enabled
        If Not SystemSettings.AnonAPIAllowed Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Check Passive Node
        If Common.PassiveNode Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Deletions to data are not allowed on the High Availability instance of Passwordstate."), True)
        End If

        ' Check Maintenance Mode
        Common.CheckMaintenanceMode()

        ' Setting API Key variables
        Dim UsingAPIKey As Boolean = False : Dim MyAPIKey As String = ""
        If APIKey <> "" Then
            UsingAPIKey = False : MyAPIKey = APIKey
        ElseIf FolderPermission.APIKey <> "" Then
            MyAPIKey = FolderPermission.APIKey : UsingAPIKey = True
        End If

        ' Check API Key is allowed
        If SystemSettings.PreventAPIKeyQS And UsingAPIKey = False And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Body of your Request instead."), True)
        End If

        ' Check API Key is not blank
        If MyAPIKey = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey is blank - please specify appropriate System Setting or Password List API Key."), True)
        End If

        ' Check API Key is Valid IP
        If Not SystemSettings.ValidIPAddress Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' Get Reason
        Dim Reason As String = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Passing True also switches every precheck message to deletion wording.
        PerformPrechecks(FolderPermission, MyAPIKey, True)
        DeleteFolderPermissions(FolderPermission, Reason)

        ' A 204 carries no body, so nothing is echoed back and no redaction step is needed.
        Return New HttpResponseMessage(HttpStatusCode.NoContent)

    End Function

    ''' <summary>
    ''' Resolves the target principal, confirms a matching ACL row exists, then removes access
    ''' through Common. When the folder row had PropagatePermissions set, it also calls the
    ''' propagate-delete variant with the Reason.
    ''' </summary>
    Private Sub DeleteFolderPermissions(FolderPermission As FolderPermission, MyReason As String)

        Dim Query As String = "", SecurityGroupID As String = "", SecurityGroupName As String = ""
        Dim ActiveDirectory As String = "", ADSecurityGroup As String = ""

        ' The group lookup runs only for group requests. For a user request SecurityGroupID and
        ' SecurityGroupName stay blank, and the ACL check filters by UserID instead.
        If FolderPermission.ApplyPermissionsForUserID = "" Then
            Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlConnection1.Open()

                Query = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                Query += "FROM [SecurityGroups] "
                ' PerformPrechecks refuses a request carrying both group ID and name, so the ID
                ' filter is used whenever an ID was given and the name filter otherwise.
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    Query += "WHERE (SecurityGroupName = @SecurityGroupName)"
                Else
                    Query += "WHERE (SecurityGroupID = @SecurityGroupID)"
                End If
                Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupName", FolderPermission.ApplyPermissionsForSecurityGroupName)
                Else
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupID", FolderPermission.ApplyPermissionsForSecurityGroupID)
                End If

                Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                Dim GroupCount As Int32 = 0
                If sqlReader.HasRows Then
                    While sqlReader.Read()
                        ' Each row read overwrites the three values, so after the loop they
                        ' describe the last row returned.
                        SecurityGroupID = sqlReader("SecurityGroupID").ToString() : SecurityGroupName = sqlReader("SecurityGroupName").ToString()
                        ADSecurityGroup = sqlReader("ADSecurityGroup").ToString()
                        GroupCount += 1
                        ' ADSecurityGroup is a bit column, and its Boolean.ToString form is
                        ' "True" or "False".
                        If ADSecurityGroup = "True" Then
                            ' The principal type string set here selects the branch below and is
                            ' passed verbatim to Common.
                            ActiveDirectory = "Active Directory Security Group"
                        Else
                            ActiveDirectory = "Local Security Group"
                        End If
                    End While
                End If
                ' Only a name lookup can return several rows, since the code allows for groups
                ' sharing a name. Add and update catch the same case in
                ' ReturnSiteIDForSecurityGroupName, but that runs only outside delete mode, hence
                ' this separate check. Example: two groups named Admins give GroupCount 2 and a
                ' 400.
                If GroupCount > 1 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & FolderPermission.ApplyPermissionsForSecurityGroupName & "' found. You will instead need to delete permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are removed."), True)
                End If
            End Using
        End If

        ' Check they have permissions first
        CheckPasswordListPermissionsExistForDelete(FolderPermission, SecurityGroupID, SecurityGroupName)

        ' Branch order: a user ID wins. Otherwise the ActiveDirectory string decides, and an empty
        ' string, as when no group row was read, falls to the local-group branch.
        If Not FolderPermission.ApplyPermissionsForUserID = "" Then

            Common.RemoveFolderAccess("User Account", FolderPermission.ApplyPermissionsForUserID, FolderPermission.FolderID, FolderPermission.FolderName, "", FolderPermission.Permission)
            ' PropagatePermissions holds the folder row's bit column as text, set in
            ' PerformPrechecks, so only the exact string True enables propagation.
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderDeletePermissions("User Account", FolderPermission.FolderID, FolderPermission.ApplyPermissionsForUserID, "", FolderPermission.Permission, MyReason)
            End If

        ElseIf ActiveDirectory = "Active Directory Security Group" Then
            ' Group branches pass the resolved ID and name, not the raw request values, so a
            ' name-only request still reaches Common with an ID.
            Common.RemoveFolderAccess("Active Directory Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission)
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderDeletePermissions("Active Directory Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, MyReason)
            End If

        Else
            Common.RemoveFolderAccess("Local Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission)
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderDeletePermissions("Local Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, MyReason)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Confirms there is something to delete by reading the ACL rows for this folder and principal
    ''' and requiring one whose Permissions value matches. A blank Permission matches any row.
    ''' Example: a stored row M and a request v, upper-cased to V by PerformPrechecks, give no match
    ''' and a 403; a blank request matches.
    ''' </summary>
    Private Sub CheckPasswordListPermissionsExistForDelete(FolderPermission As FolderPermission, SecurityGroupID As String, SecurityGroupName As String)

        Dim Query As String = ""
        Dim PermissionsExist As Boolean = False

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            ' Folders share PasswordListsACL with password lists, so the folder ID is bound as
            ' PasswordListID.
            If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                Query = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                ' For a group request the SecurityGroupID parameter is the ID resolved by the
                ' caller, which is what lets name-based requests filter by ID here.
                Query = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If
            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)
                sqlCmd.Parameters.AddWithValue("@UserID", FolderPermission.ApplyPermissionsForUserID)
            Else
                sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)
                sqlCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()
                    ' Only the non-blank case compares letters; the upper-casing on both sides
                    ' makes that comparison ignore case.
                    If FolderPermission.Permission = "" Then
                        PermissionsExist = True
                    ElseIf sqlReader("Permissions").ToString.ToUpper = FolderPermission.Permission.ToUpper Then
                        PermissionsExist = True
                    End If
                End While
            End If

            ' Check whether anything was returned or not
            If Not PermissionsExist Then
                If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                    ' PermissionsExist is False both when no rows came back and when rows came
                    ' back but none matched, so one message covers both.
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to FolderID " & FolderPermission.FolderID & " for UserID '" & FolderPermission.ApplyPermissionsForUserID & "'."), True)
                Else
                    ' The message shows the resolved group name, which is blank if the group
                    ' lookup read no row.
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no matching Permissions applied to FolderID " & FolderPermission.FolderID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If
            sqlCmd.Dispose()
        End Using

    End Sub
#End Region

#Region "Add Folder Permissions"
    ''' <summary>
    ''' Grants the requested letter to a user or group on the folder, with propagation when the
    ''' folder row asks for it. Unlike update and delete, it does not read existing ACL rows first.
    ''' </summary>
    Private Sub AddFolderPermissions(FolderPermission As FolderPermission, MyReason As String)

        Dim Query As String = ""
        Dim PasswordList As String = "", SecurityGroupID As String = "", SecurityGroupName As String = "", ADSecurityGroup As String = ""
        Dim ActiveDirectory As String = ""

        ' Get Folder Details ...
        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Query = "SELECT PasswordLists.PasswordList "
            Query += "FROM [PasswordLists] "
            Query += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()
                    ' Only the folder's display name is read here, by the same ID PerformPrechecks
                    ' already validated.
                    PasswordList = sqlReader("PasswordList").ToString()
                End While
            End If
        End Using

        ' Get Security Group details ...
        If FolderPermission.ApplyPermissionsForUserID = "" Then
            ' This is the same group resolution as in delete and update. A duplicate group name is
            ' reported earlier, in PerformPrechecks, by ReturnSiteIDForSecurityGroupName.
            Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlConnection1.Open()

                Query = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                Query += "FROM [SecurityGroups] "
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    Query += "WHERE (SecurityGroupName = @SecurityGroupName)"
                Else
                    Query += "WHERE (SecurityGroupID = @SecurityGroupID)"
                End If
                Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupName", FolderPermission.ApplyPermissionsForSecurityGroupName)
                Else
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupID", FolderPermission.ApplyPermissionsForSecurityGroupID)
                End If

                Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                If sqlReader.HasRows Then
                    While sqlReader.Read()
                        SecurityGroupID = sqlReader("SecurityGroupID").ToString() : SecurityGroupName = sqlReader("SecurityGroupName").ToString()
                        ADSecurityGroup = sqlReader("ADSecurityGroup").ToString()
                        If ADSecurityGroup = "True" Then
                            ActiveDirectory = "Active Directory Security Group"
                        Else
                            ActiveDirectory = "Local Security Group"
                        End If
                    End While
                End If
            End Using
        End If

        ' Same three-way branch as in delete: user first, then an Active Directory group, then
        ' everything else as a local group.
        If Not FolderPermission.ApplyPermissionsForUserID = "" Then

            ' User grants pass an empty group name, and the same Permission letter goes to both
            ' the grant and the propagation call.
            Common.GrantFolderAccess("User Account", FolderPermission.ApplyPermissionsForUserID, FolderPermission.FolderID, FolderPermission.FolderName, "", FolderPermission.Permission, "", "")
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderPermissions("User Account", FolderPermission.FolderID, FolderPermission.ApplyPermissionsForUserID, "", FolderPermission.Permission, MyReason)
            End If

        ElseIf ActiveDirectory = "Active Directory Security Group" Then

            Common.GrantFolderAccess("Active Directory Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission, "", "")
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderPermissions("Active Directory Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, MyReason)
            End If

        Else

            Common.GrantFolderAccess("Local Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission, "", "")
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderPermissions("Local Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, MyReason)
            End If

        End If

    End Sub
#End Region

#Region "Update Folder Permissions"
    ''' <summary>
    ''' Changes the letter on an existing entry. It resolves the group, lets
    ''' CheckFolderPermissionsExist reject missing, identical or duplicated entries, then calls
    ''' Common.ModifyFolderAccess.
    ''' </summary>
    Private Sub UpdateFolderPermissions(FolderPermission As FolderPermission, MyReason As String)

        Dim Query As String = "", SecurityGroupID As String = "", SecurityGroupName As String = ""
        Dim ActiveDirectory As String = "", ADSecurityGroup As String = ""

        ' The group lookup mirrors the one in delete, including the last-row-wins behaviour of the
        ' loop.
        If FolderPermission.ApplyPermissionsForUserID = "" Then
            Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlConnection1.Open()

                Query = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                Query += "FROM [SecurityGroups] "
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    Query += "WHERE (SecurityGroupName = @SecurityGroupName)"
                Else
                    Query += "WHERE (SecurityGroupID = @SecurityGroupID)"
                End If
                Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
                If FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupName", FolderPermission.ApplyPermissionsForSecurityGroupName)
                Else
                    sqlCmd.Parameters.AddWithValue("@SecurityGroupID", FolderPermission.ApplyPermissionsForSecurityGroupID)
                End If

                Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                If sqlReader.HasRows Then
                    While sqlReader.Read()
                        SecurityGroupID = sqlReader("SecurityGroupID").ToString() : SecurityGroupName = sqlReader("SecurityGroupName").ToString()
                        ADSecurityGroup = sqlReader("ADSecurityGroup").ToString()
                        If ADSecurityGroup = "True" Then
                            ActiveDirectory = "Active Directory Security Group"
                        Else
                            ActiveDirectory = "Local Security Group"
                        End If
                    End While
                End If
            End Using
        End If

        ' Check they have permissions first
        CheckFolderPermissionsExist(FolderPermission, SecurityGroupID, SecurityGroupName)

        If Not FolderPermission.ApplyPermissionsForUserID = "" Then

            ' Each modify call, and its propagation call, also passes
            ' SystemSettings.MobileAccessPermissionsDefault, which the add and delete paths do
            ' not.
            Common.ModifyFolderAccess("User Account", FolderPermission.ApplyPermissionsForUserID, FolderPermission.FolderID, FolderPermission.FolderName, "", FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault)
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderModifyPermissions("User Account", FolderPermission.FolderID, FolderPermission.ApplyPermissionsForUserID, "", FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
            End If

        ElseIf ActiveDirectory = "Active Directory Security Group" Then

            Common.ModifyFolderAccess("Active Directory Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault)
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderModifyPermissions("Active Directory Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
            End If

        Else

            Common.ModifyFolderAccess("Local Security Group", SecurityGroupID, FolderPermission.FolderID, FolderPermission.FolderName, SecurityGroupName, FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault)
            If FolderPermission.PropagatePermissions = "True" Then
                Common.PropagateFolderModifyPermissions("Local Security Group", FolderPermission.FolderID, SecurityGroupID, SecurityGroupName, FolderPermission.Permission, SystemSettings.MobileAccessPermissionsDefault, MyReason)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Guards an update by reading every ACL row for the folder and principal. Three outcomes are
    ''' reported as 403: no rows, a row already holding the requested letter, or more than one row.
    ''' Example: one row V and a request M passes; one row V and a request V is reported as already
    ''' present; rows V and A with a request M count 2 and are reported as duplicates.
    ''' </summary>
    Private Sub CheckFolderPermissionsExist(FolderPermission As FolderPermission, SecurityGroupID As String, SecurityGroupName As String)

        Dim Query As String = ""
        Dim PermissionsExist As Boolean = False, DuplicatePermissionsExist As Integer = 0

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                Query = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (UserID = @UserID) "
            Else
                Query = "SELECT * FROM [PasswordListsACL] WHERE (PasswordListID = @PasswordListID) AND (SecurityGroupID = @SecurityGroupID) "
            End If
            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)
                sqlCmd.Parameters.AddWithValue("@UserID", FolderPermission.ApplyPermissionsForUserID)
            Else
                sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)
                sqlCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
            End If

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()
                    ' Permission was upper-cased in PerformPrechecks, so upper-casing the stored
                    ' value makes this match ignore case.
                    If sqlReader("Permissions").ToString.ToUpper = FolderPermission.Permission.ToUpper Then
                        PermissionsExist = True
                    End If
                    ' Every row counts, matching or not, so two entries for one principal are
                    ' reported even when neither holds the requested letter.
                    DuplicatePermissionsExist += 1
                End While
            Else
                ' The no-rows case is reported inside the reader branch; with zero rows both later
                ' checks stay false.
                If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to FolderID " & FolderPermission.FolderID & " for UserID '" & FolderPermission.ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are no Permissions applied to FolderID " & FolderPermission.FolderID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            ' Check whether anything was returned or not
            If PermissionsExist Then
                ' A match means the update would leave the entry unchanged.
                If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & FolderPermission.Permission & "' applied to FolderID " & FolderPermission.FolderID & " for UserID '" & FolderPermission.ApplyPermissionsForUserID & "'."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There are already Permissions of type '" & FolderPermission.Permission & "' applied to FolderID " & FolderPermission.FolderID & " for Security Group '" & SecurityGroupName & "'."), True)
                End If
            End If

            If DuplicatePermissionsExist > 1 Then
                ' More than one entry for the same principal leaves no single entry to change, so
                ' the request is refused.
                If Not FolderPermission.ApplyPermissionsForUserID = "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for FolderID " & FolderPermission.FolderID & " for UserID '" & FolderPermission.ApplyPermissionsForUserID & "'. You will need to resolve this manually via the user interface first."), True)
                Else
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("There appers to be duplicate permissions for FolderID " & FolderPermission.FolderID & " for Security Group '" & SecurityGroupName & "'. You will need to resolve this manually via the user interface first."), True)
                End If

            End If
            sqlCmd.Dispose()
        End Using

    End Sub
#End Region

#Region "Prechecks"
    ''' <summary>
    ''' Validates the request body and the folder row, and fills in data the write routines need.
    ''' ForDelete loosens the Permission rules, swaps the message wording and skips the site check.
    ''' Body checks come first; then the folder row is read once and checked for integrity, API key,
    ''' per-folder IP ranges, row type and manual-permission mode.
    ''' </summary>
    Private Sub PerformPrechecks(FolderPermission As FolderPermission, APIKey As String, ForDelete As Boolean)

        Dim Query As String = ""
        Dim ValidIPAddress As Boolean = True, AllowedIPRanges As String = ""

        ' Upper-casing here lets the later comparisons, including the ACL matches in both check
        ' routines, ignore case; for example m becomes M.
        FolderPermission.Permission = FolderPermission.Permission.ToString.ToUpper()

        ' Check if Folder ID was specified first
        If FolderPermission.FolderID = "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("FolderID not specified for API when applying Folder Permissions."), True)
        End If

        ' In delete mode a blank Permission is allowed and means any existing entry for the
        ' principal.
        If FolderPermission.Permission = "" And Not ForDelete Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Permission property is blank, which is not allowed when applying permissions to a Folder."), True)
        End If

        ' Outside delete only V, M or A is accepted, while a delete accepts any letter.
        If Not (FolderPermission.Permission.ToUpper = "V" Or FolderPermission.Permission.ToUpper = "M" Or FolderPermission.Permission.ToUpper = "A") AndAlso Not ForDelete Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("An invalid Permission property was specified when applying permissions to a Folder - only V, M or A can be used."), True)
        End If

        ' Exactly one principal must be named. This check needs at least one of user ID, group ID
        ' or group name, the next refuses a user together with a group, and the one after refuses
        ' a group ID together with a group name. Example: user 12 plus group name Admins is
        ' refused.
        If FolderPermission.ApplyPermissionsForUserID = "" And FolderPermission.ApplyPermissionsForSecurityGroupID = "" And FolderPermission.ApplyPermissionsForSecurityGroupName = "" Then
            If Not ForDelete Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if permissions are being applied for a User Account or Security group for the Folder."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("You have not specified if you are deleting permissions for a User Account or Security group for the Folder."), True)
            End If
        End If

        If FolderPermission.ApplyPermissionsForUserID <> "" And (FolderPermission.ApplyPermissionsForSecurityGroupID <> "" Or FolderPermission.ApplyPermissionsForSecurityGroupName <> "") Then
            If Not ForDelete Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Folder, specify either a User's account or Security Group - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Folder, specify either a User's account or Security Group - not both."), True)
            End If
        End If

        If FolderPermission.ApplyPermissionsForSecurityGroupID <> "" And FolderPermission.ApplyPermissionsForSecurityGroupName <> "" Then
            If Not ForDelete Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When applying permissions to a Folder, specify either the Security Group ID or Name - not both."), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("When deleting permissions from a Folder, specify either the Security Group ID or Name - not both."), True)
            End If
        End If

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            ' The whole row is selected because many of its columns are needed below: the HMAC
            ' inputs, GUID, name, PropagatePermissions, APIAllowedIPRanges, Folder,
            ' ManualFolderPermissions and SiteID.
            Query = "SELECT PasswordLists.* "
            Query += "FROM [PasswordLists] "
            Query += "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("@PasswordListID", FolderPermission.FolderID)
            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()

                    ' Process HMAC Hash Validation
                    If Not Passwordstate.Crypto.ValidateHMACHash(sqlReader("PasswordListID") & sqlReader("PrivatePasswordList") & sqlReader("AuthenticationType"), sqlReader("GUID")) Then
                        ' The row's PasswordListID, PrivatePasswordList and AuthenticationType
                        ' values, concatenated, must verify against its GUID column; a mismatch is
                        ' reported as a 403.
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("HMAC Hash Validation Failure."), True)
                    End If

                    ' These overwrite the client's values. FolderName comes from the row, and
                    ' PropagatePermissions becomes the bit column's text, True or False, which the
                    ' write routines compare with True.
                    FolderPermission.FolderName = sqlReader("PasswordList").ToString()
                    FolderPermission.PropagatePermissions = sqlReader("PropagatePermissions").ToString()

                    ' Validate API Key, if using it
                    If Common.ValidateAPIKey(FolderPermission.FolderID, APIKey) = 0 Then
                        ' A zero result from Common.ValidateAPIKey for this folder and key is
                        ' treated as a failed key and reported as 401.
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for FolderID '{0}'. Please check the FolderID and API Key values have been specified, and are correct.", FolderPermission.FolderID), True)
                    End If

                    ' Validate Calling IP Address
                    AllowedIPRanges = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(sqlReader("APIAllowedIPRanges")))
                    ' A blank decrypted range list means this folder has no IP restriction.
                    ' Otherwise the caller's address must fall inside it, on top of the
                    ' system-wide check each verb performs.
                    If AllowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(AllowedIPRanges) Then ValidIPAddress = True Else ValidIPAddress = False
                    Else
                        ValidIPAddress = True
                    End If
                    If Not ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)

                    ' Check that the folder is not a Password List
                    If sqlReader("Folder").ToString() = "False" Then
                        ' The Folder bit reads False for a password list, which shares this table;
                        ' permissions on those rows are refused here in both modes.
                        If Not ForDelete Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Folder of ID " & FolderPermission.FolderID & " is Password List and not a Folder, so you are unable to manually apply permissions to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Folder of ID " & FolderPermission.FolderID & " is Password List and not a Folder, so you are unable to delete permissions for it."), True)
                        End If
                    End If

                    ' Check that the Folder is configured to have its permissions managed manually
                    If sqlReader("ManualFolderPermissions").ToString.ToLower() = "false" Then
                        ' Only rows with ManualFolderPermissions set accept changes through this
                        ' controller. Lower-casing makes the test hold for the bit's False text.
                        If Not ForDelete Then
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Folder of ID " & FolderPermission.FolderID & " is not configured to have its permissions managed manually, so you are unable to manually apply permissions to it."), True)
                        Else
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Folder of ID " & FolderPermission.FolderID & " is not configured to have its permissions managed manually, so you are unable to delete permissions for it."), True)
                        End If
                    End If

                    ' Deletes skip this step, so an entry can be removed even when the principal's
                    ' site no longer matches the folder's.
                    If Not ForDelete Then
                        ' Check that the associated User or Security Group is not from a different Site Location than the Folder
                        CheckSiteLocationForUserOrSecurityGroup(FolderPermission, sqlReader("SiteID").ToString())
                    End If
                End While
            Else
                ' No Row Returned for FolderID
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("FolderID '{0}' Not Found in the Database.", FolderPermission.FolderID), True)
            End If

            sqlReader.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Compares the principal's SiteID with the folder's SiteID, where 0 is the site the messages
    ''' call Internal. An Internal folder needs an Internal principal, while a folder on another
    ''' site accepts an Internal principal or one from its own site. Example: folder 3 with user 0
    ''' or 3 passes and with user 5 fails; folder 0 with group 3 fails.
    ''' </summary>
    Private Sub CheckSiteLocationForUserOrSecurityGroup(FolderPermission As FolderPermission, PasswordListSiteID As String)

        Dim SiteID As String = ""

        If Not FolderPermission.ApplyPermissionsForUserID = "" Then

            SiteID = ReturnSiteIDForUserID(FolderPermission.ApplyPermissionsForUserID)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Folder - they both must be set to 'Internal'."), True)
                End If
            Else
                If SiteID <> "0" AndAlso SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the User Account does not match the Site Location for the Folder - the User Account must be from 'Internal', or the same Remote Site Location as the Folder."), True)
                End If
            End If
        End If

        ' PerformPrechecks allows only one of the three identifiers, so at most one of these
        ' blocks does its work per request.
        If Not FolderPermission.ApplyPermissionsForSecurityGroupID = "" Then

            SiteID = ReturnSiteIDForSecurityGroupID(FolderPermission.ApplyPermissionsForSecurityGroupID)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Folder - they both must be set to 'Internal'."), True)
                End If
            Else
                If SiteID <> "0" AndAlso SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Folder - the Security Group must be from 'Internal', or the same Remote Site Location as the Folder."), True)
                End If
            End If
        End If

        ' A name lookup also reports duplicate names, which is how add and update reject an
        ' ambiguous group before any write.
        If Not FolderPermission.ApplyPermissionsForSecurityGroupName = "" Then

            SiteID = ReturnSiteIDForSecurityGroupName(FolderPermission.ApplyPermissionsForSecurityGroupName)
            If PasswordListSiteID = "0" Then
                If SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Folder - they both must be set to 'Internal'."), True)
                End If
            Else
                If SiteID <> "0" AndAlso SiteID <> PasswordListSiteID Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("The Site Location for the Security Group does not match the Site Location for the Folder - the Security Group must be from 'Internal', or the same Remote Site Location as the Folder."), True)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the SiteID text of the user row and reports a 403 when no row exists. The parameter
    ''' has no declared type, so it is bound as whatever object the caller passed.
    ''' </summary>
    Private Function ReturnSiteIDForUserID(UserID) As String

        Dim Query As String = "", SiteID As String = ""

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Query = "SELECT SiteID "
            Query += "FROM [UserAccounts] "
            Query += "WHERE (UserID = @UserID)"

            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("@UserID", UserID)

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()

                    SiteID = sqlReader("SiteID").ToString()

                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("UserID of " & UserID & " was not found in the database when trying to apply Permissions to a Folder."), True)
            End If
        End Using

        ' A blank SiteID comes back when no row was read; against a folder on site 0 that blank
        ' differs and fails the comparison.
        Return SiteID

    End Function

    ''' <summary>
    ''' Same pattern as the user lookup, keyed by group ID, which identifies a single group, so no
    ''' row counting is done.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupID(SecurityGroupID) As String

        Dim Query As String = "", SiteID As String = ""

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Query = "SELECT SiteID "
            Query += "FROM [SecurityGroups] "
            Query += "WHERE (SecurityGroupID = @SecurityGroupID)"

            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()

                    SiteID = sqlReader("SiteID").ToString()

                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupID of " & SecurityGroupID & " was not found in the database when trying to apply Permissions to a Folder."), True)
            End If
        End Using

        Return SiteID

    End Function

    ''' <summary>
    ''' Counts matching rows because the code allows several groups to share a name. With more than
    ''' one match a 400 tells the caller to use the group ID instead, and the SiteID held is the
    ''' last row's.
    ''' </summary>
    Private Function ReturnSiteIDForSecurityGroupName(SecurityGroupName) As String

        Dim Query As String = "", SiteID As String = "", Counter As Integer = 0

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Query = "SELECT SiteID "
            Query += "FROM [SecurityGroups] "
            Query += "WHERE (SecurityGroupName = @SecurityGroupName)"

            Dim sqlCmd As New SqlCommand() : sqlCmd.Connection = sqlConnection1 : sqlCmd.CommandText = Query
            sqlCmd.Parameters.AddWithValue("@SecurityGroupName", SecurityGroupName)

            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            If sqlReader.HasRows Then
                While sqlReader.Read()

                    SiteID = sqlReader("SiteID").ToString()
                    Counter += 1

                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("SecurityGroupName of " & SecurityGroupName & " was not found in the database when trying to apply Permissions to a Folder."), True)
            End If

            ' Counter is still 0 when no rows were read, so this test never fires alongside the
            ' not-found message.
            If Counter > 1 Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '" & SecurityGroupName & "' found. You will instead need to apply permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are applied."), True)
            End If
        End Using

        ' Returns the SiteID text for CheckSiteLocationForUserOrSecurityGroup to compare with the
        ' folder's.
        Return SiteID

    End Function
#End Region

End Class
