''' <summary>
''' Process-wide settings shared by all requests. Common.QuerySystemSettings and
''' CheckMaintenanceMode load them from the [SystemSettings] row (PortalAPIKey from
''' [PR_SystemSettings]); Crypto.JoinSplitSecrets sets the two keys; CheckMaintenanceMode also sets
''' ValidIPAddress and serverIPAddress for the caller; ValidateAPIKey sets SystemWideAPIKeyInUse.
''' </summary>
Public Class SystemSettings

    ' Keys joined from the split secrets.
    Public Shared Property EncryptionKey As Byte()
    Public Shared Property HMACKey As Byte()

    ' Set per request.
    Public Shared Property ValidIPAddress As Boolean
    Public Shared Property serverIPAddress As String
    Public Shared Property SystemWideAPIKeyInUse As Boolean

    Public Shared Property MailServer As String
    Public Shared Property MailServerPort As Integer
    Public Shared Property MailTLS As Boolean
    Public Shared Property Version As String
    Public Shared Property BuildNo As String
    Public Shared Property CultureInfo As String
    Public Shared Property BadPasswordStrengthIndicator As Short
    Public Shared Property UseRegExMatchingBadPasswords As Boolean
    Public Shared Property ValidateADPasswordsInSync As Boolean
    Public Shared Property PasswordGenComplianceRetries As Short
    Public Shared Property BrowserBuildNo As String
    Public Shared Property MB_DomainName As String
    Public Shared Property MB_UserName As String
    Public Shared Property MB_Password As String
    Public Shared Property MB_SendViaMB As Boolean
    Public Shared Property MB_SMTPAddress As String
    Public Shared Property ProxyServer As String
    Public Shared Property ProxyUserName As String
    Public Shared Property ProxyPassword As String
    Public Shared Property DelayPasswordResetTasks As Short
    Public Shared Property SyncLinkedPasswordDeleteStatus As Boolean
    Public Shared Property PasswordGeneratorAPIKey As String
    Public Shared Property HostsAPIKey As String
    Public Shared Property SecurityGroupsAPIKey As String
    Public Shared Property SelfDestructAPIKey As String
    Public Shared Property PortalAPIKey As String
    Public Shared Property BaseColor As String
    ' Read with .ToString; callers pass it where a Boolean is expected.
    Public Shared Property MobileAccessPermissionsDefault As String
    Public Shared Property FIPSMode As Boolean
    Public Shared Property PreventAPIKeyQS As Boolean
    Public Shared Property AttemptBrowserFormFill As Boolean
    Public Shared Property AllowPreventAuditing As Boolean
    Public Shared Property SiteURL As String
    Public Shared Property VirtualMachineType As String
    Public Shared Property AgentBuildNo As String
    Public Shared Property AgentUpgradeBuildNo As String
    Public Shared Property AnonAPIAllowed As Boolean
    Public Shared Property WinAPIAllowed As Boolean
    Public Shared Property ForceSSL As Boolean
    Public Shared Property XForwardedAddresses As String
    Public Shared Property APIAllowedIPRanges As String
    Public Shared Property SelfDestructURL As String
    ' Held as the text "True"/"False", as the loaders write them.
    Public Shared Property SelfDestructSiteEmbedded As String
    Public Shared Property AllowSelfDestructViaAPI As String

End Class
