' Exposes a Web API controller with two actions: a GET search over folder rows in the database and
' a POST that creates a folder. Both actions first run the same checks in the same order: the
' anonymous-API setting, maintenance mode, the allowed-IP check, then API key validation. Each
' failure is reported through Common.ShowHttpResponseMessage with an HTTP status. The search
' builds its SQL text and its parameters in two matching passes over the same optional filters,
' then maps each row into a Folder. Creation reads the parent folder's inheritance settings, adds
' the folder and its permissions through Common helpers, and returns the new record with status
' 201.
Imports System.Web.Http
Imports PasswordstateAPI.Common
Imports PasswordstateAPI.SystemSettings
Imports System.Net
Imports System.Net.Http
Imports System.Configuration

Public Class FoldersController
    Inherits ApiController

    ''' <summary>
    ''' Every filter is optional, and an empty string means that filter is skipped. A value wrapped
    ''' in double quotes is matched exactly once the quotes are removed. Any other value is a
    ''' substring match, wrapped in % on both sides for LIKE.
    ''' </summary>
    Function GetFolders(Optional FolderName As String = "", Optional Description As String = "", Optional TreePath As String = "", Optional APIKey As String = "", Optional SiteID As String = "", Optional SiteLocation As String = "") As IEnumerable(Of Folder)
        Dim sSQL As String = ""
        Dim foundAccountList As New List(Of Folder)

        If AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        CheckMaintenanceMode()

        If ValidIPAddress() = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim APIKeyToUse As String = ""
        ' A non-empty query-string key takes precedence over the header. When PreventAPIKeyQS is
        ' set, supplying a key in the query string is refused instead.
        If Not APIKey = "" Then
            If PreventAPIKeyQS And Not APIKey = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
            End If
            APIKeyToUse = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
            End If
            ' FirstOrDefault takes the first value if the APIKey header is repeated.
            APIKeyToUse = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' A return value of 0 from ValidateAPIKey is treated as a rejected key.
        If Common.ValidateAPIKey("", APIKeyToUse) = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
        End If

        ' The connection string is looked up by name in the application configuration. The Using
        ' block closes the connection even if a query step throws.
        Using sqlConnection1 As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Dim cmd As New SqlClient.SqlCommand()

            '************************************************************************************
            sSQL = "SELECT PasswordLists.* "
            sSQL = sSQL & "FROM [PasswordLists] "
            sSQL = sSQL & "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Folder = 1 keeps only PasswordLists rows flagged as folders. The LEFT OUTER JOIN
            ' keeps rows that have no matching SiteLocations row, which the "Internal" filter
            ' below depends on.
            sSQL = sSQL & "WHERE (Folder = 1) "

            If Not FolderName = "" Then
                ' For example, FolderName "Finance" in quotes gives PasswordList = @PasswordList
                ' with value Finance. Unquoted Finance gives LIKE with value %Finance%. TrimStart
                ' and TrimEnd remove every leading and trailing quote, not just one.
                If Left(FolderName, 1) = ControlChars.Quote And Right(FolderName, 1) = ControlChars.Quote Then
                    sSQL = sSQL & " And (PasswordList = @PasswordList) "
                Else
                    sSQL = sSQL & " And (PasswordList Like @PasswordList) "
                End If
            End If

            If Not Description = "" Then
                If Left(Description, 1) = ControlChars.Quote And Right(Description, 1) = ControlChars.Quote Then
                    sSQL = sSQL & " And (Description = @Description) "
                Else
                    sSQL = sSQL & " And (Description Like @Description) "
                End If
            End If

            If Not TreePath = "" Then
                If Left(TreePath, 1) = ControlChars.Quote And Right(TreePath, 1) = ControlChars.Quote Then
                    sSQL = sSQL & " And (TreePath = @TreePath) "
                Else
                    sSQL = sSQL & " And (TreePath LIKE @TreePath) "
                End If
            End If

            ' SiteID has no quote handling and is always an exact comparison.
            If Not SiteID = "" Then
                sSQL = sSQL & " AND (PasswordLists.SiteID = @SiteID) "
            End If

            If Not SiteLocation = "" Then
                ' The literal Internal selects rows with a null SiteLocation from the outer join,
                ' so no @SiteLocation placeholder is written in that case.
                If Not SiteLocation = "Internal" Then
                    If Left(SiteLocation, 1) = ControlChars.Quote And Right(SiteLocation, 1) = ControlChars.Quote Then
                        sSQL = sSQL & " And (SiteLocations.SiteLocation = @SiteLocation) "
                    Else
                        sSQL = sSQL & " AND (SiteLocations.SiteLocation LIKE @SiteLocation) "
                    End If
                Else
                    sSQL = sSQL & " AND (SiteLocations.SiteLocation IS NULL) "
                End If
            End If

            ' Each fragment above begins or ends with a space, so the clauses stay separated when
            ' concatenated.
            sSQL = sSQL & "ORDER BY PasswordList"
            '************************************************************************************

            Dim objCommand As New SqlClient.SqlCommand(sSQL, sqlConnection1)

            ' This pass must mirror the SQL-building pass condition for condition. Every
            ' placeholder written above needs a parameter of the same name, or the query fails
            ' when executed. The Internal case adds none because it wrote none.
            If Not FolderName = "" Then
                If Left(FolderName, 1) = ControlChars.Quote And Right(FolderName, 1) = ControlChars.Quote Then
                    objCommand.Parameters.AddWithValue("@PasswordList", FolderName.TrimStart(ControlChars.Quote).TrimEnd(ControlChars.Quote))
                Else
                    objCommand.Parameters.AddWithValue("@PasswordList", "%" & FolderName & "%")
                End If
            End If

            If Not Description = "" Then
                If Left(Description, 1) = ControlChars.Quote And Right(Description, 1) = ControlChars.Quote Then
                    objCommand.Parameters.AddWithValue("@Description", Description.TrimStart(ControlChars.Quote).TrimEnd(ControlChars.Quote))
                Else
                    objCommand.Parameters.AddWithValue("@Description", "%" & Description & "%")
                End If
            End If

            If Not TreePath = "" Then
                If Left(TreePath, 1) = ControlChars.Quote And Right(TreePath, 1) = ControlChars.Quote Then
                    objCommand.Parameters.AddWithValue("@TreePath", TreePath.TrimStart(ControlChars.Quote).TrimEnd(ControlChars.Quote))
                Else
                    objCommand.Parameters.AddWithValue("@TreePath", "%" & TreePath & "%")
                End If
            End If

            If Not SiteID = "" Then
                objCommand.Parameters.AddWithValue("@SiteID", SiteID)
            End If

            If Not SiteLocation = "" Then
                If Not SiteLocation = "Internal" Then
                    If Left(SiteLocation, 1) = ControlChars.Quote And Right(SiteLocation, 1) = ControlChars.Quote Then
                        objCommand.Parameters.AddWithValue("@SiteLocation", SiteLocation.TrimStart(ControlChars.Quote).TrimEnd(ControlChars.Quote))
                    Else
                        objCommand.Parameters.AddWithValue("@SiteLocation", "%" & SiteLocation & "%")
                    End If
                End If
            End If

            Dim objDataReader1 As SqlClient.SqlDataReader
            objDataReader1 = objCommand.ExecuteReader

            ' An empty result goes to ShowHttpResponseMessage with NotFound and False as the last
            ' argument, where the other calls pass True.
            If objDataReader1.HasRows Then
                Do While objDataReader1.Read

                    Dim myFolder As New Folder

                    ' ToString turns a database null into an empty string instead of failing.
                    myFolder.FolderID = objDataReader1("PasswordListID").ToString
                    myFolder.FolderName = objDataReader1("PasswordList").ToString
                    myFolder.Description = objDataReader1("Description").ToString

                    Dim sTreePath As String = ""
                    ' The root path "\" already ends with a separator, so the name is appended
                    ' directly. TreePath "\" with Finance gives "\Finance", while "\Corp" with
                    ' Finance gives "\Corp\Finance".
                    If objDataReader1("TreePath").ToString = "\" Then
                        sTreePath = objDataReader1("TreePath").ToString & objDataReader1("PasswordList").ToString
                    Else
                        sTreePath = objDataReader1("TreePath").ToString & "\" & objDataReader1("PasswordList").ToString
                    End If
                    myFolder.TreePath = sTreePath

                    foundAccountList.Add(myFolder)
                Loop
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("You search for Folder records return zero results."), False)
            End If
            ' The reader and command are released here, and the connection is closed by End Using.
            objDataReader1.Close()
            objCommand.Dispose()
        End Using

        Return foundAccountList
    End Function

    ''' <summary>
    ''' All work happens only when PassiveNode is False. Otherwise a Forbidden message is sent and
    ''' Nothing is returned. The API key comes from the header when present, otherwise from the
    ''' body's APIKey field.
    ''' </summary>
    Public Function Post(MyFolder As FolderPost) As Net.Http.HttpResponseMessage
        If AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        CheckMaintenanceMode()

        ' "0" stands for no site and is kept when neither the parent folder nor the request
        ' supplies one.
        Dim sSiteID As String = "0"
        If PassiveNode = False Then
            If ValidIPAddress() = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
            End If

            Dim iFolderID As Integer = 0
            Dim foundAccountList As New List(Of GeneratePassword)

            If Request.Headers.Contains("APIKey") Then
                Dim ApiKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
                If Common.ValidateAPIKey("", ApiKey) = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the System Wide API Key. Please check the API Key has been specified and is correct."), True)
                End If
            Else
                If Common.ValidateAPIKey("", MyFolder.APIKey) = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the System Wide API Key. Please check the API Key has been specified and is correct."), True)
                End If
            End If

            Dim bPropagatePermissions As Boolean = False
            Dim iPropagatePermissionsFromFolderID As Integer = 0
            Dim sParentFolderSiteID As String = "0"
            Dim sGuide As String = ""
            Dim dt As New DataTable

            ' "0" means the folder is created at the top level. Any other value goes through CInt,
            ' which throws for non-numeric text.
            If Not MyFolder.NestUnderFolderID = "0" Then
                dt = Common.QueryParentFolderPropagatingPermissions(CInt(MyFolder.NestUnderFolderID), True)
                If dt.Rows.Count <> 0 Then
                    ' If several rows come back, the values from the last row are the ones kept.
                    For Each dRow As DataRow In dt.Rows
                        bPropagatePermissions = dRow("PropagatePermissions")
                        iPropagatePermissionsFromFolderID = dRow("PasswordListID")
                        sParentFolderSiteID = dRow("SiteID")
                    Next
                End If
                dt.Dispose()
            End If

            ' Explicit permission sources are refused when the folder is nested under a parent
            ' that propagates permissions. That holds when PropagatePermissions is supplied and
            ' either copy-from ID is non-empty.
            If Not IsNothing(MyFolder.PropagatePermissions) AndAlso (Not MyFolder.NestUnderFolderID = "0" And bPropagatePermissions = True) AndAlso (Not MyFolder.CopyPermissionsFromPasswordListID = "" Or Not MyFolder.CopyPermissionsFromTemplateID = "") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("You cannot specify permissions for this Folder if it is inheriting permissions from an upper-level Folder."), True)
            End If
            If IsNothing(MyFolder.FolderName) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Folder Name field is mandatory and must have a value specified."), True)
            End If
            If IsNothing(MyFolder.FolderName) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Folder Name field is mandatory and must have a value specified."), True)
            End If

            ' A parent site always wins over the request's SiteID. Parent "3" with request "5"
            ' gives "3", top level with request "5" gives "5", and neither gives "0".
            If IsNothing(MyFolder.SiteID) Then
                If Not sParentFolderSiteID = "0" Then
                    sSiteID = sParentFolderSiteID
                Else
                    sSiteID = "0"
                End If
            Else
                If Not sParentFolderSiteID = "0" Then
                    sSiteID = sParentFolderSiteID
                Else
                    sSiteID = MyFolder.SiteID
                End If
            End If

            If Not IsNothing(MyFolder.Guide) Then
                sGuide = MyFolder.Guide
            End If

            ' AddFolder returns the new folder's ID, which every later step keys on.
            ' PropagatePermissions is passed as text via CStr.
            iFolderID = Common.AddFolder(MyFolder.FolderName, MyFolder.Description, CStr(MyFolder.PropagatePermissions), sGuide, sSiteID)

            Dim sReason As String = ""
            ' The optional Reason header is forwarded to whichever permission copy runs below.
            If Request.Headers.Contains("Reason") Then
                sReason = Request.Headers.GetValues("Reason").FirstOrDefault()
            End If

            ' Inheritance from the parent takes precedence. Otherwise a source password list ID is
            ' used before a template ID, and the final True argument marks the template case.
            If bPropagatePermissions = True Then
                Common.SetPasswordListInheritPermissions(iFolderID)
                Common.CloneFolderPermissions(iPropagatePermissionsFromFolderID, MyFolder.FolderName, CStr(iFolderID), sReason)
            Else
                If Not MyFolder.CopyPermissionsFromPasswordListID = "" Then
                    Common.CopyPermissions(CInt(MyFolder.CopyPermissionsFromPasswordListID), iFolderID, MyFolder.FolderName, True, False, sReason)
                ElseIf Not MyFolder.CopyPermissionsFromTemplateID = "" Then
                    Common.CopyPermissions(CInt(MyFolder.CopyPermissionsFromTemplateID), iFolderID, MyFolder.FolderName, True, True, sReason)
                End If
            End If

            ' These run after permissions are applied and before the path is read back below. The
            ' parent link and tree path must exist for QueryPasswordListPath to return the full
            ' path.
            Common.AddTreeViewStateRecord(iFolderID, MyFolder.NestUnderFolderID)
            Common.SynchronizeFolderAccess(iFolderID)
            Common.UpdateTreePath(iFolderID)

            Dim foundFolder As New List(Of Folder)
            Dim myFolderRecord As New Folder

            myFolderRecord.FolderID = iFolderID
            myFolderRecord.FolderName = MyFolder.FolderName
            myFolderRecord.Description = MyFolder.Description

            ' The returned path already ends with the folder's own name, matching the TreePath
            ' shape produced by GetFolders.
            Dim fullTreePathWithNameOnEnd As String = Common.QueryPasswordListPath(iFolderID)
            myFolderRecord.TreePath = fullTreePathWithNameOnEnd

            foundFolder.Add(myFolderRecord)

            ' The single new record is returned with status 201 Created.
            Return Request.CreateResponse(Of Folder)(HttpStatusCode.Created, foundFolder(0))
        Else
            ' This branch runs on the passive node, where data changes are refused.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
            Return Nothing
        End If
    End Function

End Class
