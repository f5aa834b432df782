' Serves a Web API search over shared password lists and returns the matches as PasswordList
' objects. The one method first runs a fixed sequence of gatekeeping checks through Common and
' SystemSettings: the anonymous API switch, maintenance mode, the allowed IP ranges and the API
' key. It then builds a parameterised SQL query, adding a WHERE clause only for each filter
' argument that is not empty. Each returned row is mapped to a PasswordList, with the tree path,
' authentication type and generator name reshaped for display, and one audit entry is written per
' row. The SQL text and its parameter list are built in two separate passes that must test
' identical conditions.
Imports System.DirectoryServices.AccountManagement
Imports BSIDAPI
Imports Ais.Net
Imports System.Net.Http.Formatting
Imports System.Net.Http

Imports System.Net
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Web.Http.Hosting
Imports System.Net.Http.Headers
Imports System.IO
Imports System.Web.Optimization

Public Class SearchPasswordListsController
    Inherits System.Web.Http.ApiController

#Region "Public Web Methods"
    ''' <summary>
    ''' Every filter is optional, and an empty string means no filter. A value wrapped in double
    ''' quotes asks for an exact match, and any other value asks for a substring match. The API key
    ''' may come from the query string or from an "APIKey" header.
    ''' </summary>
    Public Function GetPasswordLists(Optional ByVal PasswordList As String = "", Optional ByVal Description As String = "", Optional ByVal TreePath As String = "", Optional ByVal APIKey As String = "", Optional ByVal SiteID As String = "", Optional ByVal SiteLocation As String = "") As IEnumerable(Of PasswordList)

        Dim sSQL As String = ""
        Dim currentAuthType As String = ""
        Dim PasswordLists As New List(Of PasswordList)

        ' The checks run in this order, so a caller blocked at the anonymous-API or IP stage never
        ' reaches key validation.
        If Not SystemSettings.AnonAPIAllowed Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)  ' This thow's an execption, so no exitting function required
        End If

        Common.CheckMaintenanceMode()

        If Not SystemSettings.ValidIPAddress Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)  ' This thow's an execption, so no exitting function required
        End If

        Dim SuppliedAPIKey As String = ""

        ' A query-string key takes precedence over the header, and the header is consulted only
        ' when the APIKey argument is empty.
        If APIKey <> "" Then

            If (SystemSettings.PreventAPIKeyQS = True) And APIKey <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)  ' This thow's an execption, so no exitting function required
            End If

            SuppliedAPIKey = APIKey
        Else
            ' The Contains test has to come before GetValues, because HttpHeaders.GetValues throws
            ' when the named header is absent.
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)  ' This thow's an execption, so no exitting function required
            End If

            SuppliedAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault
        End If

        ' A result of 0 from ValidateAPIKey is treated as a rejected key. The first argument is
        ' passed as an empty string.
        If Common.ValidateAPIKey("", SuppliedAPIKey) = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)  ' This thow's an execption, so no exitting function required
        End If

        ' The optional "Reason" header is not used for filtering. It is only appended to each
        ' audit message written further down.
        Dim sReason As String = ""
        If Request.Headers.Contains("Reason") Then
            sReason = Request.Headers.GetValues("Reason").FirstOrDefault
        End If

        Using Conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Conn.Open()

            Dim Cmd As New SqlClient.SqlCommand
            Dim Reader As SqlClient.SqlDataReader

            ' TotalPasswords is computed per list by a correlated subquery that counts only
            ' passwords not flagged as deleted. The left joins keep lists that have no generator,
            ' policy or site, and the generator and policy names then come back as NULL.
            sSQL = "SELECT PasswordLists.*, (SELECT COUNT(PasswordID) FROM [Passwords] PSSWD WHERE (PSSWD.PasswordListID = PasswordLists.PasswordListID) AND (PSSWD.Deleted = 0)) As TotalPasswords, PasswordGenerators.GeneratorName, PasswordStrengthPolicies.PolicyName "
            sSQL += "FROM [PasswordLists] "
            sSQL += "LEFT OUTER JOIN [PasswordGenerators] ON PasswordGenerators.PasswordGeneratorID = PasswordLists.PasswordGeneratorID "
            sSQL += "LEFT OUTER JOIN [PasswordStrengthPolicies] ON PasswordStrengthPolicies.PasswordStrengthPolicyID = PasswordLists.PasswordStrengthPolicyID "
            sSQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Folders and private password lists are always excluded, whatever filters are
            ' supplied.
            sSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) "

            If PasswordList <> "" Then
                ' The quote test looks only at the first and last characters. For example, "Web"
                ' wrapped in quotes becomes an exact match on Web, while Web without quotes
                ' becomes LIKE '%Web%'. A lone quote character passes both tests and becomes an
                ' exact match on an empty string.
                If Left(PasswordList, 1) = """" And Right(PasswordList, 1) = """" Then
                    sSQL += " And (PasswordList = @PasswordList) "
                Else
                    sSQL += " And (PasswordList Like @PasswordList) "
                End If
            End If

            If Description <> "" Then
                If Left(Description, 1) = """" And Right(Description, 1) = """" Then
                    sSQL += " And (Description = @Description) "
                Else
                    sSQL += " And (Description Like @Description) "
                End If
            End If

            If TreePath <> "" Then
                If Left(TreePath, 1) = """" And Right(TreePath, 1) = """" Then
                    sSQL += " And (TreePath = @TreePath) "
                Else
                    sSQL += " And (TreePath LIKE @TreePath) "
                End If
            End If

            If SiteID <> "" Then
                sSQL += " AND (PasswordLists.SiteID = @SiteID) "
            End If

            ' The literal value "Internal" is special: it selects lists whose site join found no
            ' SiteLocation row, and it adds no parameter.
            If SiteLocation <> "" Then
                If SiteLocation <> "Internal" Then
                    If Left(SiteLocation, 1) = """" And Right(SiteLocation, 1) = """" Then
                        sSQL += " And (SiteLocations.SiteLocation = @SiteLocation) "
                    Else
                        sSQL += " AND (SiteLocations.SiteLocation LIKE @SiteLocation) "
                    End If
                Else
                    sSQL += " AND (SiteLocations.SiteLocation IS NULL) "
                End If
            End If

            ' The ORDER BY must be appended last, after every optional AND clause, for the SQL to
            ' stay valid.
            sSQL += "ORDER BY PasswordList"
            ' From here the parameters are added under the same conditions as the clauses above.
            ' If either pass is changed alone, the query will reference an undeclared parameter or
            ' carry an unused one.
            Cmd = New SqlClient.SqlCommand(sSQL, Conn)

            If PasswordList <> "" Then
                If Left(PasswordList, 1) = """" And Right(PasswordList, 1) = """" Then
                    ' TrimStart and TrimEnd strip every leading and trailing quote, not just one
                    ' of each, so two quotes on each side of Web still yields Web.
                    Cmd.Parameters.AddWithValue("@PasswordList", PasswordList.TrimStart(Chr(34)).TrimEnd(Chr(34)))
                Else
                    ' The user's text goes inside the % wildcards unescaped, so any % or _ it
                    ' contains also acts as a LIKE wildcard.
                    Cmd.Parameters.AddWithValue("@PasswordList", "%" + PasswordList + "%")
                End If
            End If

            If Description <> "" Then
                If Left(Description, 1) = """" And Right(Description, 1) = """" Then
                    Cmd.Parameters.AddWithValue("@Description", Description.TrimStart(Chr(34)).TrimEnd(Chr(34)))
                Else
                    Cmd.Parameters.AddWithValue("@Description", "%" + Description + "%")
                End If
            End If

            If TreePath <> "" Then
                If Left(TreePath, 1) = """" And Right(TreePath, 1) = """" Then
                    Cmd.Parameters.AddWithValue("@TreePath", TreePath.TrimStart(Chr(34)).TrimEnd(Chr(34)))
                Else
                    Cmd.Parameters.AddWithValue("@TreePath", "%" + TreePath + "%")
                End If
            End If

            If SiteID <> "" Then
                Cmd.Parameters.AddWithValue("@SiteID", SiteID)
            End If

            ' This condition mirrors the SiteLocation branch above. "Internal" is skipped because
            ' its IS NULL clause has no parameter.
            If SiteLocation <> "" AndAlso SiteLocation <> "Internal" Then
                If Left(SiteLocation, 1) = """" And Right(SiteLocation, 1) = """" Then
                    Cmd.Parameters.AddWithValue("@SiteLocation", SiteLocation.TrimStart(Chr(34)).TrimEnd(Chr(34)))
                Else
                    Cmd.Parameters.AddWithValue("@SiteLocation", "%" + SiteLocation + "%")
                End If
            End If


            Reader = Cmd.ExecuteReader
            ' An empty result takes a separate path with the False flag, unlike the rejections
            ' above, which pass True.
            If Reader.HasRows Then
                While Reader.Read

                    Dim objPasswordList As New PasswordList
                    objPasswordList.PasswordListID = Reader("PasswordListID").ToString
                    objPasswordList.PasswordList = Reader("PasswordList").ToString
                    objPasswordList.Description = Reader("Description").ToString

                    ' The stored TreePath is the parent path, so the list's own name is appended
                    ' to it. A root parent "\" gives "\Servers", and a parent "\Infra" gives
                    ' "\Infra\Servers", without doubling the backslash.
                    Dim sTreePath As String = ""
                    If Reader("TreePath").ToString = "\" Then
                        sTreePath = Reader("TreePath").ToString + Reader("PasswordList").ToString
                    Else
                        sTreePath = Reader("TreePath").ToString + "\" + Reader("PasswordList").ToString
                    End If

                    objPasswordList.TreePath = sTreePath
                    objPasswordList.ImageFileName = Reader("ImageFileName").ToString
                    objPasswordList.Guide = Reader("Guide").ToString
                    objPasswordList.AllowExport = Reader("AllowExport").ToString
                    objPasswordList.PrivatePasswordList = Reader("PrivatePasswordList").ToString
                    objPasswordList.TimeBasedAccessRequired = Reader("TimeBasedAccessRequired").ToString
                    objPasswordList.NoApprovers = Reader("NoApprovers").ToString
                    objPasswordList.DisableNotifications = Reader("DisableNotifications").ToString
                    objPasswordList.PasswordStrengthPolicyID = Reader("PasswordStrengthPolicyID").ToString
                    objPasswordList.PasswordGeneratorID = Reader("PasswordGeneratorID").ToString
                    ' The stored code page value is passed through Common.GetCodePageName rather
                    ' than returned raw.
                    objPasswordList.CodePage = Common.GetCodePageName(Reader("CodePage").ToString)
                    objPasswordList.PreventPasswordReuse = Reader("PreventPasswordReuse").ToString

                    ' The value is reset for each row so that a row whose code is not matched
                    ' below does not inherit the previous row's text.
                    currentAuthType = ""
                    ' The column text is compared against integer cases, so VB converts it
                    ' numerically. Any code outside 0 to 11 leaves AuthenticationType as an empty
                    ' string.
                    Select Case Reader("AuthenticationType").ToString
                        Case 0
                            currentAuthType = "None Required"
                        Case 1
                            currentAuthType = "Use Separate Password"
                        Case 2
                            currentAuthType = "Use Active Directory Authentication"
                        Case 3
                            currentAuthType = "Use ScramblePad Authentication"
                        Case 4
                            currentAuthType = "Use Forms Based Authentication"
                        Case 5
                            currentAuthType = "Use Google Authenticator"
                        Case 6
                            currentAuthType = "Use RSA SecurID Authentication"
                        Case 7
                            currentAuthType = "Use Email Temporary Pin Code"
                        Case 8
                            currentAuthType = "Use AuthAnvil Authentication"
                        Case 9
                            currentAuthType = "Use Duo Security"
                        Case 10
                            currentAuthType = "Use One-Time Password"
                        Case 11
                            currentAuthType = "Use RADIUS Authentication"
                    End Select

                    objPasswordList.AuthenticationType = currentAuthType

                    objPasswordList.AuthenticationPerSession = Reader("AuthenticationPerSession").ToString
                    objPasswordList.PreventExpiryDateModification = Reader("PreventExpiryDateModification").ToString
                    objPasswordList.SetExpiryDate = Reader("SetExpiryDate").ToString
                    objPasswordList.ResetExpiryDate = Reader("ResetExpiryDate").ToString
                    objPasswordList.PreventDragDrop = Reader("PreventDragDrop").ToString
                    objPasswordList.PasswordResetEnabled = Reader("PasswordResetEnabled").ToString
                    objPasswordList.ForcePasswordGenerator = Reader("ForcePasswordGenerator").ToString
                    objPasswordList.HidePasswords = Reader("HidePasswords").ToString
                    objPasswordList.ShowGuide = Reader("ShowGuide").ToString
                    objPasswordList.PreventBadPasswordUse = Reader("PreventBadPasswordUse").ToString
                    objPasswordList.ProvideAccessReason = Reader("ProvideAccessReason").ToString
                    objPasswordList.TotalPasswords = Reader("TotalPasswords").ToString

                    ' DBNull.ToString gives an empty string, so a list with no linked generator
                    ' from the left join gets the descriptive default text.
                    If Reader("GeneratorName").ToString = "" Then
                        objPasswordList.GeneratorName = "Using user's personal Password Generator Options"
                    Else
                        objPasswordList.GeneratorName = Reader("GeneratorName").ToString
                    End If

                    objPasswordList.PolicyName = Reader("PolicyName").ToString
                    objPasswordList.EnablePasswordResetSchedule = Reader("EnablePasswordResetSchedule").ToString
                    objPasswordList.PasswordResetSchedule = Reader("PasswordResetSchedule").ToString
                    objPasswordList.AddDaysToExpiryDate = Reader("AddDaysToExpiryDate").ToString

                    PasswordLists.Add(objPasswordList)

                    ' One audit entry is written for every list returned, so a broad search
                    ' produces as many audit records as rows. The reason text, when supplied, is
                    ' appended to the message.
                    Dim sAudit As String = "The Password List record '" + Reader("PasswordList").ToString + "' was retrieved via the API."
                    If sReason <> "" Then
                        sAudit += " Reason = " + sReason + "."
                    End If
                    Common.AddAuditing("Password List Retrieved", sAudit, Reader("PasswordListID").ToString, 0, 2, "", "WebAPI", "Web API", "Account")

                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("You search for Password List records return zero results."), False)
            End If

            ' The reader and command are closed explicitly, and the connection is disposed when
            ' the Using block ends.
            Reader.Close()
            Cmd.Dispose()

        End Using

        ' The list holds the matches in PasswordList order, and it is empty when nothing matched
        ' and execution gets this far.
        Return PasswordLists

    End Function
#End Region

End Class
