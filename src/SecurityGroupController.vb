' Registers an existing Active Directory security group through a POST endpoint and returns the
' stored row. Post checks global switches and the security-groups API key and validates the group
' and domain names. It then calls QuerySecurityGroupExists to look up the group's SID over LDAP,
' using the read account stored for that domain. A found SID leads to an insert, an audit entry, a
' flag that requests a directory sync, and a re-read through QuerySecurityGroupID, while an empty
' SID yields a NotFound response. On a passive node none of this runs and writes are refused.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration
Imports PasswordstateAPI.Passwordstate
Imports System.Data.OleDb

''' <summary>
''' Both Shared helpers open their own connections from the same configured connection string, so
''' each call is independent of any other open connection.
''' </summary>
Public Class SecurityGroupController
    Inherits System.Web.Http.ApiController

    'JSON Example (single row ): { "SecurityGroupName": "Logs Readers", "ADDomainNetBIOS": "DOMAIN" } 
    Function Post(SecurityGroup As SecurityGroupPost, Optional APIKey As String = "") As HttpResponseMessage
        ' Holds the identity returned by the insert, which later drives the re-read of the new
        ' row.
        Dim intNewSecurityGroupID = 0

        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        ' PreventAPIKeyQS concerns only the optional query-string key; a key supplied in the JSON
        ' body is unaffected.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        ' The key check, the field validation and the insert all sit inside this branch, so a
        ' passive node goes straight to the Forbidden message at the end without looking at the
        ' key.
        If Not Common.PassiveNode Then
            If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)

            ' Check API Key is valid
            Dim strAPIKEy As String = ""
            ' A non-empty query-string key takes precedence over the body's APIKey. The body value
            ' is consulted only when the query string gives none, and in that case it must be
            ' non-empty.
            If APIKey <> "" Then ' A Query-String was specified, so use this value
                strAPIKEy = APIKey
            Else 'Else no Query-String was specified, so use value from JSON post
                If SecurityGroup.APIKey = "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Security Groups API Key. Please check if the API Key value has been specified, and is correct."), True)
                strAPIKEy = SecurityGroup.APIKey
            End If

            ' This is plain string equality against the configured key converted to text, so a key
            ' that differs even by a trailing space fails.
            If SystemSettings.SecurityGroupsAPIKey.ToString() <> strAPIKEy Then
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Security Groups API Key. Please check if the API Key value is correct."), True)
            Else
                ' Check if mandatory fields have been populated
                If IsNothing(SecurityGroup.SecurityGroupName) Then
                    ' Only Nothing and lengths above 255 are rejected, so an empty name passes
                    ' both tests; for example, 256 characters fails and 255 passes.
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The SecurityGroupName field is mandatory and must have a value specified."), True)
                ElseIf Len(SecurityGroup.SecurityGroupName) > 255 Then
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The SecurityGroupName field is longer than 255 characters."), True)
                End If
                ' The same rules apply to the domain name, which later selects the ADDomains row
                ' used for the directory lookup.
                If IsNothing(SecurityGroup.ADDomainNetBIOS) Then
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The ADDomainNetBIOS field is mandatory and must have a value specified."), True)
                ElseIf Len(SecurityGroup.ADDomainNetBIOS) > 255 Then
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The ADDomainNetBIOS field is longer than 255 characters."), True)
                End If

                ' Check that this Security Group actually exists in the AD Domain specified 
                Dim strSecurityGroupSID = ""
                ' An empty result covers two cases: an unknown domain, where no LDAP search is
                ' made, and a group that is not found in the directory. Both lead to the NotFound
                ' response below.
                strSecurityGroupSID = QuerySecurityGroupExists(SecurityGroup.SecurityGroupName, SecurityGroup.ADDomainNetBIOS)
                If strSecurityGroupSID = "" Then
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.NotFound, String.Format("SecurityGroupName '{0}' for Domain '{1}' was not found in Active Directory.", SecurityGroup.SecurityGroupName, SecurityGroup.ADDomainNetBIOS), True)
                Else
                    'Add the Security Group to list of available Security Groups
                    Dim oConnection As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    Dim strSQL As String

                    ' NOCOUNT keeps the INSERT's row-count message out of the results, so
                    ' ExecuteScalar reads the value produced by SELECT @@IDENTITY.
                    strSQL = "SET NOCOUNT ON "
                    strSQL = strSQL + "INSERT INTO [SecurityGroups] (SecurityGroupName, Description, ADSecurityGroup, ADDomainNetBIOS, ADSyncTime, ObjectSID, SiteID) "
                    ' OLE DB binds "?" placeholders by position, not by name, so the AddWithValue
                    ' calls below must stay in the same order as the column list.
                    strSQL = strSQL + "VALUES (?, ?, ?, ?, ?, ?, ?)"
                    strSQL = strSQL + "SELECT @@IDENTITY "
                    strSQL = strSQL + "SET NOCOUNT OFF"

                    Dim oCommand As OleDbCommand = New OleDbCommand(strSQL, oConnection)
                    oCommand.Parameters.AddWithValue("SecurityGroupName", SecurityGroup.SecurityGroupName)
                    ' In Visual Basic a Nothing string equals "", so an omitted Description is
                    ' stored as an empty string rather than NULL.
                    If SecurityGroup.Description = "" Then
                        oCommand.Parameters.AddWithValue("Description", "")
                    Else
                        oCommand.Parameters.AddWithValue("Description", SecurityGroup.Description)
                    End If
                    ' Rows created here are always flagged as directory groups, stamped with the
                    ' current time as their sync time, and given the SID found above and SiteID
                    ' "0".
                    oCommand.Parameters.AddWithValue("ADSecurityGroup", True)
                    oCommand.Parameters.AddWithValue("ADDomainNetBIOS", SecurityGroup.ADDomainNetBIOS)
                    oCommand.Parameters.AddWithValue("ADSyncTime", Common.GetCurrentDateTime())
                    oCommand.Parameters.AddWithValue("ObjectSID", strSecurityGroupSID)
                    oCommand.Parameters.AddWithValue("SiteID", "0")

                    Try
                        oConnection.Open()
                        ' The Finally block closes and disposes the connection and command even if
                        ' the insert throws, and an exception there skips the audit and sync steps
                        ' below.
                        intNewSecurityGroupID = CLng(oCommand.ExecuteScalar())
                    Finally
                        oConnection.Close() : oCommand.Dispose() : oConnection.Dispose()
                    End Try

                    ' Add auditing record specifying what id was updated/added
                    Dim auditDescription = "The Web API Account (WebAPI) added the Active Directory Security Group '" & SecurityGroup.SecurityGroupName & "' to Passwordstate."
                    Common.AddAuditing("Security Group Added", auditDescription, 0, 0, 2, "", "WebAPI", "Web API", "Account")

                    'Trigger the Out-of-band AD Sync to occur on the next pass of the Timer Thread)
                    Dim con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    ' The UPDATE has no WHERE clause, so every SystemSettings row gets
                    ' OutOfBandADSync = 1.
                    strSQL = "UPDATE [SystemSettings] SET OutOfBandADSync = 1"
                    Dim cmd As SqlCommand = New SqlCommand(strSQL, con) : Using (con) : con.Open() : cmd.ExecuteNonQuery() : End Using

                    'Return the newly added Security Group
                    Dim colSecurityGroups As New List(Of SecurityGroup)

                    ' Re-reading the new row makes the response carry the database values; the
                    ' first element is returned with 201 Created.
                    colSecurityGroups = QuerySecurityGroupID(intNewSecurityGroupID) : Return Request.CreateResponse(Of SecurityGroup)(HttpStatusCode.Created, colSecurityGroups(0))
                End If
            End If
        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.", True) : Return Nothing
        End If
    End Function


    Shared Function QuerySecurityGroupExists(SecurityGroupName As String, ADDomainNetBIOS As String) As String
        ' Returns the group's SID in string form, or "" when the domain has no ADDomains row
        ' joined to its read account, or when no group with that cn exists.
        Dim strResult As String = ""
        Dim strSQL As String = "" : Dim strADDomainLDAP As String = "" : Dim strADDomainFQDN As String = "" : Dim blnLDAP As Boolean = True

        '*************************************************************************************************************************************
        'Get the AD Domain details and the account used to read from it

        Dim UserName = "" : Dim Password As String = ""

        Dim reader As SqlDataReader : Dim Command As SqlCommand

        ' Domain settings and the read account come from one joined query. If several rows match,
        ' the loop keeps the last row's values.
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString) : con.Open()

            strSQL = "SELECT ADDomains.*, PrivilegedAccounts.UserName, PrivilegedAccounts.Password "
            strSQL += "FROM [ADDomains] "
            strSQL += "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE (ADDomains.ADDomainNetBIOS = @ADDomainNetBIOS)"

            Command = New SqlCommand(strSQL, con)
            Command.Parameters.AddWithValue("ADDomainNetBIOS", ADDomainNetBIOS)
            reader = Command.ExecuteReader

            If reader.HasRows Then
                While reader.Read
                    strADDomainLDAP = reader("ADDomainLDAP").ToString()
                    strADDomainFQDN = reader("FQDN").ToString()
                    blnLDAP = reader("LDAP").ToString()
                    UserName = reader("UserName").ToString()
                    ' The stored password passes through CheckNullByte and AES_Decrypt before it
                    ' is used as the bind credential.
                    Password = Crypto.AES_Decrypt(Common.CheckNullByte(reader("Password")))
                End While
            End If
            reader.Dispose()
        End Using

        '*************************************************************************************************************************************
        ' Search AD Directory to get results
        If strADDomainLDAP <> "" Then
            ' strValue is the DirectoryEntry authentication type. It is 1 by default and becomes
            ' 2, with port 636 appended, when the domain's LDAP column is false; for example,
            ' corp.example.com becomes corp.example.com:636.
            Dim strValue As Integer = 1
            If blnLDAP = "False" Then
                strValue = 2
                strADDomainFQDN = strADDomainFQDN + ":636"
            End If

            Dim colResults As DirectoryServices.SearchResultCollection = Nothing

            Dim objDirectory As New DirectoryServices.DirectoryEntry
            ' The bind path is built from the FQDN. ADDomainLDAP only decides whether a search is
            ' attempted at all.
            objDirectory = New DirectoryServices.DirectoryEntry("LDAP://" & strADDomainFQDN, UserName, Password, strValue)

            Dim objADSearch As DirectoryServices.DirectorySearcher = Nothing
            Try
            objADSearch = New DirectoryServices.DirectorySearcher(objDirectory)
            objADSearch.PageSize = 1000 'So we can return more than the normal 1,000 record limit 
            objADSearch.SearchScope = DirectoryServices.SearchScope.Subtree 'Sets the searchscope to everything from the current point in the tree. This is actually default.
            Dim objTimeSpan As TimeSpan = objADSearch.ServerTimeLimit 'KeePs the server from timing out if the query spans many domains.
            objADSearch.ServerTimeLimit = objTimeSpan

            Dim strSearch As String = LCase(SecurityGroupName)
            ' The name is lowercased and Nothing becomes "". Backslash is escaped first so the
            ' escapes added for *, (, ) and NUL are not escaped again; for example, "Admins (EU)"
            ' becomes "admins \28eu\29" and is matched literally.
            strSearch = If(strSearch, "").Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")

            ' The filter matches only objects of class group whose cn equals the escaped name.
            objADSearch.Filter = "(&(objectClass=group)(cn=" + strSearch + "))"

            colResults = objADSearch.FindAll()
            For Each objSearchResult As DirectoryServices.SearchResult In colResults
                ' objectSID holds the binary SID, and SecurityIdentifier converts it to string
                ' form. Each match overwrites strResult, so when there are several matches the
                ' last one's SID is returned.
                strResult = New System.Security.Principal.SecurityIdentifier(objSearchResult.Properties("objectSID")(0), 0).ToString
            Next
            Finally
                ' The Nothing checks cover a bind or search failure that occurs before the
                ' collection or searcher was assigned.
                If colResults IsNot Nothing Then colResults.Dispose()
                If objADSearch IsNot Nothing Then objADSearch.Dispose()
                objDirectory.Dispose()
            End Try
        End If

        Return strResult
    End Function


    Shared Function QuerySecurityGroupID(id As Integer) As IEnumerable(Of SecurityGroup)
        ' Reads one group by ID into a list and reports an unknown ID as NotFound; Post relies on
        ' element 0 of the result.
        Dim strSQL As String = ""

        Dim colSecurityGroups As New List(Of SecurityGroup)

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString) : con.Open()

            strSQL = "SELECT SecurityGroups.*, SiteLocations.SiteLocation "
            strSQL += "FROM [SecurityGroups] "
            strSQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = SecurityGroups.SiteID "
            strSQL += "WHERE (SecurityGroupID = @SecurityGroupID)"

            Dim Command As SqlCommand = New SqlCommand(strSQL, con)
            Command.Parameters.AddWithValue("@SecurityGroupID", id)
            Dim reader As SqlDataReader = Command.ExecuteReader

            If reader.HasRows Then
                While reader.Read
                    Dim SecurityGroup As New SecurityGroup

                    ' Values are read through ToString, so a NULL column arrives as an empty
                    ' string.
                    SecurityGroup.SecurityGroupID = reader("SecurityGroupID").ToString()

                    SecurityGroup.SecurityGroupName = reader("SecurityGroupName").ToString()
                    SecurityGroup.Description = reader("Description").ToString()
                    SecurityGroup.ADSecurityGroup = reader("ADSecurityGroup").ToString()
                    SecurityGroup.ADDomainNetBIOS = reader("ADDomainNetBIOS").ToString()
                    SecurityGroup.ObjectSID = reader("ObjectSID").ToString()

                    colSecurityGroups.Add(SecurityGroup)
                End While
            Else
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.NotFound, String.Format("SecurityGroupID '{0}' Not Found in the Database.", id), True)
            End If
            reader.Dispose()
        End Using

        ' Assigning to the function name sets the return value.
        QuerySecurityGroupID = colSecurityGroups
    End Function


End Class
