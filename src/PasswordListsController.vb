Imports System.Web.Http
Imports System.Web.Http.ModelBinding
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web.Security.AntiXss.AntiXssEncoder
Imports System.Data.OleDb
Imports System.Configuration
Imports System.IO

Public Class PasswordListsController
    Inherits System.Web.Http.ApiController

    ' GET: api/PasswordLists/15?APIKey=kjsdfkjhsdfj
    Public Function GetPasswordList(ByVal id As Integer, APIKey As String) As IEnumerable(Of PasswordList)
        ' Every GET and POST runs its gate checks in the same order: anonymous access,
        ' maintenance mode, API key in the query string (where the overload takes one), then
        ' the caller's IP. Later steps read values these checks guard, so each rejection must
        ' end the request.
        If SystemSettings.AnonAPIAllowed = False Then
            ' Passwordstate (and the API) has an option to allow anonymous access to every API Method in certain cases. This assumes of course that you make API calls 
            ' from within a private network protected by a firewall etc. For security reasons you can turn this anonymous access on and off on the Configuration / Web Server (tab)
            ' page within Passwordstate
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode() ' Will not allow API calls to be made if the API is in Maintenance Mode

        ' This overload rejects any query string key once PreventAPIKeyQS is set, even an
        ' empty one. The APIKey-only overload further down rejects a non-empty key only.
        If SystemSettings.PreventAPIKeyQS Then ' You can disallow API keys from being used in QueryStrings, to force usage via header requests.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If SystemSettings.ValidIPAddress = False Then
            ' Will not allow API calls to be made if the current IP is not in the Allowed or a denied IP Addresses for the API   
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' This namespace function will thow an exception when there are any issues - which will be displayed to the user as JSON

        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            ' Only the first Reason header value is used. Reason stays "" when the header is
            ' absent.
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        Dim MyPasswordListsReturned As IEnumerable(Of PasswordList)

        ' The key comes from the query string here. The header-only variant of this call is
        ' the overload below.
        MyPasswordListsReturned = Common.QueryPasswordList(id, APIKey, True, True, False, Reason)

        Return MyPasswordListsReturned

    End Function


    ' GET: api/PasswordLists/15
    Public Function GetPasswordList(ByVal id As Integer) As IEnumerable(Of PasswordList)
        If SystemSettings.AnonAPIAllowed = False Then
            ' Passwordstate (and the API) has an option to allow anonymous access to every API Method in certain cases. This assumes of course that you make API calls 
            ' from within a private network protected by a firewall etc. For security reasons you can turn this anonymous access on and off on the Configuration / Web Server (tab)
            ' page within Passwordstate
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode() ' Will not allow API calls to be made if the API is in Maintenance Mode

        If SystemSettings.ValidIPAddress = False Then
            ' Will not allow API calls to be made if the current IP is not in the Allowed or a denied IP Addresses for the API   
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' If there is no APIKey specified, then it might be for the API Key to validate check at the System Level, which requires that an API key be in the HTTP Header, so check for that now
        If Not Request.Headers.Contains("APIKey") Then
            ' Without this check, the GetValues call below would be reached with no APIKey
            ' header present.
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", id), True)
        End If

        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If


        ' Only the first APIKey header value is used when several are sent.
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault() ' We can assume an API Key has been specified in the Header Request because of the check made near the top of the function

        ' This namespace function will thow an exception when there are any issues - which will be displayed to the user as JSON
        Dim MyPasswordListReturned As IEnumerable(Of PasswordList)

        MyPasswordListReturned = Common.QueryPasswordList(id, APIKey, True, True, False, Reason)

        Return MyPasswordListReturned


    End Function


    ' GET: api/PasswordLists?APIKey=lkjdskgjlksdf
    Public Function GetPasswordList(ByVal APIKey As String) As IEnumerable(Of PasswordList)
        If SystemSettings.AnonAPIAllowed = False Then
            ' Passwordstate (and the API) has an option to allow anonymous access to every API Method in certain cases. This assumes of course that you make API calls 
            ' from within a private network protected by a firewall etc. For security reasons you can turn this anonymous access on and off on the Configuration / Web Server (tab)
            ' page within Passwordstate
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode() ' Will not allow API calls to be made if the API is in Maintenance Mode

        If SystemSettings.ValidIPAddress = False Then
            ' Will not allow API calls to be made if the current IP is not in the Allowed or a denied IP Addresses for the API   
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' An empty query string key passes this check even when PreventAPIKeyQS is set. That
        ' is the case when the key is expected to come from elsewhere.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then ' You can disallow API keys from being used in QueryStrings, to force usage via header requests.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' This namespace function will thow an exception when there are any issues - which will be displayed to the user as JSON
        Dim MyPasswordListReturned As IEnumerable(Of PasswordList)

        ' Returns every list the key may see, not a single list.
        MyPasswordListReturned = Common.QueryPasswordLists(APIKey, Reason)

        Return MyPasswordListReturned


    End Function

    ' GET: api/PasswordLists
    Public Function GetPasswordList() As IEnumerable(Of PasswordList)
        If SystemSettings.AnonAPIAllowed = False Then
            ' Passwordstate (and the API) has an option to allow anonymous access to every API Method in certain cases. This assumes of course that you make API calls 
            ' from within a private network protected by a firewall etc. For security reasons you can turn this anonymous access on and off on the Configuration / Web Server (tab)
            ' page within Passwordstate
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode() ' Will not allow API calls to be made if the API is in Maintenance Mode

        If SystemSettings.ValidIPAddress = False Then
            ' Will not allow API calls to be made if the current IP is not in the Allowed or a denied IP Addresses for the API   
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' If there is no APIKey specified, then it might be for the API Key to validate check at the System Level, which requires that an API key be in the HTTP Header, so check for that now
        If Not Request.Headers.Contains("APIKey") Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key. Please ensure a valid API Key is specified in the URL or HTTP Header Request."), True)
        End If

        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' This read is reached only after the Contains check above. Only the first header
        ' value is used.
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault() ' We can assume an API Key has been specified in the Header Request because of the check made near the top of the function

        ' This namespace function will thow an exception when there are any issues - which will be displayed to the user as JSON
        Dim MyPasswordListsReturned As IEnumerable(Of PasswordList)

        MyPasswordListsReturned = Common.QueryPasswordLists(APIKey, Reason)

        Return MyPasswordListsReturned


    End Function


    ' POST: api/PasswordLists
    ''' <summary>
    ''' Creates a single new entry in the Password Lists
    ''' </summary>
    ''' <param name="MyPasswordList"></param>
    ''' <returns></returns>
    ''' <remarks>MyPasswordList object expects a PasswordList, Description and NestUnderFolderID values specified at the very least, and you will then need to assign at least one permission to access the list (permission is inherited from the parent folder it is nested under if no CopyPermissiosnFromPasswordListID has been specified)</remarks>
    Public Function Post(ByVal MyPasswordList As PasswordListPost) As HttpResponseMessage
        If SystemSettings.AnonAPIAllowed = False Then
            ' Passwordstate (and the API) has an option to allow anonymous access to every API Method in certain cases. This assumes of course that you make API calls 
            ' from within a private network protected by a firewall etc. For security reasons you can turn this anonymous access on and off on the Configuration / Web Server (tab)
            ' page within Passwordstate
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode() ' Will not allow API calls to be made if the API is in Maintenance Mode

        Dim response As HttpResponseMessage
        ' "0" is the value for no host. The parent folder or SiteID may replace it further
        ' down.
        Dim PasswordHost = "0"

        If SystemSettings.ValidIPAddress = False Then
            ' Will not allow API calls to be made if the current IP is not in the Allowed or a denied IP Addresses for the API   
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' NewPasswordID keeps 0 until an AddPasswordList branch adds a row.
        Dim NewPasswordID As Integer = 0
        Dim Sql As String = ""
        Dim LocalADGroup As String = ""
        Dim GroupName As String = ""
        Dim PrivatePasswordList As Boolean = False
        Dim Guide As String = ""
        Dim ImageFileName As String = ""
        Dim MyPasswordGeneratorList As New List(Of GeneratePassword)

        ' A passive node gets no additions at all. It goes straight to the Forbidden response
        ' in the Else branch.
        If Not Common.PassiveNode Then
            '
            ' Validate the APIKey - yes there is validate happening twice, first here, then as each password is processed within Common functions
            '
            Dim APIKeyValue As String
            ' A key in the APIKey header wins over the APIKey in the body. The body key is
            ' checked only when there is no header. The empty first argument asks
            ' ValidateAPIKey for a system-wide key, and a return of 0 means it did not
            ' validate.
            If Request.Headers.Contains("APIKey") Then
                APIKeyValue = Request.Headers.GetValues("APIKey").FirstOrDefault()
                If Common.ValidateAPIKey("", APIKeyValue) = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the System Wide API Key. Please check the API Key has been specified and is correct."), True)
                End If
            Else
                If Common.ValidateAPIKey("", MyPasswordList.APIKey) = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the System Wide API Key. Please check the API Key has been specified and is correct."), True)
                End If
            End If

            ' Only Nothing is rejected here. An empty name string passes this check.
            If IsNothing(MyPasswordList.PasswordList) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Password List name field is mandatory and must have a value specified."), True)
            End If

            ' LinkToTemplate needs a template id, because LinkPasswordListToTemplate near the
            ' end uses CopySettingsFromTemplateID.
            If MyPasswordList.LinkToTemplate And MyPasswordList.CopySettingsFromTemplateID = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("As you have chosen to Link the new Password List to a Template, you must copy settings from the Template - please use the field CopySettingsFromTemplateID."), True)
            End If

            ' A private list may only carry an explicit "A" grant. An empty Permission is also
            ' rejected here when PrivatePasswordList is set.
            If MyPasswordList.PrivatePasswordList And MyPasswordList.Permission <> "A" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When creating a Private Password List for a User, you can only explicitly add Administrator Permissions for the User."), True)
            End If

            If MyPasswordList.PrivatePasswordList And MyPasswordList.ApplyPermissionsForSecurityGroupID <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When creating a Private Password List, you cannot add permissions for a Security Group."), True)
            End If

            If MyPasswordList.PrivatePasswordList And MyPasswordList.ApplyPermissionsForSecurityGroupName <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When creating a Private Password List, you cannot add permissions for a Security Group."), True)
            End If

            If MyPasswordList.PrivatePasswordList And MyPasswordList.ApplyPermissionsForUserID = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When creating a Private Password List, you must specify a value for the ApplyPermissionsForUserID parameter."), True)
            End If

            ' Only one way of naming the security group is accepted. The name lookup further
            ' down writes the group id back into ApplyPermissionsForSecurityGroupID, which
            ' would silently replace an id given by the caller.
            If MyPasswordList.ApplyPermissionsForSecurityGroupID <> "" And MyPasswordList.ApplyPermissionsForSecurityGroupName <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("You cannot specify values for both ApplyPermissionsForSecurityGroupID and ApplyPermissionsForSecurityGroupName - please choose one or the other."), True)
            End If


            ' A private list takes its permission only from the explicit user grant checked
            ' above, so copied permissions are refused.
            If MyPasswordList.PrivatePasswordList And (MyPasswordList.CopyPermissionsFromPasswordListID <> "" Or MyPasswordList.CopyPermissionsFromTemplateID <> "") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When creating a Private Password List for a User, you cannot copy permissions from another Password List or Template - omit or leave the paramaters blank."), True)
            End If


            ' Explicit permissions and copied permissions exclude each other. The Set-or-clone
            ' block further down picks only one source.
            If MyPasswordList.Permission <> "" And (MyPasswordList.CopyPermissionsFromPasswordListID <> "" Or MyPasswordList.CopyPermissionsFromTemplateID <> "") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When specifying explicitly specifying permissions to be added for the Password List, you cannot copy permissions from another Password List or Template - omit or leave the paramaters blank."), True)
            End If

            ' AndAlso lets an empty Permission through: empty means no explicit grant.
            ' Otherwise only "A", "M" or "V" are accepted.
            If MyPasswordList.Permission <> "" AndAlso (MyPasswordList.Permission <> "A" And MyPasswordList.Permission <> "M" And MyPasswordList.Permission <> "V") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When specifying explicitly specifying permissions to be added for the Password List, please use A, M or V - Administrator, Modify or View."), True)
            End If

            ' A grant targets a user or a group, never both. LocalADGroup can hold only one of
            ' the two kinds.
            If MyPasswordList.ApplyPermissionsForSecurityGroupID <> "" And MyPasswordList.ApplyPermissionsForUserID <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When specifying explicitly specifying permissions to be added for the Password List, please apply permissions for either a UserID or SecurityGroupID - not both."), True)
            End If

            If MyPasswordList.ApplyPermissionsForSecurityGroupName <> "" And MyPasswordList.ApplyPermissionsForUserID <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("When specifying explicitly specifying permissions to be added for the Password List, please apply permissions for either a UserID or SecurityGroup Name - not both."), True)
            End If


            '
            ' Check the Permissions to be given if any 
            '
            If MyPasswordList.Permission <> "" Then
                ' These lookups run only when an explicit Permission is given. In that case
                ' LocalADGroup and GroupName are filled here for the GrantListAccess calls
                ' further down.
                Dim cnApplyPermissionsFor As OleDbConnection
                Dim cmApplyPermissionsFor As OleDbCommand
                Dim drApplyPermissionsFor As OleDbDataReader

                ' LocalADGroup = "User Account" is the marker that later sends the grant to
                ' the user branch of the Set-or-clone block.
                If MyPasswordList.ApplyPermissionsForUserID <> "" Then
                    '
                    ' Check the UserID for really exists in the database first, before attempting to start addeding permissions for that user
                    '
                    LocalADGroup = "User Account"
                    ' OleDb needs a Provider entry, so "Provider=SQLNCLI11;" is put in front
                    ' of the stored connection string.
                    cnApplyPermissionsFor = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    cnApplyPermissionsFor.Open()
                    Sql = "SELECT UserID "
                    Sql += "FROM [UserAccounts] "
                    Sql += "WHERE UserID = ?"
                    cmApplyPermissionsFor = New OleDbCommand(Sql, cnApplyPermissionsFor)
                    ' OleDb binds "?" placeholders by position, so the parameter name is
                    ' ignored and the order of Add calls must match the SQL.
                    cmApplyPermissionsFor.Parameters.AddWithValue("@UserID", MyPasswordList.ApplyPermissionsForUserID)
                    drApplyPermissionsFor = cmApplyPermissionsFor.ExecuteReader

                    ' Existence is all that is checked. The UserID value read back is not
                    ' used.
                    If Not drApplyPermissionsFor.HasRows Then
                        drApplyPermissionsFor.Dispose()
                        cmApplyPermissionsFor.Dispose()
                        cnApplyPermissionsFor.Dispose()
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("UserID of '{0}' was not found in the database when trying to add the new Password List called '{1}'.", MyPasswordList.ApplyPermissionsForUserID, MyPasswordList.PasswordList), True)
                    End If
                    drApplyPermissionsFor.Dispose()
                    cmApplyPermissionsFor.Dispose()
                    cnApplyPermissionsFor.Dispose()
                End If
                ' The group's name and its kind (Active Directory or local) come from the
                ' database, not from the request.
                If MyPasswordList.ApplyPermissionsForSecurityGroupID <> "" Then
                    '
                    ' Check the SecurityGroupID for really exists in the database first
                    '
                    cnApplyPermissionsFor = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    cnApplyPermissionsFor.Open()
                    Sql = "SELECT SecurityGroupName, ADSecurityGroup "
                    Sql += "FROM [SecurityGroups] "
                    Sql += "WHERE SecurityGroupID = ?"
                    cmApplyPermissionsFor = New OleDbCommand(Sql, cnApplyPermissionsFor)
                    cmApplyPermissionsFor.Parameters.AddWithValue("@SecurityGroupID", MyPasswordList.ApplyPermissionsForSecurityGroupID)
                    drApplyPermissionsFor = cmApplyPermissionsFor.ExecuteReader
                    If drApplyPermissionsFor.HasRows Then
                        While drApplyPermissionsFor.Read
                            GroupName = drApplyPermissionsFor.Item("SecurityGroupName").ToString
                            ' The ADSecurityGroup value is compared as text, so only a value
                            ' whose ToString is "True" counts as Active Directory. Any other
                            ' value, including NULL, gives "Local Security Group".
                            If drApplyPermissionsFor.Item("ADSecurityGroup").ToString = "True" Then
                                LocalADGroup = "Active Directory Security Group"
                            Else
                                LocalADGroup = "Local Security Group"
                            End If
                        End While
                    Else
                        drApplyPermissionsFor.Dispose()
                        cmApplyPermissionsFor.Dispose()
                        cnApplyPermissionsFor.Dispose()
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("SecurityGroupID of '{0}' was not found in the database when trying to add the new Password List called '{1}'.", MyPasswordList.ApplyPermissionsForSecurityGroupID, MyPasswordList.PasswordList), True)
                    End If
                    drApplyPermissionsFor.Dispose()
                    cmApplyPermissionsFor.Dispose()
                    cnApplyPermissionsFor.Dispose()
                End If
                ' If both a group id and a group name were set, the earlier check has already
                ' rejected the request, so this block can safely overwrite the id.
                If MyPasswordList.ApplyPermissionsForSecurityGroupName <> "" Then
                    '
                    ' Check the SecurityGroupName for really exists in the database first
                    '
                    cnApplyPermissionsFor = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    cnApplyPermissionsFor.Open()
                    Sql = "SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup "
                    Sql += "FROM [SecurityGroups] "
                    Sql += "WHERE SecurityGroupName = ?"
                    cmApplyPermissionsFor = New OleDbCommand(Sql, cnApplyPermissionsFor)
                    cmApplyPermissionsFor.Parameters.AddWithValue("@SecurityGroupName", MyPasswordList.ApplyPermissionsForSecurityGroupName)
                    drApplyPermissionsFor = cmApplyPermissionsFor.ExecuteReader
                    Dim TotalCount As Integer = 0
                    If drApplyPermissionsFor.HasRows Then
                        While drApplyPermissionsFor.Read
                            GroupName = drApplyPermissionsFor.Item("SecurityGroupName").ToString
                            ' The id found for the name is written into the request object.
                            ' The group branches of GrantListAccess further down read it from
                            ' there.
                            MyPasswordList.ApplyPermissionsForSecurityGroupID = drApplyPermissionsFor.Item("SecurityGroupID").ToString
                            If drApplyPermissionsFor.Item("ADSecurityGroup").ToString = "True" Then
                                LocalADGroup = "Active Directory Security Group"
                            Else
                                LocalADGroup = "Local Security Group"
                            End If
                            TotalCount += 1
                        End While
                    Else
                        drApplyPermissionsFor.Dispose()
                        cmApplyPermissionsFor.Dispose()
                        cnApplyPermissionsFor.Dispose()
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("ApplyPermissionsForSecurityGroupName of '{0}' was not found in the database when trying to add the new Password List called '{1}'.", MyPasswordList.ApplyPermissionsForSecurityGroupName, MyPasswordList.PasswordList), True)
                    End If

                    ' If group names repeat, the loop above keeps only the last row read. More
                    ' than one match is therefore rejected instead of granting to an arbitrary
                    ' group.
                    If TotalCount > 1 Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("There is more than one Security Group with the name of '{0}' found. You will instead need to apply permissions using the 'ApplyPermissionsForSecurityGroupID' property to ensure the correct permissions are added.", MyPasswordList.ApplyPermissionsForSecurityGroupName), True)
                    End If

                    drApplyPermissionsFor.Dispose()
                    cmApplyPermissionsFor.Dispose()
                    cnApplyPermissionsFor.Dispose()
                End If
            End If

            '
            ' Check whether the Folder in which we are planting a new Password List has Propagated Permissions OR is a host of a SharePoint Web Part / Passwordstate Plugin
            '
            Dim PropagatePermissions = False
            ' This holds the parent folder's own list id. CloneFolderPermissions copies from
            ' it when the folder propagates.
            Dim ParentFolderPasswordListID = 0
            Dim ParentFolderPasswordHost = "0"
            Dim dtParentFolderInfo = New DataTable
            ' "0" means the list is not nested under a folder, so there is no parent to
            ' inherit from.
            If MyPasswordList.NestUnderFolderID <> "0" Then
                dtParentFolderInfo = Common.QueryParentFolderPropagatingPermissions(MyPasswordList.NestUnderFolderID, True)
                If dtParentFolderInfo.Rows.Count <> 0 Then
                    For Each row As DataRow In dtParentFolderInfo.Rows
                        ' If several rows come back, the last row's values win.
                        PropagatePermissions = row("PropagatePermissions")
                        ParentFolderPasswordListID = row("PasswordListID")
                        ParentFolderPasswordHost = row("SiteID")
                    Next
                End If
                dtParentFolderInfo.Dispose()
            End If

            ' This check can only run after the parent folder lookup, because
            ' PropagatePermissions is not known before it. A propagating parent is the only
            ' permission source allowed; any explicit or copied permission is refused.
            If MyPasswordList.NestUnderFolderID <> "0" And PropagatePermissions = True AndAlso (MyPasswordList.CopyPermissionsFromPasswordListID <> "" Or MyPasswordList.CopyPermissionsFromTemplateID <> "" Or MyPasswordList.Permission <> "") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("You cannot specify permissions for this Password List if its upper-level Folder is propagating its permissions down."), True)
            End If

            ' A parent folder host always wins over SiteID. For example, a parent host "3"
            ' with SiteID "7" gives "3". A parent host "0" with SiteID "7" gives "7". A parent
            ' host "0" with no SiteID gives "0".
            If IsNothing(MyPasswordList.SiteID) Then
                If ParentFolderPasswordHost <> "0" Then
                    PasswordHost = ParentFolderPasswordHost
                Else
                    PasswordHost = "0"
                End If
            Else
                If ParentFolderPasswordHost <> "0" Then
                    PasswordHost = ParentFolderPasswordHost
                Else
                    PasswordHost = MyPasswordList.SiteID
                End If
            End If

            Dim dt = New DataTable
            Dim Reason As String = ""

            If Request.Headers.Contains("Reason") Then
                Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
            End If


            ' Settings come from a list first, then from a template, then from built-in
            ' defaults. If both a list id and a template id are given, the template id is not
            ' used for settings.
            If MyPasswordList.CopySettingsFromPasswordListID <> "" Then
                dt = Common.QueryPasswordList(MyPasswordList.CopySettingsFromPasswordListID)
                ' Name, description, host and reason always come from the request. Privacy,
                ' guide and image fall back to the source row when the request leaves them as
                ' Nothing. Every other setting is copied from the source row as it is.
                For Each row As DataRow In dt.Rows

                    If IsNothing(MyPasswordList.PrivatePasswordList) = False Then
                        PrivatePasswordList = MyPasswordList.PrivatePasswordList
                    Else
                        PrivatePasswordList = row("PrivatePasswordList")
                    End If

                    If IsNothing(MyPasswordList.Guide) = False Then
                        Guide = MyPasswordList.Guide
                    Else
                        Guide = row("Guide").ToString
                    End If

                    If IsNothing(MyPasswordList.ImageFileName) = False Then
                        ImageFileName = MyPasswordList.ImageFileName
                    Else
                        ImageFileName = row("ImageFileName").ToString
                    End If

                    NewPasswordID = Common.AddPasswordList(MyPasswordList.PasswordList, _
                                                                     MyPasswordList.Description, _
                                                                     ImageFileName, _
                                                                     Guide, _
                                                                     row("AllowExport"), _
                                                                     row("TimeBasedAccessRequired"), _
                                                                     PrivatePasswordList, _
                                                                     row("PasswordStrengthPolicyID"), _
                                                                     row("PasswordGeneratorID"), _
                                                                     row("CodePage"), _
                                                                     row("PreventPasswordReuse"), _
                                                                     row("AuthenticationType"), _
                                                                     row("AuthenticationPerSession"), _
                                                                     row("AuthenticationPassword"), _
                                                                     row("PreventExpiryDateModification"), _
                                                                     row("SetExpiryDate"), _
                                                                     row("ResetExpiryDate"), _
                                                                     row("PreventDragDrop"), _
                                                                     row("PreventBadPasswordUse"), _
                                                                     row("ProvideAccessReason"), _
                                                                     row("ShowActiveDirectoryActions"), _
                                                                     row("EnablePasswordResetSchedule"), _
                                                                     row("PasswordResetSchedule"), _
                                                                     row("AddDaysToExpiryDate"), _
                                                                     row("AuthorisedAPICalls"), _
                                                                     row("PasswordResetEnabled"), _
                                                                     row("ForcePasswordGenerator"), _
                                                                     row("HidePasswords"), _
                                                                     row("ShowGuide"), _
                                                                     PasswordHost, _
                                                                     row("OneTimePasswords"), _
                                                                     Reason, _
                                                                     row("NoApprovers"), _
                                                                     row("DisableNotifications"))
                Next

                If NewPasswordID = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("CopySettingsFromPasswordListID of '{0}' was not found in the database when trying to add the new Password List called '{1}'.", MyPasswordList.CopySettingsFromPasswordListID, MyPasswordList.PasswordList), True)
                End If

                ' The column settings can only be added after the list exists, because they
                ' are keyed on NewPasswordID.
                dt = Common.QueryPasswordListColumnSettingsDataTable(MyPasswordList.CopySettingsFromPasswordListID)
                For Each row As DataRow In dt.Rows
                    Common.AddPasswordListColumnsSettings(NewPasswordID, row("UserName_Settings"), row("Description_Settings"), row("AccountType_Settings"), row("URL_Settings"), row("Password_Settings"), row("PasswordStrength_Settings"), row("ExpiryDate_Settings"), row("Notes_Settings"), row("GenericField1_Settings"), row("GenericField2_Settings"), row("GenericField3_Settings"), row("GenericField4_Settings"), row("GenericField5_Settings"), row("GenericField6_Settings"), row("GenericField7_Settings"), row("GenericField8_Settings"), row("GenericField9_Settings"), row("GenericField10_Settings"))
                Next

            ElseIf MyPasswordList.CopySettingsFromTemplateID <> "" Then
                ' This mirrors the copy-from-list branch, with the template row as the source.
                dt = Common.QueryPasswordListTemplate(MyPasswordList.CopySettingsFromTemplateID)
                For Each row As DataRow In dt.Rows

                    If IsNothing(MyPasswordList.PrivatePasswordList) = False Then
                        PrivatePasswordList = MyPasswordList.PrivatePasswordList
                    Else
                        PrivatePasswordList = row("PrivatePasswordList")
                    End If

                    If IsNothing(MyPasswordList.Guide) = False Then
                        Guide = MyPasswordList.Guide
                    Else
                        Guide = row("Guide").ToString
                    End If

                    If IsNothing(MyPasswordList.ImageFileName) = False Then
                        ImageFileName = MyPasswordList.ImageFileName
                    Else
                        ImageFileName = row("ImageFileName").ToString
                    End If

                    NewPasswordID = Common.AddPasswordList(MyPasswordList.PasswordList, _
                                                                     MyPasswordList.Description, _
                                                                     ImageFileName, _
                                                                     Guide, _
                                                                     row("AllowExport"), _
                                                                     row("TimeBasedAccessRequired"), _
                                                                     PrivatePasswordList, _
                                                                     row("PasswordStrengthPolicyID"), _
                                                                     row("PasswordGeneratorID"), _
                                                                     row("CodePage"), _
                                                                     row("PreventPasswordReuse"), _
                                                                     row("AuthenticationType"), _
                                                                     row("AuthenticationPerSession"), _
                                                                     row("AuthenticationPassword"), _
                                                                     row("PreventExpiryDateModification"), _
                                                                     row("SetExpiryDate"), _
                                                                     row("ResetExpiryDate"), _
                                                                     row("PreventDragDrop"), _
                                                                     row("PreventBadPasswordUse"), _
                                                                     row("ProvideAccessReason"), _
                                                                     row("ShowActiveDirectoryActions"), _
                                                                     row("EnablePasswordResetSchedule"), _
                                                                     row("PasswordResetSchedule"), _
                                                                     row("AddDaysToExpiryDate"), _
                                                                     row("AuthorisedAPICalls"), _
                                                                     row("PasswordResetEnabled"), _
                                                                     row("ForcePasswordGenerator"), _
                                                                     row("HidePasswords"), _
                                                                     row("ShowGuide"), _
                                                                     PasswordHost, _
                                                                     row("OneTimePasswords"), _
                                                                     Reason, _
                                                                     row("NoApprovers"), _
                                                                     row("DisableNotifications"))
                Next

                If NewPasswordID = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("CopySettingsFromTemplateID of '{0}' was not found in the database when trying to add the new Password List called '{1}'.", MyPasswordList.CopySettingsFromTemplateID, MyPasswordList.PasswordList), True)
                End If

                ' The column settings are written against the NewPasswordID set in the loop
                ' above.
                dt = Common.QueryPasswordListTemplateColumnSettingsDataTable(MyPasswordList.CopySettingsFromTemplateID)
                For Each row As DataRow In dt.Rows
                    Common.AddPasswordListColumnsSettings(NewPasswordID, row("UserName_Settings"), row("Description_Settings"), row("AccountType_Settings"), row("URL_Settings"), row("Password_Settings"), row("PasswordStrength_Settings"), row("ExpiryDate_Settings"), row("Notes_Settings"), row("GenericField1_Settings"), row("GenericField2_Settings"), row("GenericField3_Settings"), row("GenericField4_Settings"), row("GenericField5_Settings"), row("GenericField6_Settings"), row("GenericField7_Settings"), row("GenericField8_Settings"), row("GenericField9_Settings"), row("GenericField10_Settings"))
                Next

            Else
                ' This joins six flags with ":", giving "True:True:True:True:False:False". The
                ' string is passed in the AuthorisedAPICalls position of AddPasswordList.
                Dim MyColumnSettings = True & ":" & True & ":" & True & ":" & True & ":" & False & ":" & False
                If IsNothing(MyPasswordList.Guide) = False Then
                    Guide = MyPasswordList.Guide
                End If
                If IsNothing(MyPasswordList.ImageFileName) = False Then
                    ImageFileName = MyPasswordList.ImageFileName
                End If

                NewPasswordID = Common.AddPasswordList(MyPasswordList.PasswordList, _
                                                                     MyPasswordList.Description, _
                                                                     ImageFileName, _
                                                                     Guide, _
                                                                     True, _
                                                                     False, _
                                                                     MyPasswordList.PrivatePasswordList, _
                                                                     "1", _
                                                                     "0", _
                                                                     "", _
                                                                     "5", _
                                                                     "0", _
                                                                     False, _
                                                                     "", _
                                                                     False, _
                                                                     "0", _
                                                                     "0", _
                                                                     True, _
                                                                     True, _
                                                                     False, _
                                                                     False, _
                                                                     False, _
                                                                     "00:00", _
                                                                     "90", _
                                                                     MyColumnSettings, _
                                                                     False, _
                                                                     False, _
                                                                     False, _
                                                                     False, _
                                                                     PasswordHost, _
                                                                     False, _
                                                                     Reason, _
                                                                     "1", _
                                                                     False)

                ' Each column setting is one ";"-separated string. The fixed columns have nine
                ' fields, and the generic fields have nine fields with "1" in the fourth. Keep
                ' the field count and positions unchanged, because
                ' AddPasswordListColumnsSettings takes the strings as they are.
                Dim UserName_Settings As String = "True;False;;;;;;;False"
                Dim Description_Settings As String = "True;False;;;;;;;False"
                Dim AccountType_Settings As String = "False;False;;;;;;;False"

                Dim URL_Settings As String = ""
                ' The local PrivatePasswordList is set only in the two copy branches. In this
                ' branch the request's own flag is read instead.
                If MyPasswordList.PrivatePasswordList = True Then
                    URL_Settings = "True;False;;;;;;;False"
                Else
                    URL_Settings = "False;False;;;;;;;False"
                End If

                Dim Password_Settings As String = "True;True;;;;;;;False"
                Dim PasswordStrength_Settings As String = "True;True;;;;;;;False"
                Dim ExpiryDate_Settings As String = "True;False;;;;;;;False"
                Dim Notes_Settings As String = "True;False;;;;;;;False"
                Dim GenericField1_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField2_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField3_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField4_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField5_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField6_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField7_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField8_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField9_Settings As String = "False;False;;1;;;;False;False"
                Dim GenericField10_Settings As String = "False;False;;1;;;;False;False"

                Common.AddPasswordListColumnsSettings(NewPasswordID, UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings)
            End If

            ' Only the last table assigned to dt is disposed here.
            dt.Dispose()
            '
            ' Set or clone permissions
            '
            If PropagatePermissions Then
                ' Set the password list to inherit from its parent folder, and then clone all permission/propagation, etc to this new password list
                Common.SetPasswordListInheritPermissions(NewPasswordID)
                ' The parent folder's permissions take priority over every other source. The
                ' check at the parent folder lookup has already made sure no copy ids or
                ' explicit Permission were given in this case.
                Common.CloneFolderPermissions(ParentFolderPasswordListID, MyPasswordList.PasswordList, NewPasswordID, Reason)
            ElseIf MyPasswordList.CopyPermissionsFromPasswordListID <> "" Then
                ' The two CopyPermissions calls differ only in the fifth argument, which is
                ' True when the source id is a template.
                Common.CopyPermissions(MyPasswordList.CopyPermissionsFromPasswordListID, NewPasswordID, MyPasswordList.PasswordList, False, False, Reason)
            ElseIf MyPasswordList.CopyPermissionsFromTemplateID <> "" Then
                Common.CopyPermissions(MyPasswordList.CopyPermissionsFromTemplateID, NewPasswordID, MyPasswordList.PasswordList, False, True, Reason)
            Else
                ' LocalADGroup was set only when an explicit Permission was given. Every value
                ' other than the two named kinds ends in the local security group branch.
                If LocalADGroup = "User Account" Then
                    ' Only the user grant passes the request's PrivatePasswordList flag. The
                    ' group grants always pass False, which matches the rule that private
                    ' lists take no group permissions.
                    Common.GrantListAccess("User Account", MyPasswordList.ApplyPermissionsForUserID, NewPasswordID, MyPasswordList.PasswordList, "", MyPasswordList.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, MyPasswordList.PrivatePasswordList, Reason)
                ElseIf LocalADGroup = "Active Directory Security Group" Then
                    Common.GrantListAccess("Active Directory Security Group", MyPasswordList.ApplyPermissionsForSecurityGroupID, NewPasswordID, MyPasswordList.PasswordList, GroupName, MyPasswordList.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, False, Reason)
                Else
                    Common.GrantListAccess("Local Security Group", MyPasswordList.ApplyPermissionsForSecurityGroupID, NewPasswordID, MyPasswordList.PasswordList, GroupName, MyPasswordList.Permission, "", "", SystemSettings.MobileAccessPermissionsDefault, False, False, Reason)
                End If
            End If

            '
            ' Now set the TreeView State used in the Navigation Tree
            ' 
            Common.AddTreeViewStateRecord(NewPasswordID, MyPasswordList.NestUnderFolderID)

            '
            ' And at last, link up to the Template if required
            '
            If MyPasswordList.LinkToTemplate = True Then
                ' The template id checked near the top of the method is the one linked here.
                Common.LinkPasswordListToTemplate(MyPasswordList.CopySettingsFromTemplateID, NewPasswordID)
            End If

            '
            ' Synchronise Folder Access
            '
            Common.SynchronizeFolderAccess(NewPasswordID)

            '
            ' Same last little bit of clean up by updating the newly added password lists Tree Path, which is used during searches on Inactive Accounts
            '
            Common.UpdateTreePath(NewPasswordID)

            '
            ' Get a copy of the newly added Password List record, to return back to the user for confirmation
            '
            Dim MyPasswordListReturned As New List(Of PasswordList)
            ' The new list is read back by id with an empty API key. The key was already
            ' validated at the top of this method.
            MyPasswordListReturned = Common.QueryPasswordList(NewPasswordID, "", False, False, True, Reason)

            ' Only the first list returned is sent back, with status Created.
            response = Request.CreateResponse(HttpStatusCode.Created, MyPasswordListReturned(0))
        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
            ' response is given a value here only so that it is assigned on every path before
            ' the Return.
            response = Nothing
        End If

        Return response
    End Function


End Class
