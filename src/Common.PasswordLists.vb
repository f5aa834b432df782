' Adds, lists and reads password lists and password list templates for the Web API, as shared
' members of the partial Common controller class. AddPasswordList writes a new list in two steps:
' an insert that returns the new identity, then an update of the fields whose stored values are
' built from that identity. QueryPasswordLists checks the API key and then returns every shared,
' non-folder list the caller's IP ranges allow. QueryPasswordListTemplates and
' QueryBasicPasswordDetails are plain reads. Every method opens its own connection from the
' PasswordstateConnectionString setting, and the two that return list data write an audit entry
' through AddAuditing.
Imports System.IO
Imports System.Net.Http
Imports System.Net
Imports System.Web.Http
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Web.Mvc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports System.Web.Http.Results
Imports System.Security.Cryptography
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Data
Imports Moserware.Security.Cryptography


Partial Public Class Common
    Inherits System.Web.Http.ApiController

#Region "Password Lists"

    ''' <summary>
    ''' Creates a password list row from the given settings and returns its new PasswordListID.
    ''' AuthenticationPassword, AuthorisedAPICalls and ShowActiveDirectoryActions' partner fields
    ''' are not all in the insert: the first two and the GUID are written afterwards because their
    ''' stored values include the new ID. MyReason is only used in the audit text, and the audit
    ''' entry is written only after both statements succeed, because an exception from either
    ''' database step leaves the method before it.
    ''' </summary>
    Public Shared Function AddPasswordList(ByVal PasswordList As String, ByVal Description As String, ByVal ImageFileName As String, ByVal Guide As String, ByVal AllowExport As Boolean, ByVal TimeBasedAccessRequired As Boolean, _
                                           ByVal PrivatePasswordList As Boolean, ByVal PasswordStrengthPolicyID As Int32, ByVal PasswordGeneratorID As String, ByVal CodePage As String, ByVal PreventPasswordReuse As Int32, _
                                           ByVal AuthenticationType As Int32, ByVal AuthenticationPerSession As Boolean, ByVal AuthenticationPassword As String, ByVal PreventExpiryDateModification As Boolean, _
                                           ByVal SetExpiryDate As Int32, ByVal ResetExpiryDate As Int32, ByVal PreventDragDrop As Boolean, ByVal PreventBadPasswordUse As Boolean, ByVal ProvideAccessReason As Boolean, _
                                           ByVal ShowActiveDirectoryActions As Boolean, ByVal EnablePasswordResetSchedule As Boolean, ByVal PasswordResetSchedule As String, ByVal AddDaysToExpiryDate As Int32, _
                                           ByVal AuthorisedAPICalls As String, ByVal PasswordResetEnabled As Boolean, ByVal ForcePasswordGenerator As Boolean, ByVal HidePasswords As Boolean, ByVal ShowGuide As Boolean, _
                                           ByVal SiteID As String, ByVal OneTimePasswords As Boolean, ByVal MyReason As String, ByVal NoApprovers As String, ByVal DisableNotifications As Boolean) As Int32

        Dim PasswordListID As Int32 = 0
        Dim GUIDValue As String = ""
        Dim sql As String = ""

        ' OLE DB is used here, not SqlClient, so the provider name is put in front of the
        ' configured connection string. Parameters on this command are bound by position.
        Dim objConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand As OleDbCommand

        ' SET NOCOUNT ON suppresses the row-count message from the INSERT, so that ExecuteScalar
        ' reads the identity from the trailing SELECT.
        sql = "SET NOCOUNT ON "
        ' Column order in this list must match both the ? placeholders and the AddWithValue calls
        ' below, because OLE DB binds by position and ignores the parameter names. Note that
        ' PrivatePasswordList comes before TimeBasedAccessRequired and ResetExpiryDate before
        ' SetExpiryDate, in the SQL and in the calls alike.
        sql += "INSERT INTO [PasswordLists] (PasswordList, Description, ImageFileName, Guide, AllowExport, PrivatePasswordList, TimeBasedAccessRequired, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, "
        sql += "AuthenticationType, AuthenticationPerSession, PreventExpiryDateModification, ResetExpiryDate, PreventDragDrop, PreventBadPasswordUse, ProvideAccessReason, SetExpiryDate, ShowActiveDirectoryActions, EnablePasswordResetSchedule, PasswordResetSchedule, "
        sql += "AddDaysToExpiryDate, PasswordResetEnabled, ForcePasswordGenerator, HidePasswords, ShowGuide, SiteID, OneTimePasswords, NoApprovers, DisableNotifications) "
        sql += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "
        ' @@IDENTITY returns the last identity value made on this connection.
        sql += "SELECT @@IDENTITY "
        sql += "SET NOCOUNT OFF"

        objCommand = New OleDbCommand(sql, objConnection)
        ' Add a parameter only at the same position as its column above; inserting a call anywhere
        ' else shifts every later value into the wrong column.
        objCommand.Parameters.AddWithValue("PasswordList", PasswordList)
        objCommand.Parameters.AddWithValue("Description", Description)
        objCommand.Parameters.AddWithValue("ImageFileName", ImageFileName)
        objCommand.Parameters.AddWithValue("Guide", Guide)
        objCommand.Parameters.AddWithValue("AllowExport", AllowExport)
        objCommand.Parameters.AddWithValue("PrivatePasswordList", PrivatePasswordList)
        objCommand.Parameters.AddWithValue("TimeBasedAccessRequired", TimeBasedAccessRequired)
        objCommand.Parameters.AddWithValue("PasswordStrengthPolicyID", PasswordStrengthPolicyID)
        objCommand.Parameters.AddWithValue("PasswordGeneratorID", PasswordGeneratorID)
        objCommand.Parameters.AddWithValue("CodePage", CodePage)
        objCommand.Parameters.AddWithValue("PreventPasswordReuse", PreventPasswordReuse)
        objCommand.Parameters.AddWithValue("AuthenticationType", AuthenticationType)
        objCommand.Parameters.AddWithValue("AuthenticationPerSession", AuthenticationPerSession)
        objCommand.Parameters.AddWithValue("PreventExpiryDateModification", PreventExpiryDateModification)
        objCommand.Parameters.AddWithValue("ResetExpiryDate", ResetExpiryDate)
        objCommand.Parameters.AddWithValue("PreventDragDrop", PreventDragDrop)
        objCommand.Parameters.AddWithValue("PreventBadPasswordUse", PreventBadPasswordUse)
        objCommand.Parameters.AddWithValue("ProvideAccessReason", ProvideAccessReason)
        objCommand.Parameters.AddWithValue("SetExpiryDate", SetExpiryDate)
        objCommand.Parameters.AddWithValue("ShowActiveDirectoryActions", ShowActiveDirectoryActions)
        objCommand.Parameters.AddWithValue("EnablePasswordResetSchedule", EnablePasswordResetSchedule)
        objCommand.Parameters.AddWithValue("PasswordResetSchedule", PasswordResetSchedule)
        objCommand.Parameters.AddWithValue("AddDaysToExpiryDate", AddDaysToExpiryDate)
        objCommand.Parameters.AddWithValue("PasswordResetEnabled", PasswordResetEnabled)
        objCommand.Parameters.AddWithValue("ForcePasswordGenerator", ForcePasswordGenerator)
        objCommand.Parameters.AddWithValue("HidePasswords", HidePasswords)
        objCommand.Parameters.AddWithValue("ShowGuide", ShowGuide)
        objCommand.Parameters.AddWithValue("SiteID", SiteID)
        objCommand.Parameters.AddWithValue("OneTimePasswords", OneTimePasswords)
        objCommand.Parameters.AddWithValue("NoApprovers", NoApprovers)
        objCommand.Parameters.AddWithValue("DisableNotifications", DisableNotifications)
        Try
            objConnection.Open()
            ' The identity comes back as a numeric value, so it goes through Long before Integer;
            ' a value above the Int32 range would raise an OverflowException here.
            PasswordListID = CInt(CLng(objCommand.ExecuteScalar()))
        Finally
            ' The Finally block closes and disposes the connection and command even when the
            ' insert fails, and the exception then propagates to the caller.
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Dim objConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim objCommand2 As OleDbCommand

        ' This second statement runs only after the insert, because the encrypted values and the
        ' GUID hash all include the PasswordListID that the insert produced.
        sql = "UPDATE [PasswordLists] SET AuthenticationPassword = ?, AuthorisedAPICalls = ?, GUID = ? WHERE (PasswordListID = ?)"
        objCommand2 = New OleDbCommand(sql, objConnection2)
        ' The GUID source string concatenates the ID, the Boolean as text and the authentication
        ' type; for ID 42, PrivatePasswordList False and AuthenticationType 1 it is "42False1",
        ' which is then passed to GenerateHMACHash.
        GUIDValue = PasswordListID & PrivatePasswordList & AuthenticationType
        ' An empty AuthenticationPassword is stored as NULL rather than encrypted. Otherwise the
        ' plaintext given to AES_Encrypt is the list ID, the ¿ character, then the password, so
        ' list 42 with "abc" encrypts "42¿abc".
        If AuthenticationPassword <> "" Then
            objCommand2.Parameters.AddWithValue("AuthenticationPassword", Passwordstate.Crypto.AES_Encrypt(PasswordListID & "¿" & AuthenticationPassword))
        Else
            objCommand2.Parameters.AddWithValue("AuthenticationPassword", DBNull.Value)
        End If
        ' AuthorisedAPICalls is always encrypted, even when empty, using the same ID-and-¿ prefix
        ' as the password above.
        objCommand2.Parameters.AddWithValue("AuthorisedAPICalls", Passwordstate.Crypto.AES_Encrypt(PasswordListID & "¿" & AuthorisedAPICalls))
        objCommand2.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(GUIDValue))
        objCommand2.Parameters.AddWithValue("PasswordListID", PasswordListID)
        Try
            objConnection2.Open()
            objCommand2.ExecuteNonQuery()
        Finally
            objConnection2.Close()
            objCommand2.Dispose()
            objConnection2.Dispose()
        End Try

        Dim MyAuditDetails As String = "Web API Account (" & "WebAPI" & ") added a new Password List called '" & PasswordList & "'."
        ' The reason is appended only when one was supplied, for example "... called 'Servers'.
        ' Reason = audit."
        If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."
        AddAuditing("Password List Added", MyAuditDetails, PasswordListID, 0, 2, "", "WebAPI", "Web API", "Account")

        Return PasswordListID

    End Function

    ''' <summary>
    ''' Returns the shared password lists the API caller may see, after checking the API key. A list
    ''' is skipped when it has API IP ranges set and the caller's address falls outside them. An
    ''' audit entry is written when the query finds rows, and a NotFound message is raised when it
    ''' finds none.
    ''' </summary>
    Public Shared Function QueryPasswordLists(ByVal APIKey As String, ByVal MyReason As String) As IEnumerable(Of PasswordList)

        Dim MySQL As String = ""
        Dim AuthenticationTypeText As String = ""
        ' PasswordListID starts empty and is passed into ValidateAPIKey; the single-list filter
        ' further down is added only when it is non-empty at that point.
        Dim PasswordListID As String = ""
        Dim UseSharedPasswordList As Boolean = True
        Dim SiteLocationText As String = "Internal"
        Dim APIRangesText As String = ""
        Dim passwordlists As List(Of PasswordList) = New List(Of PasswordList)()

        ' A result of 0 from ValidateAPIKey means the key did not validate, and an Unauthorized
        ' message is raised.
        If ValidateAPIKey(PasswordListID, APIKey) = 0 Then
            ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
        End If

        Using objConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            objConnection.Open()

            ' TotalPasswords counts only non-deleted passwords in each list. The three joins are
            ' outer joins, so a list with no generator, policy or site still comes back, with
            ' those name columns null.
            MySQL = "SELECT PasswordLists.*, " & _
                    "(SELECT COUNT(PasswordID) FROM [Passwords] PSSWD WHERE (PSSWD.PasswordListID = PasswordLists.PasswordListID) AND (PSSWD.Deleted = 0)) As TotalPasswords, " & _
                    "PasswordGenerators.GeneratorName, PasswordStrengthPolicies.PolicyName, SiteLocations.SiteLocation "
            MySQL += "FROM [PasswordLists] "
            MySQL += "LEFT OUTER JOIN [PasswordGenerators] ON PasswordGenerators.PasswordGeneratorID = PasswordLists.PasswordGeneratorID "
            MySQL += "LEFT OUTER JOIN [PasswordStrengthPolicies] ON PasswordStrengthPolicies.PasswordStrengthPolicyID = PasswordLists.PasswordStrengthPolicyID "
            MySQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Private lists and folders are excluded, and results are ordered by list name.
            MySQL += "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder <> 1) "
            If PasswordListID <> "" Then MySQL += "AND (PasswordLists.PasswordListID = @PasswordListID) "
            MySQL += "ORDER BY PasswordLists.PasswordList"

            Dim cmd As SqlCommand = New SqlCommand(MySQL, objConnection)
            ' The parameter is added under the same condition as the filter, so the SQL and the
            ' parameter set always agree.
            If PasswordListID <> "" Then cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows = True Then

                While rdr.Read()

                    ' A SiteID of 0 means the internal site, whose name is not taken from
                    ' SiteLocations. SiteLocationText is set on every row, so no value carries
                    ' over from the previous list.
                    If rdr("SiteID") <> "0" Then
                        SiteLocationText = rdr("SiteLocation").ToString()
                    Else
                        SiteLocationText = "Internal"
                    End If

                    ' The allowed IP ranges are stored encrypted and may be null, so CheckNullByte
                    ' runs first. An empty result means no restriction and the list is included;
                    ' otherwise the list is included only when IsIpAddressValidForPasswordList
                    ' accepts the caller.
                    APIRangesText = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(rdr("APIAllowedIPRanges")))
                    If APIRangesText <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(APIRangesText) Then
                            UseSharedPasswordList = True
                        Else
                            UseSharedPasswordList = False
                        End If
                    Else
                        UseSharedPasswordList = True
                    End If

                    ' Lists rejected by the IP check are left out silently. They still count as
                    ' rows for HasRows, so the result can be empty without the NotFound message
                    ' being raised.
                    If UseSharedPasswordList Then
                        Dim passwordlist As New PasswordList
                        passwordlist.PasswordListID = rdr("PasswordListID")
                        passwordlist.PasswordList = rdr("PasswordList").ToString()
                        passwordlist.Description = rdr("Description").ToString()
                        passwordlist.ImageFileName = rdr("ImageFileName").ToString()
                        passwordlist.Guide = rdr("Guide").ToString()
                        passwordlist.AllowExport = rdr("AllowExport").ToString()
                        passwordlist.PrivatePasswordList = rdr("PrivatePasswordList").ToString()
                        passwordlist.TimeBasedAccessRequired = rdr("TimeBasedAccessRequired").ToString()
                        passwordlist.NoApprovers = rdr("NoApprovers").ToString()
                        passwordlist.DisableNotifications = rdr("DisableNotifications").ToString()
                        passwordlist.PasswordStrengthPolicyID = rdr("PasswordStrengthPolicyID").ToString()
                        passwordlist.PasswordGeneratorID = rdr("PasswordGeneratorID").ToString()
                        passwordlist.CodePage = GetCodePageName(rdr("CodePage").ToString())
                        passwordlist.PreventPasswordReuse = rdr("PreventPasswordReuse").ToString()

                        ' The text is reset to empty for each row, so a stored authentication type
                        ' outside 0 to 11 yields an empty string. The string value is compared
                        ' against each integer case, so "3" selects the ScramblePad text.
                        AuthenticationTypeText = ""
                        Select Case rdr("AuthenticationType").ToString()
                            Case 0 : AuthenticationTypeText = "None Required"
                            Case 1 : AuthenticationTypeText = "Use Separate Password"
                            Case 2 : AuthenticationTypeText = "Use Active Directory Authentication"
                            Case 3 : AuthenticationTypeText = "Use ScramblePad Authentication"
                            Case 4 : AuthenticationTypeText = "Use Forms Based Authentication"
                            Case 5 : AuthenticationTypeText = "Use Google Authenticator"
                            Case 6 : AuthenticationTypeText = "Use RSA SecurID Authentication"
                            Case 7 : AuthenticationTypeText = "Use Email Temporary Pin Code"
                            Case 8 : AuthenticationTypeText = "Use AuthAnvil Authentication"
                            Case 9 : AuthenticationTypeText = "Use Duo Security"
                            Case 10 : AuthenticationTypeText = "Use One-Time Password"
                            Case 11 : AuthenticationTypeText = "Use RADIUS Authentication"
                        End Select

                        passwordlist.AuthenticationType = AuthenticationTypeText
                        passwordlist.AuthenticationPerSession = rdr("AuthenticationPerSession").ToString()
                        passwordlist.PreventExpiryDateModification = rdr("PreventExpiryDateModification").ToString()
                        passwordlist.SetExpiryDate = rdr("SetExpiryDate").ToString()
                        passwordlist.ResetExpiryDate = rdr("ResetExpiryDate").ToString()
                        passwordlist.PreventDragDrop = rdr("PreventDragDrop").ToString()
                        passwordlist.PasswordResetEnabled = rdr("PasswordResetEnabled").ToString()
                        passwordlist.ForcePasswordGenerator = rdr("ForcePasswordGenerator").ToString()
                        passwordlist.HidePasswords = rdr("HidePasswords").ToString()
                        passwordlist.ShowGuide = rdr("ShowGuide").ToString()
                        passwordlist.PreventBadPasswordUse = rdr("PreventBadPasswordUse").ToString()
                        passwordlist.ProvideAccessReason = rdr("ProvideAccessReason").ToString()
                        passwordlist.TreePath = rdr("TreePath").ToString()
                        passwordlist.TotalPasswords = rdr("TotalPasswords").ToString()
                        ' An empty generator name, for example from a null PasswordGeneratorID
                        ' through the outer join, means the list has no generator of its own, and
                        ' this fixed text is shown instead.
                        If rdr("GeneratorName").ToString() = "" Then
                            passwordlist.GeneratorName = "Using user's personal Password Generator Options"
                        Else
                            passwordlist.GeneratorName = rdr("GeneratorName").ToString()
                        End If
                        passwordlist.PolicyName = rdr("PolicyName").ToString()
                        passwordlist.EnablePasswordResetSchedule = rdr("EnablePasswordResetSchedule").ToString()
                        passwordlist.PasswordResetSchedule = rdr("PasswordResetSchedule").ToString()
                        passwordlist.AddDaysToExpiryDate = rdr("AddDaysToExpiryDate").ToString()
                        passwordlist.SiteID = rdr("SiteID")
                        passwordlist.SiteLocation = SiteLocationText

                        passwordlists.Add(passwordlist)

                    End If

                End While

                ' One audit entry is written per call, with list ID 0, however many lists were
                ' returned.
                Dim MyAuditDetails As String = "All Shared Password Lists were retrieved via the API."
                If MyReason <> "" Then MyAuditDetails += " Reason = " & MyReason & "."
                AddAuditing("Password List Retrieved", MyAuditDetails, 0, 0, 2, "", "WebAPI", "Web API", "Account")

            Else

                ' Raised only when the query itself returned no rows, not when every row was
                ' filtered out by the IP check.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("There were no Shared Password Lists to retrieve."), True)

            End If

            ' The reader is disposed here and the connection is disposed when the Using block
            ' ends.
            rdr.Dispose()
        End Using

        Return passwordlists

    End Function

    ''' <summary>
    ''' Lists password list templates with their ID, name and Inbuilt flag. TemplateType "1" returns
    ''' only inbuilt templates, "2" only non-inbuilt ones, and any other value, including empty,
    ''' returns all of them. No ORDER BY is applied, and an empty list is returned when nothing
    ''' matches.
    ''' </summary>
    Public Shared Function QueryPasswordListTemplates(ByVal TemplateType As String) As IEnumerable(Of PasswordListTemplate)

        Dim MySQL As String = ""
        Dim passwordlisttemplates As List(Of PasswordListTemplate) = New List(Of PasswordListTemplate)()

        Using objConnection As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            objConnection.Open()

            MySQL = "SELECT PasswordListTemplates.PasswordListTemplateID, PasswordListTemplates.PasswordList, PasswordListTemplates.Inbuilt "
            MySQL += "FROM [PasswordListTemplates] "
            ' TemplateType is only compared with fixed strings and never put into the SQL, and at
            ' most one of these two WHERE clauses can apply.
            If TemplateType = "1" Then MySQL += "WHERE (PasswordListTemplates.Inbuilt = 1)"
            If TemplateType = "2" Then MySQL += "WHERE (PasswordListTemplates.Inbuilt = 0)"

            Dim cmd As SqlCommand = New SqlCommand(MySQL, objConnection)
            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows = True Then
                While rdr.Read()
                    Dim passwordlisttemplate As New PasswordListTemplate
                    passwordlisttemplate.PasswordListTemplateID = rdr("PasswordListTemplateID")
                    passwordlisttemplate.PasswordList = rdr("PasswordList").ToString()
                    passwordlisttemplate.Inbuilt = rdr("Inbuilt").ToString()

                    passwordlisttemplates.Add(passwordlisttemplate)

                End While
            End If

            rdr.Dispose()
        End Using

        Return passwordlisttemplates

    End Function

    ''' <summary>
    ''' Returns the basic fields of a password matched by both its list ID and its password ID, as a
    ''' DataTable with a fixed set of columns. The table has no rows when nothing matches. Both IDs
    ''' are passed as string parameters to the query, and the select is run through a SqlDataSource
    ''' built in code rather than on a page.
    ''' </summary>
    Public Shared Function QueryBasicPasswordDetails(ByVal PasswordListID As String, ByVal PasswordID As String) As DataTable

        Dim MySQL As String = ""
        Dim sdsSelect As New DataSourceSelectArguments(Nothing)
        Dim dvCustom As DataView

        Dim MySqlDataSource As New SqlDataSource
        MySqlDataSource.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        Dim DataTable As New DataTable

        MySQL = "SELECT Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, AccountTypes.AccountType "
        MySQL += "FROM [Passwords] "
        MySQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        MySQL += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
        MySQL += "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.PasswordID = @PasswordID)"

        MySqlDataSource.SelectCommand = MySQL
        MySqlDataSource.SelectParameters.Add("PasswordListID", PasswordListID)
        MySqlDataSource.SelectParameters.Add("PasswordID", PasswordID)

        ' With default settings SqlDataSource.Select returns a DataView, which this cast relies
        ' on. A DataSourceSelectArguments built from Nothing applies no sort expression.
        dvCustom = CType(MySqlDataSource.Select(sdsSelect), DataView)

        DataTable = New DataTable()

        ' Only PasswordID and ExpiryDate are typed, as Integer and Date; all other columns hold
        ' strings. A null ExpiryDate is stored as DBNull.
        DataTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        DataTable.Columns.Add("PasswordList")
        DataTable.Columns.Add("TreePath")
        DataTable.Columns.Add("Title")
        DataTable.Columns.Add("UserName")
        DataTable.Columns.Add("Description")
        DataTable.Columns.Add("AccountType")
        DataTable.Columns.Add("Notes")
        DataTable.Columns.Add("URL")
        DataTable.Columns.Add("ExpiryDate").DataType = GetType(Date)

        For Each drview As DataRowView In dvCustom

            Dim MyTreePath As String = ""
            ' The full path is the tree path plus the list name. A root path "\" gets no extra
            ' separator, so "\" and "Finance" give "\Finance", while "\IT\Servers" and "Web" give
            ' "\IT\Servers\Web".
            If drview("TreePath").ToString() = "\" Then
                MyTreePath = drview("TreePath").ToString() & drview("PasswordList").ToString()
            Else
                MyTreePath = drview("TreePath").ToString() & "\" & drview("PasswordList").ToString()
            End If

            ' Values must be passed in the same order the columns were added above, because
            ' Rows.Add fills them by position.
            DataTable.Rows.Add(drview("PasswordID"), drview("PasswordList"), MyTreePath, drview("Title"), _
                               drview("UserName"), drview("Description"), drview("AccountType"), drview("Notes"), drview("URL"), drview("ExpiryDate"))

        Next

        dvCustom.Dispose()
        MySqlDataSource.Dispose()

        Return DataTable

    End Function


#End Region

End Class
