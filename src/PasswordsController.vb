Option Strict Off

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports PasswordstateAPI.Passwordstate

Public Class PasswordsController
    Inherits System.Web.Http.ApiController

    Public Function GetPassword(ByVal id As Integer, ByVal APIKey As String, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of Password)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if System Settings are preventing API Keys being used as query strings
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get List of Passwords from Database
        Return Common.QueryPassword(id, APIKey, True, True, True, Reason, ExcludePassword, HashType)

    End Function

    Public Function GetPassword(ByVal id As Integer, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of Password)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure an API Key header has been specified
        If Not Request.Headers.Contains("APIKey") Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", id)
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get API Key from Header
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Get List of Passwords from Database
        Return Common.QueryPassword(id, APIKey, True, True, True, Reason, ExcludePassword, HashType)

    End Function

    Public Function Delete(ByVal id As Integer, ByVal APIKey As String, ByVal MoveToRecycleBin As Boolean) As HttpResponseMessage

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if System Settings are preventing API Keys being used as query strings
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' perform delete on the Password
        Return PreparePasswordDelete(id, APIKey, MoveToRecycleBin, Reason)

    End Function

    Public Function Delete(ByVal id As Integer, ByVal MoveToRecycleBin As Boolean) As HttpResponseMessage

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure an API Key header has been specified
        If Not Request.Headers.Contains("APIKey") Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", id)
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

        End If

        ' Get API Key from Header
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' perform delete on the Password
        Return PreparePasswordDelete(id, APIKey, MoveToRecycleBin, Reason)

    End Function

    Public Function GetPasswords(ByVal id As Integer, ByVal APIKey As String, ByVal QueryAll As String, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal PreventAuditing As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of Password)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if System Settings are preventing API Keys being used as query strings
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure related system setting is enabled if PreventAuditing is set to True
        If SystemSettings.AllowPreventAuditing = False And PreventAuditing = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get List of Passwords from Database
        Return Common.QueryPasswords(id, APIKey, PreventAuditing, True, ExcludePassword, Reason, HashType)

    End Function

    Public Function GetPasswords(ByVal id As Integer, ByVal QueryAll As String, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal PreventAuditing As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of Password)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure an API Key header has been specified
        If Not Request.Headers.Contains("APIKey") Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", id)
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

        End If

        ' ensure related system setting is enabled if PreventAuditing is set to True
        If SystemSettings.AllowPreventAuditing = False And PreventAuditing = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get API Key from Header
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Get List of Passwords from Database
        Return Common.QueryPasswords(id, APIKey, PreventAuditing, True, ExcludePassword, Reason, HashType)

    End Function

    Public Function GetPasswords(ByVal APIKey As String, ByVal QueryAll As String, Optional ByVal PreventAuditing As Boolean = False, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of PasswordsAll)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if System Settings are preventing API Keys being used as query strings
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure related system setting is enabled if PreventAuditing is set to True
        If SystemSettings.AllowPreventAuditing = False And PreventAuditing = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get List of Passwords from Database
        Return Common.QueryAllPasswords(APIKey, PreventAuditing, Reason, ExcludePassword, HashType)

    End Function

    Public Function GetPasswords(ByVal QueryAll As String, Optional ByVal PreventAuditing As Boolean = False, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of PasswordsAll)

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' ensure an API Key header has been specified
        If Not Request.Headers.Contains("APIKey") Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key. Please ensure a valid API Key is specified in the URL or HTTP Header Request.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

        End If

        ' ensure related system setting is enabled if PreventAuditing is set to True
        If SystemSettings.AllowPreventAuditing = False And PreventAuditing = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' check to see if reason is populated in header
        Dim Reason = ""
        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get API Key from Header
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Get List of Passwords from Database
        Return Common.QueryAllPasswords(APIKey, PreventAuditing, Reason, ExcludePassword, HashType)

    End Function


    Public Function Put(ByVal MyPassword As PasswordPut, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As HttpResponseMessage

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' declare variables used throughout this method
        Dim sAllowedIPRange As String = ""
        Dim IsValidAddress As Boolean = True
        Dim PasswordUpdateSQL As String = ""

        Dim PasswordInsertSQL As String = ""
        Dim ValueInsertSQL As String = ""

        Dim sSiteID As String = "0"
        Dim NewPassword As String = ""

        Dim bIsADPassword As Boolean = False
        Dim int_PasswordListID As Integer = 0
        Dim CurrentPassword As String = ""
        Dim UserName As String = ""
        Dim LinkID As String = ""
        Dim EncryptPassword As Boolean = False
        Dim TreePath As String
        Dim int_PasswordID As Integer
        Dim AccountTypeID As String = ""
        Dim Notes As String = ""
        Dim QueuePasswordReset As Boolean = False
        Dim PasswordList As String = ""
        Dim NewExpiryDate As Object
        Dim Title As String = ""
        Dim GenericField1 As Object
        Dim GenericField2 As Object
        Dim GenericField3 As Object
        Dim GenericField4 As Object
        Dim GenericField5 As Object
        Dim GenericField6 As Object
        Dim GenericField7 As Object
        Dim GenericField8 As Object
        Dim GenericField9 As Object
        Dim GenericField10 As Object
        Dim Description As String = ""
        Dim UpdateBrowserExtension As Boolean = False
        Dim URL As String = ""

        ' if processing is a High Availability or Disaster Recovery mode, don't process the write function and display an appropriate message
        If CBool(Common.PassiveNode) = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        Else

            ' PasswordID must be provided - or no further processing can continue
            If IsNothing(MyPassword.PasswordID) Then

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("The PasswordID value is missing and must be specified.")
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

            End If

            ' we need to get the PasswordListID first in order to get at the correct API Key for this Password
            int_PasswordListID = Common.QueryPasswordListID(MyPassword.PasswordID)
            sSiteID = Common.GetPasswordListSiteID(int_PasswordListID)

            ' check to see if header API key passed - if it is, use it, otherwise try to look for body parameter in json object
            If Request.Headers.Contains("APIKey") Then

                Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

                ' check if the value passed in from the API is a valid key
                If Common.ValidateAPIKey(int_PasswordListID, APIKey) = 0 Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", MyPassword.PasswordID)
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                End If

            Else

                ' check if the value passed in from the API is a valid key
                If Common.ValidateAPIKey(int_PasswordListID, MyPassword.APIKey) = 0 Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", MyPassword.PasswordID)
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                End If

            End If

            ' check to see if reason is populated in header
            Dim MyReason = ""
            If Request.Headers.Contains("Reason") Then
                MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()
            End If

            ' check to see if API Key Settings allow Updating a Password
            Dim MyPasswordListAPIKeySettings As String = Common.QueryAPIKeySettings(int_PasswordListID)
            Dim MyUpdatePasswordSettingArray() As String = MyPasswordListAPIKeySettings.Split(":")
            Dim DeletePasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(0))
            Dim UpdatePasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(1))
            Dim AddPasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(2))
            Dim ReadPasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(3))
            Dim ReadHistorySetting As Boolean = CBool(MyUpdatePasswordSettingArray(4))
            Dim ManageListSetting As Boolean = CBool(MyUpdatePasswordSettingArray(5))

            If UpdatePasswordSetting = False Then

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("The API Key Settings for the Password List with ID '{0}' prevents Updating of Passwords for this Password List.", int_PasswordListID)
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

            End If

            ' check to see if password was passed in - if not we would need to trigger a PW Reset operation
            If Not IsNothing(MyPassword.Password) Then
                EncryptPassword = True
            ElseIf MyPassword.GeneratePassword = True Then
                EncryptPassword = True
            End If

            ' query the Password List for the SiteID
            Dim MyPasswordList As New List(Of PasswordList)
            MyPasswordList = Common.QueryPasswordList(int_PasswordListID, MyPassword.APIKey, False, False, False, "")

            Common.UpdatePasswordResetAndValidationFields(MyPassword, sSiteID)

            ' Get the Password to Update
            Dim pwd As New List(Of Password)
            Dim PasswordValidationQueue As New List(Of PasswordQueued)
            Using SQLConnection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                SQLConnection.Open()

                Dim SQLcmd As New SqlClient.SqlCommand(PasswordUpdateSQL, SQLConnection)
                PasswordUpdateSQL = "SELECT Passwords.*, AccountTypes.AccountType, PasswordListColumnSettings.*, PasswordLists.PasswordListID, PasswordLists.APIHashRequired, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.TreePath, PasswordLists.APIAllowedIPRanges, PasswordLists.AddDaysToExpiryDate AS PasswordListAddDaysToExpiryDate, ADDomains.ADDomainNetBIOS, ADDomains.ADDomainLDAP, ADDomains.FQDN, "
                PasswordUpdateSQL += "Hosts.HostName, Hosts.HostType, Hosts.OperatingSystem, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber, PasswordLists.SiteID "
                PasswordUpdateSQL += "FROM [Passwords] "
                PasswordUpdateSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                PasswordUpdateSQL += "FULL OUTER JOIN [PasswordListColumnSettings] ON Passwords.PasswordListID = PasswordListColumnSettings.PasswordListID "
                PasswordUpdateSQL += "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
                PasswordUpdateSQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                PasswordUpdateSQL += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                PasswordUpdateSQL += "WHERE (Passwords.PasswordID = @PasswordID)"
                Dim MyCommand As New SqlClient.SqlCommand(PasswordUpdateSQL, SQLConnection)
                MyCommand.Parameters.AddWithValue("@PasswordID", MyPassword.PasswordID)
                Dim SQLreader As SqlClient.SqlDataReader = MyCommand.ExecuteReader

                If SQLreader.HasRows Then

                    While SQLreader.Read

                        ' check if Passwordstate API access is allowed on this specific Password List via the Allowed IP Ranges feature
                        sAllowedIPRange = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(SQLreader("APIAllowedIPRanges")))

                        If sAllowedIPRange <> "" Then
                            If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(sAllowedIPRange) = True Then
                                IsValidAddress = True
                            Else
                                IsValidAddress = False
                            End If
                        Else
                            IsValidAddress = True
                        End If

                        If IsValidAddress = False Then

                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
                            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

                        End If

                        ' in case a user tries to get a password from a list with Hash Required setting on, but fails to include a hashtype in the URL
                        If SQLreader("APIHashRequired").ToString = "True" And HashType = "" Then

                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("PasswordListID '{0}' is configured so the HashType paramater is mandatory, but it has not been specified.", SQLreader("PasswordListID").ToString)
                            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                        End If

                        ' in case a user tries to get a password from a list with Reason Required setting on, but fails to include a Reason in header
                        If SQLreader("APIReasonRequired").ToString = "True" And MyReason = "" Then

                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", SQLreader("PasswordListID").ToString)
                            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                        End If

                        If SQLreader("PasswordResetEnabled") = "True" And EncryptPassword = True Then

                            ' Set flag so we can return a different object to the caller
                            QueuePasswordReset = True

                            Dim GenField1_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField2_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField3_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField4_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField5_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField6_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField7_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField8_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField9_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}
                            Dim GenField10_EncryptedArray() As String = New String() {"", "", "", "", "", "", "", ""}

                            GenField1_EncryptedArray = SQLreader("GenericField1_Settings").ToString.Split(";")
                            GenField2_EncryptedArray = SQLreader("GenericField2_Settings").ToString.Split(";")
                            GenField3_EncryptedArray = SQLreader("GenericField3_Settings").ToString.Split(";")
                            GenField4_EncryptedArray = SQLreader("GenericField4_Settings").ToString.Split(";")
                            GenField5_EncryptedArray = SQLreader("GenericField5_Settings").ToString.Split(";")
                            GenField6_EncryptedArray = SQLreader("GenericField6_Settings").ToString.Split(";")
                            GenField7_EncryptedArray = SQLreader("GenericField7_Settings").ToString.Split(";")
                            GenField8_EncryptedArray = SQLreader("GenericField8_Settings").ToString.Split(";")
                            GenField9_EncryptedArray = SQLreader("GenericField9_Settings").ToString.Split(";")
                            GenField10_EncryptedArray = SQLreader("GenericField10_Settings").ToString.Split(";")

                            ' get current password, Current Password should be written out to screen as plain text
                            CurrentPassword = Common.ExtractPasswordValue("Passwords", "PasswordID", SQLreader("PasswordID"), "Password", Crypto.AES_Decrypt(Common.CheckNullByte(SQLreader("Password"))))

                            ' get and/or generate new password
                            If Not IsNothing(MyPassword.Password) Then
                                NewPassword = MyPassword.Password
                            Else
                                Dim randompasswordarray As New List(Of GeneratePassword)
                                randompasswordarray = Common.GetRandomPassword(SQLreader("PasswordGeneratorID"), 1, SQLreader("PasswordListID"))
                                NewPassword = randompasswordarray(0).Password
                            End If

                            ' check to see if password is from Active Directory - used for Password Dashboards
                            If SQLreader("AccountType").ToString.ToLower = "active directory" Then
                                bIsADPassword = True
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.Title) Then
                                Title = MyPassword.Title
                            Else
                                Title = SQLreader("Title").ToString
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.UserName) Then
                                UserName = MyPassword.UserName
                            Else
                                UserName = SQLreader("UserName").ToString
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.Description) Then
                                Description = MyPassword.Description
                            Else
                                Description = SQLreader("Description").ToString
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField1) Then
                                GenericField1 = MyPassword.GenericField1
                            Else
                                GenericField1 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField1").ToString, "Generic Field 1", GenField1_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField2) Then
                                GenericField2 = MyPassword.GenericField2
                            Else
                                GenericField2 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField2").ToString, "Generic Field 2", GenField2_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField3) Then
                                GenericField3 = MyPassword.GenericField3
                            Else
                                GenericField3 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField3").ToString, "Generic Field 3", GenField3_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField4) Then
                                GenericField4 = MyPassword.GenericField4
                            Else
                                GenericField4 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField4").ToString, "Generic Field 4", GenField4_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField5) Then
                                GenericField5 = MyPassword.GenericField5
                            Else
                                GenericField5 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField5").ToString, "Generic Field 5", GenField5_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField6) Then
                                GenericField6 = MyPassword.GenericField6
                            Else
                                GenericField6 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField6").ToString, "Generic Field 6", GenField6_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField7) Then
                                GenericField7 = MyPassword.GenericField7
                            Else
                                GenericField7 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField7").ToString, "Generic Field 7", GenField7_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField8) Then
                                GenericField8 = MyPassword.GenericField8
                            Else
                                GenericField8 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField8").ToString, "Generic Field 8", GenField8_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField9) Then
                                GenericField9 = MyPassword.GenericField9
                            Else
                                GenericField9 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField9").ToString, "Generic Field 9", GenField9_EncryptedArray(7))
                            End If

                            ' see if value has been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.GenericField10) Then
                                GenericField10 = MyPassword.GenericField10
                            Else
                                GenericField10 = Common.ExtractGenericFieldValue(SQLreader("PasswordID"), SQLreader("GenericField10").ToString, "Generic Field 10", GenField10_EncryptedArray(7))
                            End If

                            ' see if Notes have been passed in, just incase it is - we don't need to query it...
                            If Not IsNothing(MyPassword.Notes) Then
                                Notes = MyPassword.Notes
                            Else
                                Notes = SQLreader("Notes").ToString
                            End If

                            If Not IsNothing(MyPassword.URL) Then
                                URL = MyPassword.URL
                            Else
                                URL = SQLreader("URL").ToString
                            End If

                            ' see if parameters have been passed in for updating of Web Passwords
                            If Not IsNothing(MyPassword.WebUser_ID) Then
                                PasswordInsertSQL = MyPassword.WebUser_ID
                                UpdateBrowserExtension = True
                            Else
                                PasswordInsertSQL = SQLreader("WebUser_ID").ToString
                            End If
                            If Not IsNothing(MyPassword.WebPassword_ID) Then
                                ValueInsertSQL = MyPassword.WebPassword_ID
                                UpdateBrowserExtension = True
                            Else
                                ValueInsertSQL = SQLreader("WebPassword_ID").ToString
                            End If

                            If Not IsNothing(MyPassword.ExpiryDate) Then
                                NewExpiryDate = MyPassword.ExpiryDate
                            Else
                                NewExpiryDate = SQLreader("ExpiryDate")
                            End If

                            ' add data to be inserted
                            If UpdateBrowserExtension = True Then
                                LinkID = SQLreader("LinkID").ToString
                            End If

                            ' Queue a Password Reset
                            Common.QueueNewResetTask(SQLreader("PasswordID"), Title, UserName, Description, NewExpiryDate, URL, NewPassword, CurrentPassword, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, SQLreader("AccountTypeID").ToString, SQLreader("AccountType").ToString, Notes, SQLreader("PasswordListID"), SQLreader("PasswordList").ToString, SQLreader("TreePath").ToString, bIsADPassword, SQLreader("ADDomainNetBIOS").ToString, SQLreader("FQDN").ToString, SQLreader("ADDomainLDAP").ToString, False, SQLreader("ScriptID").ToString, SQLreader("PrivilegedAccountID").ToString, SQLreader("HostID").ToString, SQLreader("HostName").ToString, SQLreader("HostType").ToString, SQLreader("OperatingSystem").ToString, SQLreader("SQLInstanceName").ToString, SQLreader("DatabasePortNumber").ToString, SQLreader("RemoteConnectionPortNumber").ToString, SystemSettings.DelayPasswordResetTasks, sSiteID, MyReason)

                            ' build the queued reset result returned to the caller
                            Dim PasswordResetObject As New PasswordQueued
                            PasswordResetObject.PasswordID = SQLreader("PasswordID")
                            PasswordResetObject.Status = "Password Queued for Reset(s). Check auditing data, or UI for results."
                            If ExcludePassword = False Then
                                If HashType = "" Then
                                    PasswordResetObject.CurrentPassword = CurrentPassword
                                    PasswordResetObject.NewPassword = NewPassword
                                Else
                                    PasswordResetObject.CurrentPassword = Passwordstate.Crypto.ComputeHash(CurrentPassword, HashType)
                                    PasswordResetObject.NewPassword = Passwordstate.Crypto.ComputeHash(NewPassword, HashType)
                                End If
                            End If
                            PasswordValidationQueue.Add(PasswordResetObject)

                        Else

                            ' Set the details from the current record
                            int_PasswordListID = SQLreader("PasswordListID")
                            PasswordList = SQLreader("PasswordList").ToString
                            int_PasswordID = SQLreader("PasswordID")
                            Title = SQLreader("Title").ToString
                            UserName = SQLreader("UserName").ToString
                            TreePath = SQLreader("TreePath").ToString
                            LinkID = SQLreader("LinkID").ToString
                            UserName = SQLreader("UserName").ToString
                            AccountTypeID = SQLreader("AccountType").ToString

                            CurrentPassword = Common.ExtractPasswordValue("Passwords", "PasswordID", SQLreader("PasswordID"), "Password", Crypto.AES_Decrypt(Common.CheckNullByte(SQLreader("Password"))))

                            ' check to see if parameters have been passed in for updating of Web Passwords
                            If Not IsNothing(MyPassword.WebUser_ID) Then
                                PasswordInsertSQL = MyPassword.WebUser_ID
                                UpdateBrowserExtension = True
                            Else
                                PasswordInsertSQL = SQLreader("WebUser_ID").ToString
                            End If
                            If Not IsNothing(MyPassword.WebPassword_ID) Then
                                ValueInsertSQL = MyPassword.WebPassword_ID
                                UpdateBrowserExtension = True
                            Else
                                ValueInsertSQL = SQLreader("WebPassword_ID").ToString
                            End If

                            ' Get treepath formatted for printing - only used for auditing purposes
                            Dim TreePathFriendly As String = ""
                            If SQLreader("TreePath").ToString = "\" Then
                                TreePathFriendly = SQLreader("TreePath").ToString & SQLreader("PasswordList").ToString
                            Else
                                TreePathFriendly = SQLreader("TreePath").ToString & "\" & SQLreader("PasswordList").ToString
                            End If

                            ' see if LinkID has been populated - if so update the passwords with the LinkID found
                            If LinkID <> "" Then

                                ' Get the linked passwords
                                Using SQLConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                                    SQLConnection1.Open()

                                    Dim SQLcmd1 As New SqlClient.SqlCommand(PasswordUpdateSQL, SQLConnection1)
                                    PasswordUpdateSQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Password, PasswordLists.PasswordList, Passwords.PasswordListID "
                                    PasswordUpdateSQL += "FROM [Passwords] "
                                    PasswordUpdateSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                                    PasswordUpdateSQL += "WHERE (Passwords.LinkID = @LinkID)"
                                    Dim MyCommand1 As New SqlClient.SqlCommand(PasswordUpdateSQL, SQLConnection1)
                                    MyCommand1.Parameters.AddWithValue("@LinkID", LinkID)
                                    Dim SQLreader1 As SqlClient.SqlDataReader = MyCommand1.ExecuteReader

                                    If SQLreader1.HasRows Then

                                        While SQLreader1.Read()

                                            MyPassword.PasswordID = SQLreader1("PasswordID")
                                            pwd = Common.UpdatePassword(MyPassword, MyReason, ExcludePassword, HashType)

                                        End While

                                    End If

                                    ' Release resources
                                    SQLreader1.Dispose()

                                    ' skip to the bottom of this loop, as the Common.UpdatePassword() method above has updated the linked passwords
                                    GoTo CheckReadPasswordAuditing

                                End Using

                            End If

                            ' call the update method on the business layer
                            pwd = Common.UpdatePassword(MyPassword, MyReason, ExcludePassword, HashType)

                        End If

                        ' Add the audit record, if this user has legitimately got the passwords value
CheckReadPasswordAuditing:
                        If ExcludePassword = False Then

                            ' Add the Auditing Event - need to write this AFTER the above function is called (Tying auditing from Web API to the Web API in the Account field)
                            Dim AuditDetail As String = "The Password record '" & SQLreader("Title").ToString & "' from the Password List '" & SQLreader("PasswordList").ToString & "' was retrieved via the API - as a result of updating the password record."

                            ' check to see if reason is populated in header
                            If MyReason <> "" Then
                                AuditDetail += " Reason = " & MyReason & "."
                            End If

                            Common.AddAuditing("Password Retrieved", AuditDetail, int_PasswordListID, int_PasswordID, 2, "", "WebAPI", "Web API", "Account")

                        End If

                    End While

                End If

                If UpdateBrowserExtension = True Then
                    UpdateBrowserExtensionFormFields(MyPassword.PasswordID, LinkID, PasswordInsertSQL, ValueInsertSQL)
                End If

                ' Release resources
                SQLreader.Dispose()

            End Using

            Dim result As HttpResponseMessage
            If QueuePasswordReset = False Then
                result = Request.CreateResponse(Of List(Of Password))(HttpStatusCode.OK, pwd)
            Else
                result = Request.CreateResponse(Of List(Of PasswordQueued))(HttpStatusCode.OK, PasswordValidationQueue)
            End If

            Return result

        End If


    End Function

    Public Function Post(ByVal MyPassword As PasswordPost, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As HttpResponseMessage

        If CBool(SystemSettings.AnonAPIAllowed) = False Then
            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
        End If

        ' check to see if IIS is in maintenance mode first
        Common.CheckMaintenanceMode()

        ' check to see if Allowed IP Range System Settings are setup - and if so, if the current IP is allowed to access the API
        If CBool(SystemSettings.ValidIPAddress) = False Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        End If

        ' declare variables used throughout this method
        Dim CreateInsertSQL As String = ""
        Dim PasswordInsertSQL As String = ""
        Dim ValueInsertSQL As String = ""
        Dim NewPasswordID As Integer = 0
        Dim bPasswordResetEnabled As Boolean = False
        Dim ResetScriptID As String = "0"
        Dim ValidationScriptID As String = "0"
        Dim bHeartbeatEnabled As Boolean = False
        Dim PrivilegedAccountID As String = "0"
        Dim HostID As String = "0"
        Dim sDomainID As String = "0"
        Dim HeartbeatTime As DateTime
        Dim AccountTypeID As String = "0"
        Dim sAccountType As String = ""
        Dim sHostOS As String = ""
        Dim RelevantGenericFieldIDs As New List(Of GeneratePassword)
        Dim sSiteID As String = "0"

        ' if processing is a High Availability or Disaster Recovery mode, don't process the write function and display an appropriate message
        If CBool(Common.PassiveNode) = True Then

            ' Set Error Message Text and write it to screen:
            Dim ErrorMessage As String = String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate.")
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

        Else

            ' PasswordListID must be provided - or no further processing can continue
            If IsNothing(MyPassword.PasswordListID) Then

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("The PasswordListID value is missing and must be specified.")
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

            End If

            ' check to see if header API key passed - if it is, use it, otherwise try to look for body parameter in json object
            If Request.Headers.Contains("APIKey") Then

                Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

                ' check if the value passed in from the API is a valid key
                If Common.ValidateAPIKey(MyPassword.PasswordListID, APIKey) = 0 Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", MyPassword.PasswordListID)
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                End If

            Else

                ' check if the value passed in from the API is a valid key
                If Common.ValidateAPIKey(MyPassword.PasswordListID, MyPassword.APIKey) = 0 Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", MyPassword.PasswordListID)
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                End If

            End If

            ' check to see if reason is populated in header
            Dim MyReason = ""
            If Request.Headers.Contains("Reason") Then
                MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()
            End If

            ' check to see if API Key Settings allow Adding a Password
            Dim MyPasswordListAPIKeySettings As String = Common.QueryAPIKeySettings(MyPassword.PasswordListID)
            Dim MyUpdatePasswordSettingArray() As String = MyPasswordListAPIKeySettings.Split(":")
            Dim DeletePasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(0))
            Dim UpdatePasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(1))
            Dim AddPasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(2))
            Dim ReadPasswordSetting As Boolean = CBool(MyUpdatePasswordSettingArray(3))
            Dim ReadHistorySetting As Boolean = CBool(MyUpdatePasswordSettingArray(4))
            Dim ManageListSetting As Boolean = CBool(MyUpdatePasswordSettingArray(5))

            If AddPasswordSetting = False Then

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("The API Key Settings for the Password List with ID '{0}' prevents adding of new Passwords to this Password List.", MyPassword.PasswordListID)
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

            End If

            ' check if Title was passed in - mandatory column in the DB
            If IsNothing(MyPassword.Title) Then

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("The Title field is mandatory field and must have a value specified.")
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

            End If

            ' query the Password List for the SiteID
            Dim MyPasswordList As New List(Of PasswordList)
            MyPasswordList = Common.QueryPasswordList(MyPassword.PasswordListID, MyPassword.APIKey, False, False, False, "")
            sSiteID = Common.GetPasswordListSiteID(MyPassword.PasswordListID)

            ' check to see if Password Resets options are required to be processed
            If IsNothing(MyPassword.PasswordResetEnabled) Or MyPassword.PasswordResetEnabled = "False" Or MyPassword.PasswordResetEnabled = "false" Then
                bPasswordResetEnabled = False
            Else
                bPasswordResetEnabled = True
                If MyPasswordList(0).PasswordResetEnabled = "False" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Password List for this password does not have the Enabled Password Resets options set.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If
            End If

            ' determine the AccountTypeID
            If IsNothing(MyPassword.AccountTypeID) Or MyPassword.AccountTypeID = "" Then

                ' don't check if we are passing in plain-text Account Type if AccountTypeID is specified
                If IsNothing(MyPassword.AccountType) Or MyPassword.AccountType = "" Then

                    ' not checking if AccountType was not specified - or was null
                    AccountTypeID = "0"

                Else

                    ' check if AccountType specified actually exists - and get AccountTypeID at the same time
                    AccountTypeID = Common.QueryAccountTypeID(MyPassword.AccountType)

                    ' throw an error if no results were returned from the DB
                    If AccountTypeID = "0" Then

                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The AccountType of '" & MyPassword.AccountType & "' specified does not exist in the database. Please confirm it is spelt correctly.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                    End If

                End If

            Else

                AccountTypeID = MyPassword.AccountTypeID

            End If

            ' check if a few mandatory columns are populated
            If bPasswordResetEnabled = True Then

                ' further test so we can throw an error message if not supplied
                If AccountTypeID = "0" Or AccountTypeID = "" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify the AccountTypeID for the specific account type this record relates to.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                Else

                    ' check to see if the password is for AD, or a managed account
                    sAccountType = Common.QueryManagedAccountType(AccountTypeID)

                End If

                If sAccountType <> "Active Directory" Then
                    If IsNothing(MyPassword.ScriptID) Or MyPassword.ScriptID = "" Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("You must specify the ScriptID for the Password Reset Script.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If

                If MyPassword.HeartbeatEnabled = "True" And IsNothing(MyPassword.ValidationScriptID) Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify the ValidationScriptID for the Password Validation Script.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

                ' throw an error if Hostname is null
                If IsNothing(MyPassword.HostName) And IsNothing(MyPassword.ADDomainNetBIOS) And sAccountType <> "Office 365" And sAccountType <> "Azure Active Directory" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify either the Host Name, or AD Domain NetBIOS value this record relates to.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

            End If

            ' query the ADDomain and/or Host Name values if they were passed in - again we don't want to error out unless there are other column settings
            If Not IsNothing(MyPassword.HostName) Then
                HostID = Common.QueryHostID(MyPassword.HostName)

                ' throw error - as row could not be found
                If HostID = "" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Host Name was not found in the database.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                Else
                    sHostOS = Common.QueryHostOperatingSystem(HostID)
                End If

            End If

            If Not IsNothing(MyPassword.ADDomainNetBIOS) Then

                sDomainID = Common.QueryADDomainID(MyPassword.ADDomainNetBIOS)

                ' throw error - as row could not be found
                If sDomainID = "" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The ADDomainNetBIOS value was not found in the database.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

            End If

            ' check to see if Password Validation options are required to be processed
            If MyPassword.HeartbeatEnabled = "True" Or MyPassword.HeartbeatEnabled = "true" Then

                ' we need to check a few things here as we don't want to inadvertenly insert a space in a table in the DB, when we dont need to.
                If IsNothing(MyPassword.ValidationScriptID) Or MyPassword.ValidationScriptID = "" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify the ValidationScriptID for the Password Validation Script.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

                If AccountTypeID = "0" Or AccountTypeID = "" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify the AccountTypeID for the specific account type this record relates to.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

                If IsNothing(MyPassword.HostName) And IsNothing(MyPassword.ADDomainNetBIOS) And sAccountType <> "Office 365" And sAccountType <> "Azure Active Directory" Then

                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("You must specify either the Host Name, or AD Domain NetBIOS value this record relates to.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                End If

                If Not IsNothing(MyPassword.HostName) Then
                    If HostID = "" Then
                        HostID = Common.QueryHostID(MyPassword.HostName)

                        ' throw error - as row could not be found
                        If HostID = "" Then
                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("The Host Name was not found in the database.")
                            Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                        End If

                    End If
                End If

                If Not IsNothing(MyPassword.ADDomainNetBIOS) Then
                    If sDomainID = "" Then

                        sDomainID = Common.QueryADDomainID(MyPassword.ADDomainNetBIOS)

                        ' throw error - as row could not be found
                        If sDomainID = "" Then

                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("The ADDomainNetBIOS value was not found in the database.")
                            Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)

                        End If

                    End If
                End If

            End If

            If IsNothing(MyPassword.HeartbeatEnabled) Or MyPassword.HeartbeatEnabled = "False" Or MyPassword.HeartbeatEnabled = "false" Then
                bHeartbeatEnabled = False
            Else
                bHeartbeatEnabled = True
            End If

            If Not IsNothing(MyPassword.ScriptID) Then
                Common.CheckResetScriptExists(MyPassword.ScriptID)
                ResetScriptID = MyPassword.ScriptID
            Else
                ResetScriptID = "0"
            End If

            If Not IsNothing(MyPassword.ValidationScriptID) Then
                Common.CheckValidationScriptExists(MyPassword.ValidationScriptID)
                ValidationScriptID = MyPassword.ValidationScriptID
            Else
                ValidationScriptID = "0"
            End If

            If Not IsNothing(MyPassword.PrivilegedAccountID) Then
                Common.CheckPrivilegedAccountExists(MyPassword.PrivilegedAccountID)
                PrivilegedAccountID = MyPassword.PrivilegedAccountID
            Else
                PrivilegedAccountID = "0"
            End If

            ' default the HostID and ADDomainID if they were not found
            If HostID = "" Then
                HostID = "0"
            End If

            If sDomainID = "" Then
                sDomainID = "0"
            End If

            ' Create SQL INSERT Statement
            CreateInsertSQL = "SET NOCOUNT ON "
            CreateInsertSQL += "INSERT INTO [Passwords] "

            ' add in mandatory fields
            PasswordInsertSQL += "(Title, "
            ValueInsertSQL += "VALUES (@Title, "

            ' query the column setting for the Password List
            Dim PasswordListColumnSetting As New List(Of PasswordListColumnSettings)
            PasswordListColumnSetting = Common.QueryPasswordListColumnSettings(MyPassword.PasswordListID)

            Dim SQLConnection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' first of all test is the fields are mandatory, and if required for data integrity, add them in now - otherwise skip
            If Not IsNothing(MyPassword.UserName) Then
                PasswordInsertSQL += "UserName, "
                ValueInsertSQL += "@UserName, "
            Else
                If PasswordListColumnSetting(0).UserName_Required = True Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The UserName field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                End If
            End If

            If Not IsNothing(MyPassword.Description) Then
                PasswordInsertSQL += "Description, "
                ValueInsertSQL += "@Description, "
            Else
                If PasswordListColumnSetting(0).Description_Required = True Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Description field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                End If
            End If

            If PasswordListColumnSetting(0).GenericField1_Required = True Then
                If PasswordListColumnSetting(0).GenericField1_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField1) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField1 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField1) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField1 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField2_Required = True Then
                If PasswordListColumnSetting(0).GenericField2_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField2) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField2 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField2) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField2 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField3_Required = True Then
                If PasswordListColumnSetting(0).GenericField3_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField3) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField3 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField3) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField3 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField4_Required = True Then
                If PasswordListColumnSetting(0).GenericField4_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField4) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField4 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField4) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField4 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField5_Required = True Then
                If PasswordListColumnSetting(0).GenericField5_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField5) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField5 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField5) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField5 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField6_Required = True Then
                If PasswordListColumnSetting(0).GenericField6_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField6) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField6 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField6) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField6 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField7_Required = True Then
                If PasswordListColumnSetting(0).GenericField7_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField7) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField7 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField7) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField7 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField8_Required = True Then
                If PasswordListColumnSetting(0).GenericField8_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField8) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField8 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField8) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField8 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField9_Required = True Then
                If PasswordListColumnSetting(0).GenericField9_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField9) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField9 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField9) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField9 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField10_Required = True Then
                If PasswordListColumnSetting(0).GenericField10_EncryptedField = "True" Then
                    If IsNothing(MyPassword.GenericField10) And MyPassword.GenerateGenFieldPassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField10 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                Else
                    If IsNothing(MyPassword.GenericField10) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The GenericField10 field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            ' add in mandatory fields
            PasswordInsertSQL += "AccountTypeID, "
            ValueInsertSQL += "@AccountTypeID, "
            If IsNothing(MyPassword.AccountTypeID) Then
                If PasswordListColumnSetting(0).AccountType_Required = True Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The AccountTypeID field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                End If
            End If

            If Not IsNothing(MyPassword.Notes) Then
                PasswordInsertSQL += "Notes, "
                ValueInsertSQL += "@Notes, "
            Else
                If PasswordListColumnSetting(0).Notes_Required = True Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Notes field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                End If
            End If

            If Not IsNothing(MyPassword.URL) Then
                PasswordInsertSQL += "URL, "
                ValueInsertSQL += "@URL, "
            Else
                If PasswordListColumnSetting(0).URL_Required = True Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The URL field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                End If
            End If

            If Not IsNothing(MyPassword.WebUser_ID) Then
                PasswordInsertSQL += "WebUser_ID, "
                ValueInsertSQL += "@WebUser_ID, "
            End If
            If Not IsNothing(MyPassword.WebPassword_ID) Then
                PasswordInsertSQL += "WebPassword_ID, "
                ValueInsertSQL += "@WebPassword_ID, "
            End If

            If PasswordListColumnSetting(0).Password_Required = True Then
                If IsNothing(MyPassword.Password) Then
                    If MyPassword.GeneratePassword = False Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The Password field is mandatory field and must have a value specified.")
                        Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                    End If
                End If
            End If

            If Not IsNothing(MyPassword.ExpiryDate) Then
                PasswordInsertSQL += "ExpiryDate, "
                ValueInsertSQL += "@ExpiryDate, "
            Else
                If PasswordListColumnSetting(0).ExpiryDate_Required = True And MyPasswordList(0).SetExpiryDate = 0 Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The ExpiryDate field is mandatory field and must have a value specified.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, ErrorMessage, True)
                ElseIf MyPasswordList(0).SetExpiryDate <> 0 Then
                    PasswordInsertSQL += "ExpiryDate, "
                    ValueInsertSQL += "@ExpiryDate, "
                End If
            End If

            PasswordInsertSQL += "EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, ScriptID, PrivilegedAccountID, HeartbeatEnabled, HeartbeatSchedule, ValidationScriptID, HostID, ADDomainID, NextAgentSchedule, ValidatewithPrivAccount, "
            ValueInsertSQL += "@EnablePasswordResetSchedule, @PasswordResetSchedule, @AddDaysToExpiryDate, @PasswordResetEnabled, @ScriptID, @PrivilegedAccountID, @HeartbeatEnabled, @HeartbeatSchedule, @ValidationScriptID, @HostID, @ADDomainID, @NextAgentSchedule, @ValidatewithPrivAccount, "

            PasswordInsertSQL += "AllowExport, "
            ValueInsertSQL += "@AllowExport, "

            PasswordInsertSQL += "PasswordListID) "
            ValueInsertSQL += "@PasswordListID) "

            CreateInsertSQL += PasswordInsertSQL & ValueInsertSQL
            CreateInsertSQL += "SELECT @@IDENTITY "
            CreateInsertSQL += "SET NOCOUNT OFF"

            ' run the SQL INSERT statement
            Dim MyCommand As New SqlClient.SqlCommand(CreateInsertSQL, SQLConnection)

            If Not IsNothing(MyPassword.Title) Then : MyCommand.Parameters.AddWithValue("@Title", MyPassword.Title) : End If
            If Not IsNothing(MyPassword.UserName) Then : MyCommand.Parameters.AddWithValue("@UserName", MyPassword.UserName) : End If
            If Not IsNothing(MyPassword.Description) Then : MyCommand.Parameters.AddWithValue("@Description", MyPassword.Description) : End If
            MyCommand.Parameters.AddWithValue("@AccountTypeID", AccountTypeID)
            If Not IsNothing(MyPassword.Notes) Then : MyCommand.Parameters.AddWithValue("@Notes", MyPassword.Notes) : End If
            If Not IsNothing(MyPassword.URL) Then : MyCommand.Parameters.AddWithValue("@URL", MyPassword.URL) : End If
            If Not IsNothing(MyPassword.WebUser_ID) Then : MyCommand.Parameters.AddWithValue("@WebUser_ID", MyPassword.WebUser_ID) : End If
            If Not IsNothing(MyPassword.WebPassword_ID) Then : MyCommand.Parameters.AddWithValue("@WebPassword_ID", MyPassword.WebPassword_ID) : End If

            ' check to see if password was populated and generate Password if not - used later on in this method
            Dim MeetsPasswordStrengthPolicy As Boolean
            Dim IsNotBadPassword As Boolean
            If Not IsNothing(MyPassword.Password) Then

                MeetsPasswordStrengthPolicy = True

                ' if the below options are not specified, then for improved performance, don't waste time with this processing
                IsNotBadPassword = True
                If MyPasswordList(0).PreventBadPasswordUse = True Then
                    If SystemSettings.BadPasswordStrengthIndicator <> 5 Then
                        IsNotBadPassword = PasswordstateAPI.Common.QueryBadPassword(MyPassword.Password)
                    End If
                End If

                Dim PasswordStrengthPolicy As New List(Of PasswordStrengthPolicy)

                ' only need to get this information if it is actually being used in the Password List Properties
                PasswordStrengthPolicy = Common.QueryPasswordStrengthPolicy(MyPasswordList(0).PasswordStrengthPolicyID)
                If PasswordStrengthPolicy(0).ComplianceMandatory = True Then
                    If Common.GetPasswordStrength(MyPassword.Password, PasswordStrengthPolicy(0).CalculationWeightings, PasswordStrengthPolicy(0).PreferredPasswordLength, PasswordStrengthPolicy(0).MinimumLowerCaseCharacters, PasswordStrengthPolicy(0).MinimumNumericCharacters, PasswordStrengthPolicy(0).MinimumSymbolCharacters, PasswordStrengthPolicy(0).MinimumUpperCaseCharacters, PasswordStrengthPolicy(0).RequiresUpperAndLowerCase) < PasswordStrengthPolicy(0).PasswordStrengthCompliance Then
                        MeetsPasswordStrengthPolicy = False
                    Else
                        MeetsPasswordStrengthPolicy = True
                    End If
                End If

                If IsNotBadPassword = False Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Password '" & MyPassword.Password & "' is deemed to be a 'Bad Password' and cannot be added.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
                End If

                If MeetsPasswordStrengthPolicy = False Then
                    ' Set Error Message Text and write it to screen:
                    Dim ErrorMessage As String = String.Format("The Password '" & MyPassword.Password & "' does not meet the minimum Password Strength Policy settings and cannot be added.")
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)
                End If

            ElseIf MyPassword.GeneratePassword = True Then

                RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)

            End If

            ' only add if not NOTHING - adding to the table in the database.
            If Not IsNothing(MyPassword.ExpiryDate) Then
                MyCommand.Parameters.AddWithValue("@ExpiryDate", CDate(MyPassword.ExpiryDate))
            ElseIf MyPasswordList(0).SetExpiryDate <> 0 Then
                MyCommand.Parameters.AddWithValue("@ExpiryDate", Common.GetCurrentDateTime.Date.AddDays(MyPasswordList(0).SetExpiryDate))
            End If


            ' determine if scheduled password reset options were set
            If Not IsNothing(MyPassword.EnablePasswordResetSchedule) Then
                MyCommand.Parameters.AddWithValue("@EnablePasswordResetSchedule", MyPassword.EnablePasswordResetSchedule)
            Else
                MyCommand.Parameters.AddWithValue("@EnablePasswordResetSchedule", MyPasswordList(0).EnablePasswordResetSchedule)
            End If

            ' determine if scheduled password reset options were set
            If Not IsNothing(MyPassword.PasswordResetSchedule) Then

                ' Setup date time items
                Dim sHours As String = ""
                Dim sMinutes As String = ""

                Dim PasswordResetSchedule() As String = MyPassword.PasswordResetSchedule.Split(":")
                sHours = PasswordResetSchedule(0).ToString.PadLeft(2, "0")
                sMinutes = PasswordResetSchedule(1).ToString.PadLeft(2, "0")

                MyCommand.Parameters.AddWithValue("@PasswordResetSchedule", sHours & ":" & sMinutes)

            Else

                ' no need to process, just add the current values to the database from the Password List scheduling options
                MyCommand.Parameters.AddWithValue("@PasswordResetSchedule", MyPasswordList(0).PasswordResetSchedule)

            End If

            ' determine if AddDaysToExpiryDate was set
            If Not IsNothing(MyPassword.AddDaysToExpiryDate) Then

                MyCommand.Parameters.AddWithValue("@AddDaysToExpiryDate", MyPassword.AddDaysToExpiryDate)

            Else

                ' no need to process, just add the current values to the database from the Password List scheduling options
                MyCommand.Parameters.AddWithValue("@AddDaysToExpiryDate", MyPasswordList(0).AddDaysToExpiryDate)

            End If

            ' now add in mandatory fields
            MyCommand.Parameters.AddWithValue("@PasswordResetEnabled", bPasswordResetEnabled)
            MyCommand.Parameters.AddWithValue("@ScriptID", ResetScriptID)
            MyCommand.Parameters.AddWithValue("@PrivilegedAccountID", PrivilegedAccountID)
            MyCommand.Parameters.AddWithValue("@HeartbeatEnabled", bHeartbeatEnabled)

            ' Calculate the time which Passwordstate can validate the password for this set of credentials
            HeartbeatTime = System.DateTime.MinValue
            Dim CurrentTime As Date = Common.GetCurrentDateTime()

            ' determine if custom password heartbeat schedule was set
            If Not IsNothing(MyPassword.HeartbeatSchedule) Then

                ' Setup date time items
                Dim sHours As String = ""
                Dim sMinutes As String = ""

                ' load custom times into the variables
                Dim strheartbeat() As String = MyPassword.HeartbeatSchedule.Split(":")
                sHours = strheartbeat(0).ToString.PadLeft(2, "0")
                sMinutes = strheartbeat(1).ToString.PadLeft(2, "0")

                ' get new time for heartbeat
                HeartbeatTime = CurrentTime.Date.AddHours(sHours)
                HeartbeatTime = HeartbeatTime.AddMinutes(sMinutes)

                ' check if we need to add additional day - or we have not run in the last 24 hours - in which case the majority of the time values would be in the past
                If HeartbeatTime < Common.GetCurrentDateTime() Then
                    HeartbeatTime = HeartbeatTime.AddHours(24)
                End If

                ' add to sql command
                MyCommand.Parameters.AddWithValue("@HeartbeatSchedule", sHours & ":" & sMinutes)

            Else

                ' set random heartbeat time
                ' load custom times into the variables
                Dim sHours As String = ""
                Dim sMinutes As String = ""
                Dim strheartbeat() As String = Common.GenerateRandomHeartbeatTime(sHostOS).Split(":")
                sHours = strheartbeat(0).ToString.PadLeft(2, "0")
                sMinutes = strheartbeat(1).ToString.PadLeft(2, "0")

                ' get new time for heartbeat
                HeartbeatTime = CurrentTime.Date.AddHours(sHours)
                HeartbeatTime = HeartbeatTime.AddMinutes(sMinutes)

                ' check if we need to add additional day - or we have not run in the last 24 hours - in which case the majority of the time values would be in the past
                If HeartbeatTime < Common.GetCurrentDateTime() Then
                    HeartbeatTime = HeartbeatTime.AddHours(24)
                End If

                ' add to sql command
                MyCommand.Parameters.AddWithValue("@HeartbeatSchedule", sHours & ":" & sMinutes)

            End If

            MyCommand.Parameters.AddWithValue("@ValidationScriptID", ValidationScriptID)
            MyCommand.Parameters.AddWithValue("@HostID", HostID)
            MyCommand.Parameters.AddWithValue("@ADDomainID", sDomainID)

            ' there's a new schedule item for Agent Management - Priority Dates
            If sSiteID <> "0" Then
                MyCommand.Parameters.AddWithValue("@NextAgentSchedule", HeartbeatTime)
            Else
                MyCommand.Parameters.AddWithValue("@NextAgentSchedule", DBNull.Value)
            End If

            MyCommand.Parameters.AddWithValue("@ValidatewithPrivAccount", MyPassword.ValidatewithPrivAccount)

            ' check if value was passed in for allowing export of this record
            If Not IsNothing(MyPassword.AllowExport) Then
                MyCommand.Parameters.AddWithValue("@AllowExport", MyPassword.AllowExport)
            Else
                MyCommand.Parameters.AddWithValue("@AllowExport", True)
            End If

            ' add the PasswordListID
            MyCommand.Parameters.AddWithValue("@PasswordListID", MyPassword.PasswordListID)

            ' open connection - add record in Passwords DB - then get the newly created ID
            Using SQLConnection

                SQLConnection.Open()
                NewPasswordID = CLng(MyCommand.ExecuteScalar()) ' put into long int as could get big.

            End Using

            ' Create SQL UPDATE Statement for the password and generic fields
            Dim SQLConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            If Not IsNothing(MyPassword.Password) Or MyPassword.GeneratePassword = True Then
                CreateInsertSQL = "UPDATE [Passwords] SET Password = @Password, GUID = @GUID"
            Else
                CreateInsertSQL = "UPDATE [Passwords] SET Deleted = 0, GUID = @GUID"
            End If

            ' for generic fields - custom password is generated if the specific option is set on this record
            ' or, if this field was empty, we'll try to generated a password - if the above option was not selected.

            If PasswordListColumnSetting(0).GenericField1_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField1 = @GenericField1"
                Else
                    If Not IsNothing(MyPassword.GenericField1) Then
                        CreateInsertSQL += " ,GenericField1 = @GenericField1"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField1) Then
                    CreateInsertSQL += " ,GenericField1 = @GenericField1"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField2_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField2 = @GenericField2"
                Else
                    If Not IsNothing(MyPassword.GenericField2) Then
                        CreateInsertSQL += " ,GenericField2 = @GenericField2"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField2) Then
                    CreateInsertSQL += " ,GenericField2 = @GenericField2"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField3_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField3 = @GenericField3"
                Else
                    If Not IsNothing(MyPassword.GenericField3) Then
                        CreateInsertSQL += " ,GenericField3 = @GenericField3"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField3) Then
                    CreateInsertSQL += " ,GenericField3 = @GenericField3"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField4_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField4 = @GenericField4"
                Else
                    If Not IsNothing(MyPassword.GenericField4) Then
                        CreateInsertSQL += " ,GenericField4 = @GenericField4"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField4) Then
                    CreateInsertSQL += " ,GenericField4 = @GenericField4"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField5_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField5 = @GenericField5"
                Else
                    If Not IsNothing(MyPassword.GenericField5) Then
                        CreateInsertSQL += " ,GenericField5 = @GenericField5"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField5) Then
                    CreateInsertSQL += " ,GenericField5 = @GenericField5"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField6_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField6 = @GenericField6"
                Else
                    If Not IsNothing(MyPassword.GenericField6) Then
                        CreateInsertSQL += " ,GenericField6 = @GenericField6"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField6) Then
                    CreateInsertSQL += " ,GenericField6 = @GenericField6"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField7_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField7 = @GenericField7"
                Else
                    If Not IsNothing(MyPassword.GenericField7) Then
                        CreateInsertSQL += " ,GenericField7 = @GenericField7"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField7) Then
                    CreateInsertSQL += " ,GenericField7 = @GenericField7"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField8_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField8 = @GenericField8"
                Else
                    If Not IsNothing(MyPassword.GenericField8) Then
                        CreateInsertSQL += " ,GenericField8 = @GenericField8"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField8) Then
                    CreateInsertSQL += " ,GenericField8 = @GenericField8"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField9_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField9 = @GenericField9"
                Else
                    If Not IsNothing(MyPassword.GenericField9) Then
                        CreateInsertSQL += " ,GenericField9 = @GenericField9"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField9) Then
                    CreateInsertSQL += " ,GenericField9 = @GenericField9"
                End If
            End If

            If PasswordListColumnSetting(0).GenericField10_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    CreateInsertSQL += " ,GenericField10 = @GenericField10"
                Else
                    If Not IsNothing(MyPassword.GenericField10) Then
                        CreateInsertSQL += " ,GenericField10 = @GenericField10"
                    End If
                End If
            Else
                If Not IsNothing(MyPassword.GenericField10) Then
                    CreateInsertSQL += " ,GenericField10 = @GenericField10"
                End If
            End If

            CreateInsertSQL += " WHERE (PasswordID = @PasswordID) AND (PasswordListID = @PasswordListID)"

            ' run the SQL UPDATE statement
            Dim MyCommand1 As New SqlClient.SqlCommand(CreateInsertSQL, SQLConnection1)
            If Not IsNothing(MyPassword.Password) Then
                MyCommand1.Parameters.AddWithValue("@Password", Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.Password))
            ElseIf IsNothing(MyPassword.Password) And MyPassword.GeneratePassword = True Then
                MyCommand1.Parameters.AddWithValue("@Password", Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password))
            End If
            MyCommand1.Parameters.AddWithValue("@GUID", Crypto.GenerateHMACHash(NewPasswordID & MyPassword.PasswordListID))
            If PasswordListColumnSetting(0).GenericField1_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField1_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField1_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField1) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField1)
                        MyCommand1.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField1) Then
                    If PasswordListColumnSetting(0).GenericField1_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField1)
                        MyCommand1.Parameters.AddWithValue("@GenericField1", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField1", MyPassword.GenericField1)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField2_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField2_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField2_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField2) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField2)
                        MyCommand1.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField2) Then
                    If PasswordListColumnSetting(0).GenericField2_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField2)
                        MyCommand1.Parameters.AddWithValue("@GenericField2", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField2", MyPassword.GenericField2)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField3_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField3_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField3_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField3) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField3)
                        MyCommand1.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField3) Then
                    If PasswordListColumnSetting(0).GenericField3_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField3)
                        MyCommand1.Parameters.AddWithValue("@GenericField3", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField3", MyPassword.GenericField3)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField4_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField4_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField4_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField4) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField4)
                        MyCommand1.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField4) Then
                    If PasswordListColumnSetting(0).GenericField4_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField4)
                        MyCommand1.Parameters.AddWithValue("@GenericField4", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField4", MyPassword.GenericField4)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField5_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField5_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField5_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField5) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField5)
                        MyCommand1.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField5) Then
                    If PasswordListColumnSetting(0).GenericField5_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField5)
                        MyCommand1.Parameters.AddWithValue("@GenericField5", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField5", MyPassword.GenericField5)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField6_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField6_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField6_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField6) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField6)
                        MyCommand1.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField6) Then
                    If PasswordListColumnSetting(0).GenericField6_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField6)
                        MyCommand1.Parameters.AddWithValue("@GenericField6", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField6", MyPassword.GenericField6)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField7_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField7_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField7_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField7) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField7)
                        MyCommand1.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField7) Then
                    If PasswordListColumnSetting(0).GenericField7_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField7)
                        MyCommand1.Parameters.AddWithValue("@GenericField7", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField7", MyPassword.GenericField7)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField8_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField8_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField8_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField8) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField8)
                        MyCommand1.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField8) Then
                    If PasswordListColumnSetting(0).GenericField8_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField8)
                        MyCommand1.Parameters.AddWithValue("@GenericField8", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField8", MyPassword.GenericField8)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField9_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField9_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField9_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField9) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField9)
                        MyCommand1.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField9) Then
                    If PasswordListColumnSetting(0).GenericField9_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField9)
                        MyCommand1.Parameters.AddWithValue("@GenericField9", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField9", MyPassword.GenericField9)
                    End If
                End If
            End If

            If PasswordListColumnSetting(0).GenericField10_FieldType = "3" Then
                If MyPassword.GenerateGenFieldPassword = True Then
                    If PasswordListColumnSetting(0).GenericField10_PasswordGeneratorID = "" Then
                        RelevantGenericFieldIDs = Common.GetRandomPassword(MyPasswordList(0).PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    Else
                        RelevantGenericFieldIDs = Common.GetRandomPassword(PasswordListColumnSetting(0).GenericField10_PasswordGeneratorID, 1, MyPassword.PasswordListID)
                    End If
                    Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & RelevantGenericFieldIDs(0).Password)
                    MyCommand1.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyGenValue))
                Else
                    ' not a random password, but normal plain text values
                    If Not IsNothing(MyPassword.GenericField10) Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField10)
                        MyCommand1.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyGenValue))
                    End If
                End If
            Else
                ' process for any other value
                If Not IsNothing(MyPassword.GenericField10) Then
                    If PasswordListColumnSetting(0).GenericField10_EncryptedField = True Then
                        Dim MyGenValue As Byte() = Crypto.AES_Encrypt(NewPasswordID & "¿" & MyPassword.GenericField10)
                        MyCommand1.Parameters.AddWithValue("@GenericField10", Crypto.ToHexString(MyGenValue))
                    Else
                        MyCommand1.Parameters.AddWithValue("@GenericField10", MyPassword.GenericField10)
                    End If
                End If
            End If

            MyCommand1.Parameters.AddWithValue("@PasswordID", NewPasswordID)
            MyCommand1.Parameters.AddWithValue("@PasswordListID", MyPassword.PasswordListID)

            Using SQLConnection1

                SQLConnection1.Open()
                MyCommand1.ExecuteNonQuery()

            End Using

            ' query the newly added password
            Dim NewPassword As New List(Of Password)
            NewPassword = Common.QueryPassword(NewPasswordID, MyPassword.APIKey, False, False, False, "", ExcludePassword, HashType)

            ' write out to the event submission log file
            Common.NotifySubscribers("Password Added", MyPassword.PasswordListID, MyPasswordList(0).PasswordList, NewPassword(0).PasswordID, NewPassword(0).Title, "Passwordstate", "Web API")

            ' add the password history record
            Common.AddPasswordHistory(MyPassword.PasswordListID, NewPassword(0).Title, NewPassword(0).UserName, NewPassword(0).Description, NewPassword(0).GenericField1, NewPassword(0).GenericField2, NewPassword(0).GenericField3, NewPassword(0).GenericField4, NewPassword(0).GenericField5, NewPassword(0).GenericField6, NewPassword(0).GenericField7, NewPassword(0).GenericField8, NewPassword(0).GenericField9, NewPassword(0).GenericField10, NewPassword(0).AccountTypeID, NewPassword(0).Notes, NewPassword(0).URL, NewPassword(0).PasswordID & "¿" & NewPassword(0).Password, NewPassword(0).ExpiryDate, MyPasswordList(0).PasswordList, NewPassword(0).PasswordID, "WebAPI", "Passwordstate", "Web API")

            ' write out Auditing
            Dim AuditDescriptionFriendly As String = ""
            Dim AuditingTitle As String = NewPassword(0).Title
            Dim AuditingDescription As String = NewPassword(0).Description
            Dim AuditingUserName As String = NewPassword(0).UserName
            Dim AuditingLoginURL As String = ""

            AuditDescriptionFriendly = "The Web API (WebAPI) added the new Password '" & AuditingTitle & "' (" & MyPasswordList(0).PasswordList & "). "
            AuditingLoginURL = "(Title = " & AuditingTitle

            If AuditingUserName <> "" Then
                AuditingLoginURL = AuditingLoginURL & ", UserName = " & AuditingUserName
            End If
            If AuditingDescription <> "" Then
                AuditingLoginURL = AuditingLoginURL & ", Description = " & AuditingDescription
            End If

            AuditDescriptionFriendly += AuditingLoginURL & ")."

            ' check to see if reason is populated in header
            If MyReason <> "" Then
                AuditDescriptionFriendly += " Reason = " & MyReason & "."
            End If

            Common.AddAuditing("Password Added", AuditDescriptionFriendly, MyPassword.PasswordListID, NewPasswordID, 2, "", "WebAPI", "Web API", "Account")

            ' if we are excluding the password at the site level, don't send an HTTP response back with the encrypted password value.
            If ExcludePassword = True Then
                NewPassword(0).Password = ""
            End If

            ' return a response to the client
            Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.Created, CType(NewPassword(0), Password))
            response.Headers.Location = New Uri(Request.RequestUri, "/api/passwords/" & NewPasswordID.ToString & "?apikey=" & MyPassword.APIKey)
            Return response

        End If

    End Function

    Public Function PreparePasswordDelete(ByVal id As Integer, ByVal APIKey As String, ByVal MoveToRecycleBin As Boolean, ByVal MyReason As String) As HttpResponseMessage

        Dim SQLQuery As String = ""
        Dim sAllowedIPRange As String = ""
        Dim IsValidAddress As Boolean = True

        ' get the appropriate API key for the Password Record
        Using SQLConnection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            SQLConnection.Open()

            ' make sure this password record exists and return the PasswordListID for this PasswordID
            SQLQuery = "SELECT Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.LinkID, PasswordLists.PasswordListID, PasswordLists.APIReasonRequired, PasswordLists.PasswordList, PasswordLists.APIAllowedIPRanges "
            SQLQuery += "FROM [Passwords] "
            SQLQuery += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQLQuery += "WHERE (Passwords.PasswordID = @PasswordID)"
            Dim MyCommand As New SqlClient.SqlCommand(SQLQuery, SQLConnection)
            MyCommand.Parameters.AddWithValue("@PasswordID", id)
            Dim SQLreader As SqlClient.SqlDataReader = MyCommand.ExecuteReader

            If SQLreader.HasRows Then

                While SQLreader.Read

                    ' check if Passwordstate API access is allowed on this specific Password List via the Allowed IP Ranges feature
                    sAllowedIPRange = PasswordstateAPI.Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(SQLreader("APIAllowedIPRanges")))

                    If sAllowedIPRange <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(sAllowedIPRange) = True Then
                            IsValidAddress = True
                        Else
                            IsValidAddress = False
                        End If
                    Else
                        IsValidAddress = True
                    End If

                    If IsValidAddress = False Then

                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature).")
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

                    End If

                    If IsNothing(APIKey) Then
                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", id)
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                    Else
                        If Common.ValidateAPIKey(SQLreader("PasswordListID").ToString, APIKey) = 0 Then

                            ' Set Error Message Text and write it to screen:
                            Dim ErrorMessage As String = String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", id)
                            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                        End If
                    End If

                    ' check to see if API Key Settings allow Deleting a Password
                    If CBool(Common.QueryAPIKeySettings(SQLreader("PasswordListID")).Split(":")(0)) = False Then

                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("The API Key Settings for the Password List with ID '{0}' prevents Deleting of Passwords for this Password List.", SQLreader("PasswordListID").ToString)
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, ErrorMessage, True)

                    End If

                    ' check if APIReason is mandatory for this Password List
                    If SQLreader("APIReasonRequired").ToString = "True" And MyReason = "" Then

                        ' Set Error Message Text and write it to screen:
                        Dim ErrorMessage As String = String.Format("PasswordListID '{0}' is configured so the Reason Header Attribute is mandatory, but it has not been specified.", SQLreader("PasswordListID").ToString)
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, ErrorMessage, True)

                    End If

                    ' now check if the global settings are in place to sync linked passwords with deleted status as well
                    If SystemSettings.SyncLinkedPasswordDeleteStatus = True And SQLreader("LinkID").ToString <> "" Then

                        ' Get the linked passwords
                        Using SQLConnection1 As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                            SQLConnection1.Open()

                            SQLQuery = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.LinkID, PasswordLists.PasswordListID, PasswordLists.PasswordList "
                            SQLQuery += "FROM [Passwords] "
                            SQLQuery += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                            SQLQuery += "WHERE (Passwords.LinkID = @LinkID)"
                            Dim MyCommand1 As New SqlClient.SqlCommand(SQLQuery, SQLConnection1)
                            MyCommand1.Parameters.AddWithValue("@LinkID", SQLreader("LinkID").ToString)
                            Dim SQLreader1 As SqlClient.SqlDataReader = MyCommand1.ExecuteReader

                            If SQLreader1.HasRows Then

                                While SQLreader1.Read

                                    If MoveToRecycleBin = True Then
                                        MovePasswordToRecycleBin(SQLreader1("PasswordID").ToString, SQLreader1("Title").ToString, SQLreader1("PasswordList").ToString, SQLreader1("PasswordListID").ToString, SQLreader1("UserName").ToString, SQLreader1("Description").ToString, MyReason)
                                    Else
                                        DeletePassword(SQLreader1("PasswordID").ToString, SQLreader1("Title").ToString, SQLreader1("PasswordList").ToString, SQLreader1("PasswordListID").ToString, SQLreader1("LinkID").ToString, SQLreader1("UserName").ToString, SQLreader1("Description").ToString, MyReason)
                                    End If

                                End While

                            End If

                            ' release resources
                            SQLreader1.Dispose()

                        End Using

                    Else

                        ' Password Deleted or moved to Recycle Bin
                        If MoveToRecycleBin = True Then
                            MovePasswordToRecycleBin(id, SQLreader("Title").ToString, SQLreader("PasswordList").ToString, SQLreader("PasswordListID").ToString, SQLreader("UserName").ToString, SQLreader("Description").ToString, MyReason)
                        Else
                            DeletePassword(id, SQLreader("Title").ToString, SQLreader("PasswordList").ToString, SQLreader("PasswordListID").ToString, SQLreader("LinkID").ToString, SQLreader("UserName").ToString, SQLreader("Description").ToString, MyReason)
                        End If

                    End If

                End While

            Else

                ' Set Error Message Text and write it to screen:
                Dim ErrorMessage As String = String.Format("PasswordID '{0}' either not found in database, or could possibly be stored in Recycle Bin.", id)
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, ErrorMessage, True)

            End If

            ' Release resources
            SQLreader.Dispose()

        End Using

        ' if everything has succeeded up to this point, then record has cleared API Key validation
        Return New HttpResponseMessage(HttpStatusCode.NoContent)

    End Function

    Public Sub MovePasswordToRecycleBin(ByVal PasswordID As String, ByVal Title As String, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal UserName As String, ByVal Description As String, ByVal MyReason As String)

        ' write out to the event submission log file
        Common.NotifySubscribers("Password Deleted", PasswordListID, PasswordList, PasswordID, Title, "Passwordstate", "Web API")

        Dim SQLConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim SQLQuery2 As String = ""

        ' Remove Approval Record for Password - if it exists - in new Access Requests table
        SQLQuery2 = "DELETE FROM [AccessRequestApprovers] WHERE AccessRequestID = (SELECT AccessRequestID FROM [AccessRequests] WHERE PasswordID = ?)"
        Dim MyCommand2 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand2.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand2.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Approval Record for Password - if it exists - in new Access Requests table
        SQLQuery2 = "DELETE FROM [AccessRequests] WHERE PasswordID = ?"
        Dim MyCommand3 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand3.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand3.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Favorite Record for Password if it exists - in new Favorite Passwords table
        SQLQuery2 = "DELETE FROM [FavoritePasswords] WHERE PasswordID = ?"
        Dim MyCommand4 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand4.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand4.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Documents
        SQLQuery2 = "DELETE FROM [PasswordDocuments] WHERE PasswordID = ?"
        Dim MyCommand5 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand5.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand5.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove History
        SQLQuery2 = "DELETE FROM [PasswordHistory] WHERE PasswordID = ?"
        Dim MyCommand6 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand6.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand6.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Password from PasswordACLs
        SQLQuery2 = "DELETE FROM [PasswordsACL] WHERE PasswordID = ?"
        Dim MyCommand7 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand7.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand7.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset PrivilegedAccounts table for this PasswordID
        SQLQuery2 = "UPDATE [PrivilegedAccounts] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand8 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand8.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand8.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset BackupSettings table for this PasswordID
        SQLQuery2 = "UPDATE [BackupSettings] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand18 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand18.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand18.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset PR_PrivilegedAccounts table for this PasswordID
        SQLQuery2 = "UPDATE [PR_PrivilegedAccounts] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand9 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand9.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand9.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Queued Emails for this password if required
        SQLQuery2 = "DELETE FROM [QueuedEmail] WHERE PasswordID = ?"
        Dim MyCommand10 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand10.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand10.ExecuteNonQuery()
        SQLConnection.Close()

        SQLQuery2 = "DELETE FROM [ResetTasks] WHERE PasswordID = ?"
        Dim MyCommand12 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand12.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand12.ExecuteNonQuery()
        SQLConnection.Close()

        SQLQuery2 = "DELETE FROM [ResetTasksQueue] WHERE PasswordID = ?"
        Dim MyCommand13 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand13.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand13.ExecuteNonQuery()
        SQLConnection.Close()

        ' Mark the Password record as deleted in the Passwords Database
        SQLQuery2 = "UPDATE [Passwords] SET Deleted = 1, PasswordResetEnabled = 0, HeartbeatEnabled = 0 WHERE PasswordID = ?"
        Dim MyCommand14 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand14.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand14.ExecuteNonQuery()
        SQLConnection.Close()
        MyCommand14.Dispose()
        SQLConnection.Dispose()

        ' write out Auditing
        Dim AuditDescriptionFriendly As String = ""
        Dim AuditingTitle As String = Title
        Dim AuditingDescription As String = Description
        Dim AuditingUserName As String = UserName
        Dim AuditingLoginURL As String = ""

        AuditDescriptionFriendly = "The Web API (WebAPI) deleted the Password '" & AuditingTitle & "' (" & PasswordList & "). "
        AuditingLoginURL = "(Title = " & AuditingTitle

        If AuditingUserName <> "" Then
            AuditingLoginURL = AuditingLoginURL & ", UserName = " & AuditingUserName
        End If
        If AuditingDescription <> "" Then
            AuditingLoginURL = AuditingLoginURL & ", Description = " & AuditingDescription
        End If

        AuditDescriptionFriendly += AuditingLoginURL & ")."

        ' check to see if reason is populated in header
        If MyReason <> "" Then
            AuditDescriptionFriendly += " Reason = " & MyReason & "."
        End If

        Common.AddAuditing("Password Deleted", AuditDescriptionFriendly, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")

    End Sub

    Public Sub DeletePassword(ByVal PasswordID As String, ByVal Title As String, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal LinkID As String, ByVal UserName As String, ByVal Description As String, ByVal MyReason As String)

        ' write out to the event submission log file
        Common.NotifySubscribers("Password Deleted", PasswordListID, PasswordList, PasswordID, Title, "Passwordstate", "Web API")

        Dim SQLConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim SQLQuery2 As String = ""

        ' Remove Approval Record for Password - if it exists - in new Access Requests table
        SQLQuery2 = "DELETE FROM [AccessRequestApprovers] WHERE AccessRequestID = (SELECT AccessRequestID FROM [AccessRequests] WHERE PasswordID = ?)"
        Dim MyCommand2 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand2.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand2.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Approval Record for Password - if it exists - in new Access Requests table
        SQLQuery2 = "DELETE FROM [AccessRequests] WHERE PasswordID = ?"
        Dim MyCommand3 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand3.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand3.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Favorite Record for Password if it exists - in new Favorite Passwords table
        SQLQuery2 = "DELETE FROM [FavoritePasswords] WHERE PasswordID = ?"
        Dim MyCommand4 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand4.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand4.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Documents
        SQLQuery2 = "DELETE FROM [PasswordDocuments] WHERE PasswordID = ?"
        Dim MyCommand5 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand5.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand5.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove History
        SQLQuery2 = "DELETE FROM [PasswordHistory] WHERE PasswordID = ?"
        Dim MyCommand6 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand6.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand6.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Password from PasswordACLs
        SQLQuery2 = "DELETE FROM [PasswordsACL] WHERE PasswordID = ?"
        Dim MyCommand7 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand7.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand7.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset PrivilegedAccounts table for this PasswordID
        SQLQuery2 = "UPDATE [PrivilegedAccounts] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand8 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand8.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand8.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset BackupSettings table for this PasswordID
        SQLQuery2 = "UPDATE [BackupSettings] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand18 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand18.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand18.ExecuteNonQuery()
        SQLConnection.Close()

        ' Reset PR_PrivilegedAccounts table for this PasswordID
        SQLQuery2 = "UPDATE [PR_PrivilegedAccounts] SET PasswordID = 0 WHERE PasswordID = ?"
        Dim MyCommand9 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand9.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand9.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove Queued Emails for this password if required
        SQLQuery2 = "DELETE FROM [QueuedEmail] WHERE PasswordID = ?"
        Dim MyCommand10 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand10.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand10.ExecuteNonQuery()
        SQLConnection.Close()

        SQLQuery2 = "DELETE FROM [ResetTasks] WHERE PasswordID = ?"
        Dim MyCommand12 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand12.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand12.ExecuteNonQuery()
        SQLConnection.Close()

        SQLQuery2 = "DELETE FROM [ResetTasksQueue] WHERE PasswordID = ?"
        Dim MyCommand13 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand13.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand13.ExecuteNonQuery()
        SQLConnection.Close()

        ' Remove the Password record from the Passwords Database
        SQLQuery2 = "DELETE FROM [Passwords] WHERE PasswordID = ?"
        Dim MyCommand14 As New OleDb.OleDbCommand(SQLQuery2, SQLConnection)
        MyCommand14.Parameters.AddWithValue("PasswordID", PasswordID)
        SQLConnection.Open()
        MyCommand14.ExecuteNonQuery()
        SQLConnection.Close()
        MyCommand14.Dispose()
        SQLConnection.Dispose()

        ' cleanup all guest access for this password
        Common.CleanupGuestAccess(PasswordID)

        ' Check to see if record use link
        If LinkID <> "" Then
            CheckIfUnlinkingPasswordRequired(LinkID)
        End If

        ' write out Auditing
        Dim AuditDescriptionFriendly As String = ""
        Dim AuditingTitle As String = Title
        Dim AuditingDescription As String = Description
        Dim AuditingUserName As String = UserName
        Dim AuditingLoginURL As String = ""

        AuditDescriptionFriendly = "The Web API (WebAPI) permanently deleted the Password '" & AuditingTitle & "' (" & PasswordList & "). "
        AuditingLoginURL = "(Title = " & AuditingTitle

        If AuditingUserName <> "" Then
            AuditingLoginURL = AuditingLoginURL & ", UserName = " & AuditingUserName
        End If
        If AuditingDescription <> "" Then
            AuditingLoginURL = AuditingLoginURL & ", Description = " & AuditingDescription
        End If

        AuditDescriptionFriendly += AuditingLoginURL & ")."

        ' check to see if reason is populated in header
        If MyReason <> "" Then
            AuditDescriptionFriendly += " Reason = " & MyReason & "."
        End If

        Common.AddAuditing("Password Deleted", AuditDescriptionFriendly, PasswordListID, PasswordID, 2, "", "WebAPI", "Web API", "Account")

        ' now despite the name of below function, it will clean up all previous auditing history related to passwords
        Common.DeleteAuditRecordsForPassword(PasswordID)

    End Sub

    Public Shared Sub CheckIfUnlinkingPasswordRequired(ByVal LinkID As String)

        ' declare variables used throughout this method
        Dim SQLQuery As String = ""
        Dim TotalNumberOfLinkedPasswords As Integer = 0
        Dim LastLinkedPasswordID As Integer = 0

        ' how many records use this LinkID
        Dim SQLConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        SQLConnection.Open()
        SQLQuery = "SELECT PasswordID "
        SQLQuery += "FROM [Passwords]  "
        SQLQuery += "WHERE (Passwords.LinkID = ?)"
        Dim MyCommand As New OleDb.OleDbCommand(SQLQuery, SQLConnection)
        MyCommand.Parameters.AddWithValue("LinkID", LinkID)
        Dim DataReader As OleDb.OleDbDataReader = MyCommand.ExecuteReader()

        If DataReader.HasRows Then

            While DataReader.Read

                ' count the linked passwords and remember the last one found
                TotalNumberOfLinkedPasswords += 1
                LastLinkedPasswordID = CInt(DataReader("PasswordID"))

            End While

        End If

        ' if there is only one record found above, then
        ' this means we need to unlink it and remove the reference to the LinkID as it no longer has a link
        If TotalNumberOfLinkedPasswords = 1 Then

            ' Open Database Connection and Update Record
            Dim SQLConnection1 As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLQuery = "UPDATE [Passwords] SET LinkID = Null WHERE (PasswordID = ?)"
            Dim MyCommand1 As New OleDb.OleDbCommand(SQLQuery, SQLConnection1)
            MyCommand1.Parameters.AddWithValue("PasswordID", LastLinkedPasswordID)
            SQLConnection1.Open()
            MyCommand1.ExecuteNonQuery()
            SQLConnection1.Close()

            ' Release resources
            MyCommand1.Dispose()
            SQLConnection1.Dispose()

        End If

        ' Release resources
        DataReader.Dispose()
        MyCommand.Dispose()
        SQLConnection.Dispose()

    End Sub

    Public Shared Sub UpdateBrowserExtensionFormFields(ByVal PasswordID As Integer, ByVal LinkID As String, ByVal WebUser_ID As String, ByVal WebPassword_ID As String)

        ' declare variables used throughout this method
        Dim SQLQuery As String = ""

        ' see if LinkID has been populated - if so update all passwords with the Linked ID found
        If LinkID <> "" Then

            ' Get PasswordID and PasswordListID - of linked password
            Dim SQLConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            Dim MyCommand As New OleDb.OleDbCommand(SQLQuery, SQLConnection)
            SQLConnection.Open()
            SQLQuery = "SELECT Passwords.PasswordID, Passwords.Title, PasswordLists.PasswordList, Passwords.PasswordListID "
            SQLQuery += "FROM [Passwords] "
            SQLQuery += "INNER JOIN [PasswordLists] On PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQLQuery += "WHERE (Passwords.LinkID = ?)"
            MyCommand = New OleDb.OleDbCommand(SQLQuery, SQLConnection)
            MyCommand.Parameters.AddWithValue("LinkID", LinkID)
            Dim DataReader As OleDb.OleDbDataReader = MyCommand.ExecuteReader

            If DataReader.HasRows Then

                While DataReader.Read()

                    ' update the web form field IDs
                    Dim SQLConnection1 As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    SQLQuery = "UPDATE [Passwords] Set WebUser_ID = ?, WebPassword_ID = ? "
                    SQLQuery += "WHERE (PasswordID = ?)"
                    Dim MyCommand1 As New OleDb.OleDbCommand(SQLQuery, SQLConnection1)
                    MyCommand1.Parameters.AddWithValue("WebUser_ID", WebUser_ID)
                    MyCommand1.Parameters.AddWithValue("UserWebPassword_IDName", WebPassword_ID)
                    MyCommand1.Parameters.AddWithValue("PasswordID", DataReader("PasswordID"))
                    SQLConnection1.Open()
                    MyCommand1.ExecuteNonQuery()
                    SQLConnection1.Close()

                    ' Release resources
                    MyCommand1.Dispose()
                    SQLConnection1.Dispose()

                End While

            End If

            ' Release resources
            DataReader.Dispose()
            MyCommand.Dispose()
            SQLConnection.Dispose()

        Else

            ' update the web form field IDs
            Dim SQLConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLQuery = "UPDATE [Passwords] Set WebUser_ID = ?, WebPassword_ID = ? "
            SQLQuery += "WHERE (PasswordID = ?)"
            Dim MyCommand As New OleDb.OleDbCommand(SQLQuery, SQLConnection)
            MyCommand.Parameters.AddWithValue("WebUser_ID", WebUser_ID)
            MyCommand.Parameters.AddWithValue("UserWebPassword_IDName", WebPassword_ID)
            MyCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            SQLConnection.Open()
            MyCommand.ExecuteNonQuery()
            SQLConnection.Close()

            ' Release resources
            MyCommand.Dispose()
            SQLConnection.Dispose()

        End If

    End Sub

End Class
