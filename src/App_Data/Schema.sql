-- The database of a new installation: every table and column the code reads or writes, typed to
-- fit its reads, and the rows a new installation needs. Batches are separated by GO.
-- Flags read as Boolean are bit, values kept encrypted (AES_Encrypt, GenerateHMACHash) are
-- varbinary(max), dates are datetime, the table's own key is an identity.

CREATE TABLE [dbo].[AccessRequestApprovers] (
    [AccessRequestID] int NULL
)
GO

CREATE TABLE [dbo].[AccessRequests] (
    [AccessRequestID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] int NULL
)
GO

CREATE TABLE [dbo].[AccountTypes] (
    [AccountTypeID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AccountType] nvarchar(255) NULL,
    [ImageFileName] nvarchar(255) NULL,
    [CustomImage] varbinary(max) NULL,
    [Managed] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[ADDomains] (
    [ADDomainID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ADDomainNetBIOS] nvarchar(255) NULL,
    [ADDomainLDAP] nvarchar(max) NULL,
    [FQDN] nvarchar(255) NULL,
    [LDAP] bit NULL DEFAULT (0),
    [DefaultDomain] bit NULL DEFAULT (0),
    [PAReadID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[AddressBook] (
    [AddressBookID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FirstName] varbinary(max) NULL,
    [Surname] varbinary(max) NULL,
    [EmailAddress] varbinary(max) NULL,
    [Company] varbinary(max) NULL,
    [BusinessPhone] varbinary(max) NULL,
    [PersonalPhone] varbinary(max) NULL,
    [Street] varbinary(max) NULL,
    [City] varbinary(max) NULL,
    [State] varbinary(max) NULL,
    [Zipcode] varbinary(max) NULL,
    [Country] varbinary(max) NULL,
    [Notes] varbinary(max) NULL,
    [Passphrase] varbinary(max) NULL,
    [GlobalContact] bit NULL DEFAULT (0),
    [UserID] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[Auditing] (
    [AuditID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AuditDate] datetime NULL,
    [UserID] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL,
    [Activity] nvarchar(50) NULL,
    [Description] nvarchar(max) NULL,
    [IPAddress] nvarchar(255) NULL,
    [PasswordListID] int NULL,
    [PasswordID] int NULL,
    [Platform] int NULL,
    [HAInstance] bit NULL DEFAULT (0),
    [HostID] int NULL,
    [SiteID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[AuditingArchive] (
    [AuditID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AuditDate] datetime NULL,
    [Activity] nvarchar(50) NULL,
    [Platform] int NULL,
    [SiteID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[BackupSettings] (
    [BackupPassword] varbinary(max) NULL,
    [PasswordID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[BadPasswords] (
    [BadPassword] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[BlockedEmailNotificationGroups] (
    [NotificationID] int NULL,
    [Category] nvarchar(100) NULL,
    [EmailNotificationGroupID] int NULL
)
GO

CREATE TABLE [dbo].[BlockedNotifications] (
    [NotificationID] int NULL,
    [Category] nvarchar(100) NULL,
    [UserID] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[DebugInfo] (
    [DebugDateTime] datetime NULL,
    [Category] nvarchar(100) NULL,
    [DebugInformation] nvarchar(max) NULL,
    [EventType] nvarchar(20) NULL
)
GO

CREATE TABLE [dbo].[DiscoveryJobHistory] (
    [DiscoveryJobID] int NULL,
    [ExecutedAt] datetime NULL,
    [JobType] nvarchar(50) NULL,
    [SimulationMode] bit NULL DEFAULT (0),
    [HostName] nvarchar(255) NULL,
    [HostType] nvarchar(50) NULL,
    [OperatingSystem] nvarchar(255) NULL,
    [Tag] nvarchar(1000) NULL,
    [UserName] nvarchar(255) NULL,
    [DependencyType] nvarchar(50) NULL,
    [DependencyName] nvarchar(255) NULL,
    [Results] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[DiscoveryJobs] (
    [DiscoveryJobID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobName] nvarchar(255) NULL,
    [JobDescription] nvarchar(max) NULL,
    [JobType] nvarchar(50) NULL,
    [Enabled] bit NULL DEFAULT (0),
    [SiteID] int NULL DEFAULT (0),
    [RunNow] bit NULL DEFAULT (0),
    [InProgress] bit NULL DEFAULT (0),
    [DiscoveryTook] nvarchar(50) NULL,
    [NextAgentSchedule] datetime NULL,
    [Interval] nvarchar(50) NULL,
    [DiscoveryHour] int NULL DEFAULT (0),
    [DiscoveryMinute] int NULL DEFAULT (0),
    [DayOfWeek] int NULL DEFAULT (0),
    [DayOfMonth] int NULL DEFAULT (0),
    [DiscoverDependencies] bit NULL DEFAULT (0),
    [LastLogon] datetime NULL,
    [OperatingSystems] nvarchar(max) NULL,
    [PasswordListID] int NULL DEFAULT (0),
    [InitialPassword] varbinary(max) NULL,
    [Title] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ScriptID] int NULL DEFAULT (0),
    [WindowsServicesScriptID] int NULL DEFAULT (0),
    [IISAppPoolsScriptID] int NULL DEFAULT (0),
    [ScheduledTasksScriptID] int NULL DEFAULT (0),
    [ValidationScriptID] int NULL DEFAULT (0),
    [PrivilegedAccountID] int NULL DEFAULT (0),
    [ADDomainID] int NULL DEFAULT (0),
    [PopulateTagWithOU] bit NULL DEFAULT (0),
    [SimulationMode] bit NULL DEFAULT (0),
    [RemoteConnectionType] nvarchar(50) NULL,
    [RemoteConnectionPortNumber] int NULL,
    [HostNotFound] int NULL DEFAULT (0),
    [AccountsToDiscover] nvarchar(max) NULL,
    [AccountsToExclude] nvarchar(max) NULL,
    [PasswordResetEnabled] bit NULL DEFAULT (0),
    [RequiresCheckOut] bit NULL DEFAULT (0),
    [ChangeOnCheckin] bit NULL DEFAULT (0),
    [CheckInSchedule] nvarchar(50) NULL,
    [GenRandomPassword] bit NULL DEFAULT (0),
    [ResetPassword] bit NULL DEFAULT (0),
    [ReportAllActivities] bit NULL DEFAULT (0),
    [HeartbeatEnabled] bit NULL DEFAULT (0),
    [IncHostName] nvarchar(max) NULL,
    [IncTagName] nvarchar(max) NULL,
    [ExcHostName] nvarchar(max) NULL,
    [ExcTagName] nvarchar(max) NULL,
    [AdminGroupName] nvarchar(255) NULL,
    [OUs] nvarchar(max) NULL,
    [SecurityGroups] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[DiscoveryJobsACL] (
    [DiscoveryJobID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL
)
GO

CREATE TABLE [dbo].[DiscoveryOUs] (
    [OUID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DiscoveryJobID] nvarchar(50) NULL,
    [ADOU] nvarchar(max) NULL,
    [RecurseChildOUs] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[DiscoveryScripts] (
    [ScriptID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptName] nvarchar(255) NULL,
    [Script] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[EmailNotificationGroupsACL] (
    [EmailNotificationGroupID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL
)
GO

CREATE TABLE [dbo].[EmailTemplates] (
    [EmailTemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Category] nvarchar(100) NULL,
    [EmailSubject] nvarchar(max) NULL,
    [EmailBody] nvarchar(max) NULL,
    [Enabled] bit NULL DEFAULT (0),
    [Description1] nvarchar(max) NULL,
    [GenericMailboxes] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[ExternalLinks] (
    [HostID] int NULL
)
GO

CREATE TABLE [dbo].[FavoritePasswords] (
    [PasswordID] int NULL
)
GO

CREATE TABLE [dbo].[HANodes] (
    [HANodeID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ServerName] nvarchar(255) NULL,
    [InstallPath] nvarchar(255) NULL,
    [BuildNo] nvarchar(50) NULL,
    [PollHeartbeatTime] datetime NULL,
    [HAMode] nvarchar(50) NULL
)
GO

CREATE TABLE [dbo].[HostDocuments] (
    [DocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostID] int NULL,
    [DocumentName] nvarchar(255) NULL,
    [DocumentDescription] nvarchar(max) NULL,
    [Modified] datetime NULL,
    [ModifiedBy] nvarchar(255) NULL,
    [FileSize] int NULL
)
GO

CREATE TABLE [dbo].[HostFolderDocuments] (
    [DocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostID] int NULL,
    [DocumentName] nvarchar(255) NULL,
    [DocumentDescription] nvarchar(max) NULL,
    [Modified] datetime NULL,
    [ModifiedBy] nvarchar(255) NULL,
    [FileSize] int NULL
)
GO

CREATE TABLE [dbo].[Hosts] (
    [HostID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostName] nvarchar(255) NULL,
    [Title] nvarchar(255) NULL,
    [HostType] nvarchar(50) NULL,
    [OperatingSystem] nvarchar(255) NULL,
    [DatabaseServerType] nvarchar(50) NULL,
    [SQLInstanceName] nvarchar(255) NULL,
    [DatabasePortNumber] int NULL,
    [RemoteConnectionType] nvarchar(50) NULL,
    [RemoteConnectionPortNumber] int NULL,
    [RemoteConnectionParameters] nvarchar(max) NULL,
    [Unmanaged] bit NULL DEFAULT (0),
    [Tag] nvarchar(1000) NULL,
    [HeartbeatHour] int NULL,
    [HeartbeatMinute] int NULL,
    [HeartbeatStatus] bit NULL,
    [HeartbeatSuccess] datetime NULL,
    [HeartbeatPoll] datetime NULL,
    [NextAgentSchedule] datetime NULL,
    [SiteID] int NULL DEFAULT (0),
    [InternalIP] nvarchar(255) NULL,
    [ExternalIP] nvarchar(255) NULL,
    [MACAddress] nvarchar(255) NULL,
    [VirtualMachine] bit NULL DEFAULT (0),
    [VirtualMachineType] nvarchar(255) NULL,
    [SessionRecording] bit NULL DEFAULT (0),
    [Notes] nvarchar(max) NULL,
    [DiscoveryJobID] int NULL,
    [Folder] bit NULL DEFAULT (0),
    [TreePath] nvarchar(max) NULL,
    [PropagatePermissions] bit NULL DEFAULT (0),
    [HostsFilter] bit NULL DEFAULT (0),
    [HostNameMatch] nvarchar(max) NULL,
    [TagMatch] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[HostsACL] (
    [HostID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL
)
GO

CREATE TABLE [dbo].[HostsTreeViewState] (
    [HostID] int NULL,
    [ParentHostID] int NULL
)
GO

CREATE TABLE [dbo].[HostTypes] (
    [HostTypeID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostType] nvarchar(50) NULL,
    [Inbuilt] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Licenses] (
    [LicenseID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LicenseType] nvarchar(100) NULL,
    [RegistrationName] nvarchar(255) NULL,
    [NoLicenses] int NULL,
    [SupportExpires] nvarchar(50) NULL,
    [RegistrationKey] nvarchar(max) NULL,
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[LinkedPasswordLists] (
    [PasswordListTemplateID] int NULL,
    [PasswordListID] int NULL
)
GO

CREATE TABLE [dbo].[OperatingSystems] (
    [OperatingSystemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OperatingSystem] nvarchar(255) NULL,
    [HostTypeID] int NULL DEFAULT (0),
    [ADAttribute] nvarchar(255) NULL,
    [Inbuilt] bit NULL DEFAULT (0),
    [HeartbeatStartHour] int NULL,
    [HeartbeatEndHour] int NULL
)
GO

CREATE TABLE [dbo].[PasswordDocuments] (
    [DocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] int NULL,
    [DocumentName] nvarchar(255) NULL,
    [DocumentDescription] nvarchar(max) NULL,
    [DocumentContent] varbinary(max) NULL,
    [Modified] datetime NULL,
    [ModifiedBy] nvarchar(255) NULL,
    [FileSize] int NULL,
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordGenerators] (
    [PasswordGeneratorID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GeneratorName] nvarchar(255) NULL,
    [PG_IncludeAlphaSpecial] bit NULL,
    [PG_IncludeWordPhrases] bit NULL,
    [PG_MinLength] int NULL,
    [PG_MaxLength] int NULL,
    [PG_LowerCaseChars] bit NULL,
    [PG_UpperCaseChars] bit NULL,
    [PG_NumericChars] bit NULL,
    [PG_HigherAlphaRatio] bit NULL,
    [PG_AmbiguousChars] bit NULL,
    [PG_SpecialChars] bit NULL,
    [PG_SpecialCharsText] nvarchar(255) NULL,
    [PG_BracketChars] bit NULL,
    [PG_BracketCharsText] nvarchar(255) NULL,
    [PG_NumberOfWords] int NULL,
    [PG_MaximumWordLength] int NULL,
    [PG_PrefixAppendWords] nvarchar(255) NULL,
    [PG_SeparateWordsWith] nvarchar(255) NULL,
    [PG_ExcludeChars] nvarchar(255) NULL,
    [PG_GeneratePattern] bit NULL,
    [PG_Pattern] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[PasswordHistory] (
    [PasswordHistoryID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] int NULL,
    [Title] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [GenericField1] nvarchar(max) NULL,
    [GenericField2] nvarchar(max) NULL,
    [GenericField3] nvarchar(max) NULL,
    [GenericField4] nvarchar(max) NULL,
    [GenericField5] nvarchar(max) NULL,
    [GenericField6] nvarchar(max) NULL,
    [GenericField7] nvarchar(max) NULL,
    [GenericField8] nvarchar(max) NULL,
    [GenericField9] nvarchar(max) NULL,
    [GenericField10] nvarchar(max) NULL,
    [AccountTypeID] int NULL DEFAULT (0),
    [Notes] nvarchar(max) NULL,
    [URL] nvarchar(max) NULL,
    [Password] varbinary(max) NULL,
    [ExpiryDate] datetime NULL,
    [DateChanged] datetime NULL,
    [PasswordList] nvarchar(255) NULL,
    [UserID] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[PasswordListColumnSettings] (
    [ColumnSettingsID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] int NULL,
    [UserName_Settings] nvarchar(max) NULL,
    [Description_Settings] nvarchar(max) NULL,
    [AccountType_Settings] nvarchar(max) NULL,
    [URL_Settings] nvarchar(max) NULL,
    [Password_Settings] nvarchar(max) NULL,
    [PasswordStrength_Settings] nvarchar(max) NULL,
    [ExpiryDate_Settings] nvarchar(max) NULL,
    [Notes_Settings] nvarchar(max) NULL,
    [GenericField1_Settings] nvarchar(max) NULL,
    [GenericField2_Settings] nvarchar(max) NULL,
    [GenericField3_Settings] nvarchar(max) NULL,
    [GenericField4_Settings] nvarchar(max) NULL,
    [GenericField5_Settings] nvarchar(max) NULL,
    [GenericField6_Settings] nvarchar(max) NULL,
    [GenericField7_Settings] nvarchar(max) NULL,
    [GenericField8_Settings] nvarchar(max) NULL,
    [GenericField9_Settings] nvarchar(max) NULL,
    [GenericField10_Settings] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordListDocuments] (
    [DocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] int NULL,
    [DocumentName] nvarchar(255) NULL,
    [DocumentDescription] nvarchar(max) NULL,
    [DocumentContent] varbinary(max) NULL,
    [Modified] datetime NULL,
    [ModifiedBy] nvarchar(255) NULL,
    [FileSize] int NULL,
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordLists] (
    [PasswordListID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordList] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [TreePath] nvarchar(max) NULL,
    [ImageFileName] nvarchar(255) NULL,
    [Guide] nvarchar(max) NULL,
    [Folder] bit NULL DEFAULT (0),
    [ManualFolderPermissions] bit NULL DEFAULT (0),
    [PropagatePermissions] bit NULL DEFAULT (0),
    [SiteID] int NULL DEFAULT (0),
    [AllowExport] bit NULL DEFAULT (0),
    [PrivatePasswordList] bit NULL DEFAULT (0),
    [TimeBasedAccessRequired] bit NULL DEFAULT (0),
    [PasswordStrengthPolicyID] int NULL DEFAULT (1),
    [PasswordGeneratorID] int NULL DEFAULT (0),
    [CodePage] nvarchar(50) NULL,
    [PreventPasswordReuse] int NULL DEFAULT (0),
    [AuthenticationType] int NULL DEFAULT (0),
    [AuthenticationPerSession] bit NULL DEFAULT (0),
    [AuthenticationPassword] varbinary(max) NULL,
    [PreventExpiryDateModification] bit NULL DEFAULT (0),
    [SetExpiryDate] int NULL DEFAULT (0),
    [ResetExpiryDate] int NULL DEFAULT (0),
    [PreventDragDrop] bit NULL DEFAULT (0),
    [PreventBadPasswordUse] bit NULL DEFAULT (0),
    [ProvideAccessReason] bit NULL DEFAULT (0),
    [ShowActiveDirectoryActions] bit NULL DEFAULT (0),
    [EnablePasswordResetSchedule] bit NULL DEFAULT (0),
    [PasswordResetSchedule] nvarchar(50) NULL,
    [AddDaysToExpiryDate] int NULL DEFAULT (0),
    [PasswordResetEnabled] bit NULL DEFAULT (0),
    [ForcePasswordGenerator] bit NULL DEFAULT (0),
    [HidePasswords] bit NULL DEFAULT (0),
    [ShowGuide] bit NULL DEFAULT (0),
    [OneTimePasswords] bit NULL DEFAULT (0),
    [NoApprovers] int NULL DEFAULT (1),
    [DisableNotifications] bit NULL DEFAULT (0),
    [AuthorisedAPICalls] varbinary(max) NULL,
    [APIKey] varbinary(max) NULL,
    [APIHashRequired] bit NULL DEFAULT (0),
    [APIReasonRequired] bit NULL DEFAULT (0),
    [APIAllowedIPRanges] varbinary(max) NULL,
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordListsACL] (
    [PasswordListACLID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL,
    [Permissions] nvarchar(10) NULL,
    [AccessExpiresAt] datetime NULL,
    [AccessNotes] nvarchar(max) NULL,
    [MobileAccess] bit NULL DEFAULT (0),
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordListTemplateColumnSettings] (
    [ColumnSettingsID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListTemplateID] int NULL,
    [UserName_Settings] nvarchar(max) NULL,
    [Description_Settings] nvarchar(max) NULL,
    [AccountType_Settings] nvarchar(max) NULL,
    [URL_Settings] nvarchar(max) NULL,
    [Password_Settings] nvarchar(max) NULL,
    [PasswordStrength_Settings] nvarchar(max) NULL,
    [ExpiryDate_Settings] nvarchar(max) NULL,
    [Notes_Settings] nvarchar(max) NULL,
    [GenericField1_Settings] nvarchar(max) NULL,
    [GenericField2_Settings] nvarchar(max) NULL,
    [GenericField3_Settings] nvarchar(max) NULL,
    [GenericField4_Settings] nvarchar(max) NULL,
    [GenericField5_Settings] nvarchar(max) NULL,
    [GenericField6_Settings] nvarchar(max) NULL,
    [GenericField7_Settings] nvarchar(max) NULL,
    [GenericField8_Settings] nvarchar(max) NULL,
    [GenericField9_Settings] nvarchar(max) NULL,
    [GenericField10_Settings] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordListTemplates] (
    [PasswordListTemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordList] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ImageFileName] nvarchar(255) NULL,
    [Guide] nvarchar(max) NULL,
    [Inbuilt] bit NULL DEFAULT (0),
    [AllowExport] bit NULL DEFAULT (0),
    [PrivatePasswordList] bit NULL DEFAULT (0),
    [TimeBasedAccessRequired] bit NULL DEFAULT (0),
    [PasswordStrengthPolicyID] int NULL DEFAULT (1),
    [PasswordGeneratorID] int NULL DEFAULT (0),
    [CodePage] nvarchar(50) NULL,
    [PreventPasswordReuse] int NULL DEFAULT (0),
    [AuthenticationType] int NULL DEFAULT (0),
    [AuthenticationPerSession] bit NULL DEFAULT (0),
    [AuthenticationPassword] varbinary(max) NULL,
    [PreventExpiryDateModification] bit NULL DEFAULT (0),
    [SetExpiryDate] int NULL DEFAULT (0),
    [ResetExpiryDate] int NULL DEFAULT (0),
    [PreventDragDrop] bit NULL DEFAULT (0),
    [PreventBadPasswordUse] bit NULL DEFAULT (0),
    [ProvideAccessReason] bit NULL DEFAULT (0),
    [ShowActiveDirectoryActions] bit NULL DEFAULT (0),
    [EnablePasswordResetSchedule] bit NULL DEFAULT (0),
    [PasswordResetSchedule] nvarchar(50) NULL,
    [AddDaysToExpiryDate] int NULL DEFAULT (0),
    [PasswordResetEnabled] bit NULL DEFAULT (0),
    [ForcePasswordGenerator] bit NULL DEFAULT (0),
    [HidePasswords] bit NULL DEFAULT (0),
    [ShowGuide] bit NULL DEFAULT (0),
    [OneTimePasswords] bit NULL DEFAULT (0),
    [NoApprovers] int NULL DEFAULT (1),
    [DisableNotifications] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[PasswordListTemplatesACL] (
    [PasswordListTemplateID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL,
    [Permissions] nvarchar(10) NULL,
    [AccessExpiresAt] datetime NULL,
    [AccessNotes] nvarchar(max) NULL,
    [MobileAccess] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[Passwords] (
    [PasswordID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] int NULL,
    [Title] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [AccountTypeID] int NULL DEFAULT (0),
    [Notes] nvarchar(max) NULL,
    [URL] nvarchar(max) NULL,
    [Password] varbinary(max) NULL,
    [ExpiryDate] datetime NULL,
    [GenericField1] nvarchar(max) NULL,
    [GenericField2] nvarchar(max) NULL,
    [GenericField3] nvarchar(max) NULL,
    [GenericField4] nvarchar(max) NULL,
    [GenericField5] nvarchar(max) NULL,
    [GenericField6] nvarchar(max) NULL,
    [GenericField7] nvarchar(max) NULL,
    [GenericField8] nvarchar(max) NULL,
    [GenericField9] nvarchar(max) NULL,
    [GenericField10] nvarchar(max) NULL,
    [AllowExport] bit NULL DEFAULT (0),
    [Deleted] bit NULL DEFAULT (0),
    [GUID] varbinary(max) NULL,
    [LinkID] nvarchar(255) NULL,
    [WebUser_ID] nvarchar(255) NULL,
    [WebPassword_ID] nvarchar(255) NULL,
    [EnablePasswordResetSchedule] bit NULL DEFAULT (0),
    [PasswordResetSchedule] nvarchar(50) NULL,
    [AddDaysToExpiryDate] int NULL DEFAULT (0),
    [PasswordResetEnabled] bit NULL DEFAULT (0),
    [ScriptID] int NULL DEFAULT (0),
    [PrivilegedAccountID] int NULL DEFAULT (0),
    [ValidatewithPrivAccount] bit NULL DEFAULT (0),
    [HeartbeatEnabled] bit NULL DEFAULT (0),
    [HeartbeatSchedule] nvarchar(50) NULL,
    [HeartbeatStatus] bit NULL,
    [HeartbeatPoll] datetime NULL,
    [ValidationScriptID] int NULL DEFAULT (0),
    [HostID] int NULL DEFAULT (0),
    [ADDomainID] int NULL DEFAULT (0),
    [NextAgentSchedule] datetime NULL,
    [LastUpdated] datetime NULL DEFAULT (getdate()),
    [ResetStatus] bit NULL,
    [LastResetDate] datetime NULL,
    [AddedFromDiscovery] bit NULL DEFAULT (0),
    [RequiresCheckOut] bit NULL DEFAULT (0),
    [ChangeOnCheckin] bit NULL DEFAULT (0),
    [CheckInSchedule] nvarchar(50) NULL,
    [CheckInAt] datetime NULL,
    [CheckOutUserID] nvarchar(255) NULL,
    [CheckOutUserName] nvarchar(255) NULL,
    [OTPUri] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordsACL] (
    [PasswordACLID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL,
    [Permissions] nvarchar(10) NULL,
    [AccessExpiresAt] datetime NULL,
    [AccessExpiresOnPasswordChange] bit NULL DEFAULT (0),
    [AccessNotes] nvarchar(max) NULL,
    [OneTimeAccess] bit NULL DEFAULT (0),
    [ResetPasswordAccessExpires] bit NULL DEFAULT (0),
    [GUID] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[PasswordStrengthPolicies] (
    [PasswordStrengthPolicyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PolicyName] nvarchar(255) NULL,
    [PolicyDescription] nvarchar(max) NULL,
    [MinimumLowerCaseCharacters] int NULL,
    [MinimumNumericCharacters] int NULL,
    [MinimumSymbolCharacters] int NULL,
    [MinimumUpperCaseCharacters] int NULL,
    [PreferredPasswordLength] int NULL,
    [RequiresUpperAndLowerCase] bit NULL,
    [CalculationWeightings] nvarchar(50) NULL,
    [PasswordStrengthCompliance] int NULL,
    [ComplianceMandatory] bit NULL
)
GO

CREATE TABLE [dbo].[PR_Auditing] (
    [AuditID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AuditDate] datetime NULL,
    [UserID] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL,
    [Activity] nvarchar(50) NULL,
    [Description] nvarchar(max) NULL,
    [IPAddress] nvarchar(255) NULL,
    [Platform] int NULL
)
GO

CREATE TABLE [dbo].[PR_PrivilegedAccounts] (
    [PasswordID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[PR_SecurityGroupsMembership] (
    [SecurityGroupID] int NULL,
    [UserID] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[PR_Statistics] (
    [StatDate] datetime NULL,
    [TotalUsers] int NULL DEFAULT (0),
    [TotalEnrolledUsers] int NULL DEFAULT (0),
    [AccountUnlocksPortal] int NULL DEFAULT (0),
    [AccountUnlocksAdmin] int NULL DEFAULT (0),
    [AccountResetsPortal] int NULL DEFAULT (0),
    [AccountResetsAdmin] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[PR_SystemSettings] (
    [APIKey] varbinary(max) NULL,
    [OutOfBandADSync] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[PR_UserAccounts] (
    [UserID] nvarchar(255) NULL,
    [SID] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL,
    [EmailAddress] nvarchar(255) NULL,
    [Enrolled] bit NULL DEFAULT (0),
    [AuthAnvilUsername] nvarchar(255) NULL,
    [DuoUserName] nvarchar(255) NULL,
    [TempPinCodeEmailAddress] varbinary(max) NULL,
    [PINNumber] varbinary(max) NULL,
    [RADIUSUserName] nvarchar(255) NULL,
    [SecurIDUserID] nvarchar(255) NULL,
    [SafeNetUserName] nvarchar(255) NULL,
    [State] bit NULL DEFAULT (0),
    [LastUsedPortal] datetime NULL
)
GO

CREATE TABLE [dbo].[PR_VerificationPolicies] (
    [VerificationPolicyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PolicyName] nvarchar(255) NULL,
    [OrderIndex] int NULL DEFAULT (0),
    [PinCodeLength] int NULL,
    [AutoEnroll] bit NULL DEFAULT (0),
    [AutoEnrollADAttribute] nvarchar(255) NULL,
    [SendAutoEnrollmentEmail] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[PR_VerificationPoliciesACL] (
    [VerificationPolicyID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL
)
GO

CREATE TABLE [dbo].[PrivilegedAccounts] (
    [PrivilegedAccountID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Password] varbinary(max) NULL,
    [PasswordID] int NULL DEFAULT (0),
    [AccountType] nvarchar(50) NULL,
    [SiteID] int NULL DEFAULT (0),
    [KeyType] nvarchar(50) NULL,
    [PassPhrase] varbinary(max) NULL,
    [PrivateKey] varbinary(max) NULL,
    [EnablePassword] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[QueuedEmail] (
    [Category] nvarchar(100) NULL,
    [ToEmailAddress] nvarchar(255) NULL,
    [ToFirstName] nvarchar(255) NULL,
    [ToUserID] nvarchar(255) NULL,
    [PasswordList] nvarchar(1000) NULL,
    [PasswordTitle] nvarchar(255) NULL,
    [PermissionType] nvarchar(50) NULL,
    [AccessExpiresAt] nvarchar(50) NULL,
    [AccessExpiresOnPasswordChange] bit NULL DEFAULT (0),
    [AdditionalBodyText] nvarchar(max) NULL,
    [FromFirstName] nvarchar(255) NULL,
    [FromSurname] nvarchar(255) NULL,
    [EmailDate] datetime NULL,
    [PasswordListID] int NULL,
    [PasswordID] int NULL,
    [VerificationPolicyID] int NULL
)
GO

CREATE TABLE [dbo].[ResetTaskFailures] (
    [QueuedAt] datetime NULL,
    [PasswordID] int NULL,
    [Title] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ExpiryDate] datetime NULL,
    [URL] nvarchar(max) NULL,
    [Password] varbinary(max) NULL,
    [GenericField1] nvarchar(max) NULL,
    [GenericField2] nvarchar(max) NULL,
    [GenericField3] nvarchar(max) NULL,
    [GenericField4] nvarchar(max) NULL,
    [GenericField5] nvarchar(max) NULL,
    [GenericField6] nvarchar(max) NULL,
    [GenericField7] nvarchar(max) NULL,
    [GenericField8] nvarchar(max) NULL,
    [GenericField9] nvarchar(max) NULL,
    [GenericField10] nvarchar(max) NULL,
    [AccountTypeID] int NULL,
    [Notes] nvarchar(max) NULL,
    [PasswordListID] int NULL,
    [PasswordList] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[ResetTasks] (
    [TaskID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] int NULL,
    [HostID] int NULL DEFAULT (0),
    [ScriptID] int NULL DEFAULT (0),
    [DependencyType] nvarchar(50) NULL,
    [DependencyName] nvarchar(255) NULL,
    [OrderIndex] int NULL DEFAULT (0),
    [ResetStatus] bit NULL,
    [LastResetDate] datetime NULL
)
GO

CREATE TABLE [dbo].[ResetTasksQueue] (
    [ResetTaskQueueID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QueuedAt] datetime NULL,
    [PasswordID] int NULL,
    [Title] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ExpiryDate] datetime NULL,
    [URL] nvarchar(max) NULL,
    [Password] varbinary(max) NULL,
    [OldPassword] varbinary(max) NULL,
    [GenericField1] nvarchar(max) NULL,
    [GenericField2] nvarchar(max) NULL,
    [GenericField3] nvarchar(max) NULL,
    [GenericField4] nvarchar(max) NULL,
    [GenericField5] nvarchar(max) NULL,
    [GenericField6] nvarchar(max) NULL,
    [GenericField7] nvarchar(max) NULL,
    [GenericField8] nvarchar(max) NULL,
    [GenericField9] nvarchar(max) NULL,
    [GenericField10] nvarchar(max) NULL,
    [AccountTypeID] int NULL,
    [AccountType] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [PasswordListID] int NULL,
    [PasswordList] nvarchar(255) NULL,
    [TreePath] nvarchar(max) NULL,
    [ADAccount] bit NULL DEFAULT (0),
    [ADDomainNetBIOS] nvarchar(255) NULL,
    [FQDN] nvarchar(255) NULL,
    [ADDomainLDAP] nvarchar(max) NULL,
    [ScheduledReset] bit NULL DEFAULT (0),
    [ScriptID] int NULL DEFAULT (0),
    [PrivilegedAccountUserName] nvarchar(255) NULL,
    [PrivilegedAccountPassword] varbinary(max) NULL,
    [KeyType] nvarchar(50) NULL,
    [PassPhrase] varbinary(max) NULL,
    [PrivateKey] varbinary(max) NULL,
    [EnablePassword] varbinary(max) NULL,
    [HostID] int NULL DEFAULT (0),
    [HostName] nvarchar(255) NULL,
    [HostType] nvarchar(50) NULL,
    [OperatingSystem] nvarchar(255) NULL,
    [SQLInstanceName] nvarchar(255) NULL,
    [DatabasePortNumber] int NULL,
    [RemoteConnectionPortNumber] int NULL,
    [DelayPasswordResetTasks] smallint NULL DEFAULT (0),
    [Dependencies] int NULL DEFAULT (0),
    [SiteID] int NULL DEFAULT (0),
    [PrivAccountReset] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[RSLTemp] (
    [GUID] varbinary(max) NULL,
    [RSLData] varbinary(max) NULL
)
GO

CREATE TABLE [dbo].[ScriptCommands] (
    [ScriptCommandID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptID] int NULL,
    [Command] nvarchar(max) NULL,
    [WaitForOutput] bit NULL DEFAULT (0),
    [Comment] nvarchar(max) NULL,
    [OrderIndex] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[ScriptConditions] (
    [ScriptConditionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptID] int NULL,
    [ResultsMatch] nvarchar(max) NULL,
    [ResultsType] nvarchar(50) NULL
)
GO

CREATE TABLE [dbo].[Scripts] (
    [ScriptID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptName] nvarchar(255) NULL,
    [Script] varbinary(max) NULL,
    [Inbuilt] bit NULL DEFAULT (0),
    [Template] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[SecurityAdmins] (
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL,
    [Roles] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[SecurityGroups] (
    [SecurityGroupID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SecurityGroupName] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ADSecurityGroup] bit NULL DEFAULT (0),
    [ADDomainNetBIOS] nvarchar(255) NULL,
    [ADSyncTime] datetime NULL,
    [ObjectSID] nvarchar(255) NULL,
    [SiteID] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[SecurityGroupsMembership] (
    [SecurityGroupID] int NULL,
    [UserID] nvarchar(255) NULL
)
GO

CREATE TABLE [dbo].[SessionRecordings] (
    [SessionRecordingID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FileName] nvarchar(255) NULL,
    [SiteID] int NULL DEFAULT (0),
    [MarkedForDeletion] bit NULL DEFAULT (0),
    [InProgress] bit NULL DEFAULT (0),
    [StartTime] datetime NULL,
    [EndTime] datetime NULL,
    [TotalSessionTime] nvarchar(50) NULL
)
GO

CREATE TABLE [dbo].[SiteLocations] (
    [SiteID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SiteLocation] nvarchar(255) NULL,
    [InTransitKey] varbinary(max) NULL,
    [AllowedIPRanges] varbinary(max) NULL,
    [PollFrequency] int NULL,
    [RefreshTables] bit NULL DEFAULT (0),
    [MaintenanceStart] nvarchar(50) NULL,
    [MaintenanceFinish] nvarchar(50) NULL,
    [GatewayURL] nvarchar(255) NULL,
    [AgentHeartbeatTime] datetime NULL,
    [AgentBuildNo] nvarchar(50) NULL,
    [InstalledOn] nvarchar(100) NULL,
    [DiscoveryInProgress] bit NULL DEFAULT (0),
    [DiscoveryDuration] nvarchar(50) NULL,
    [AccountHeartbeatInProgress] bit NULL DEFAULT (0),
    [AccountHeartbeatDuration] nvarchar(50) NULL,
    [HostHeartbeatInProgress] bit NULL DEFAULT (0),
    [HostHeartbeatDuration] nvarchar(50) NULL,
    [PasswordResetInProgress] bit NULL DEFAULT (0),
    [PasswordResetDuration] nvarchar(50) NULL
)
GO

CREATE TABLE [dbo].[SystemSettings] (
    [Secret3] nvarchar(max) NULL,
    [Secret4] nvarchar(max) NULL,
    [FIPSMode] bit NOT NULL DEFAULT (0),
    [APIKey] varbinary(max) NULL,
    [ReportingAPIKey] varbinary(max) NULL,
    [PasswordGeneratorAPIKey] varbinary(max) NULL,
    [HostsAPIKey] varbinary(max) NULL,
    [SecurityGroupsAPIKey] varbinary(max) NULL,
    [SelfDestructAPIKey] varbinary(max) NULL,
    [APIAllowedIPRanges] varbinary(max) NULL,
    [XForwardedAddresses] varbinary(max) NULL,
    [AnonAPIAllowed] bit NOT NULL DEFAULT (1),
    [WinAPIAllowed] bit NOT NULL DEFAULT (1),
    [PreventAPIKeyQS] bit NOT NULL DEFAULT (0),
    [ForceSSL] bit NOT NULL DEFAULT (0),
    [MaintenanceModeUserID] nvarchar(255) NULL,
    [MailServer] nvarchar(255) NULL,
    [MailServerPort] int NOT NULL DEFAULT (25),
    [MailTLS] bit NOT NULL DEFAULT (0),
    [MB_SendViaMB] bit NOT NULL DEFAULT (0),
    [MB_SMTPAddress] nvarchar(255) NOT NULL DEFAULT (''),
    [MB_DomainName] nvarchar(255) NULL,
    [MB_UserName] nvarchar(255) NULL,
    [MB_Password] varbinary(max) NULL,
    [ProxyServer] nvarchar(255) NULL,
    [ProxyUserName] nvarchar(255) NULL,
    [ProxyPassword] varbinary(max) NULL,
    [Version] nvarchar(50) NULL,
    [BuildNo] nvarchar(50) NULL,
    [BrowserBuildNo] nvarchar(50) NULL,
    [AgentBuildNo] nvarchar(50) NULL,
    [AgentUpgradeBuildNo] nvarchar(50) NULL,
    [CultureInfo] nvarchar(50) NULL,
    [BaseColor] nvarchar(50) NULL,
    [SiteURL] nvarchar(255) NULL,
    [VirtualMachineType] nvarchar(255) NULL,
    [BadPasswordStrengthIndicator] smallint NOT NULL DEFAULT (0),
    [UseRegExMatchingBadPasswords] bit NOT NULL DEFAULT (0),
    [ValidateADPasswordsInSync] bit NOT NULL DEFAULT (0),
    [PasswordGenComplianceRetries] smallint NOT NULL DEFAULT (0),
    [DelayPasswordResetTasks] smallint NOT NULL DEFAULT (0),
    [SyncLinkedPasswordDeleteStatus] bit NOT NULL DEFAULT (0),
    [MobileAccessPermissionsDefault] bit NOT NULL DEFAULT (0),
    [AttemptBrowserFormFill] bit NOT NULL DEFAULT (0),
    [AllowPreventAuditing] bit NOT NULL DEFAULT (0),
    [SelfDestructURL] nvarchar(255) NULL,
    [AllowSelfDestructViaAPI] bit NOT NULL DEFAULT (1),
    [SelfDestructEncryptionKey] varbinary(max) NULL,
    [SelfDestructBuildNo] nvarchar(50) NULL,
    [SelfDestructForcePassphrase] bit NOT NULL DEFAULT (0),
    [SelfDestructDefaultPassphrase] varbinary(max) NULL,
    [OpenTimeout] int NULL,
    [OperationTimeout] int NULL,
    [ODPNETFolder] nvarchar(255) NULL,
    [HBPingRequests] int NULL,
    [PingPacketSize] int NULL,
    [HBPingTimeout] int NULL,
    [HBOpenPortTimeout] int NULL,
    [FormsBasedAuthentication] bit NOT NULL DEFAULT (0),
    [AuthenticationOption] nvarchar(50) NULL,
    [PostSAMLAuthentication] nvarchar(50) NULL,
    [OutOfBandADSync] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[TreeViewState] (
    [PasswordListID] int NULL,
    [ParentListID] int NULL
)
GO

CREATE TABLE [dbo].[UserAccountPolicies] (
    [UserAccountPolicyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AuthenticationOption] nvarchar(50) NULL,
    [Enabled] bit NULL DEFAULT (0),
    [OrderIndex] int NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[UserAccountPoliciesACL] (
    [UserAccountPolicyID] int NULL,
    [UserID] nvarchar(255) NULL,
    [SecurityGroupID] int NULL
)
GO

CREATE TABLE [dbo].[UserAccounts] (
    [UserID] nvarchar(255) NOT NULL PRIMARY KEY,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL,
    [EmailAddress] nvarchar(255) NULL,
    [Department] nvarchar(255) NULL,
    [Office] nvarchar(255) NULL,
    [Enabled] bit NULL DEFAULT (1),
    [SiteID] int NULL DEFAULT (0),
    [LastLoginDate] datetime NULL,
    [ExpiryDate] datetime NULL,
    [ExpiryType] nvarchar(50) NULL,
    [AuthenticationOption] nvarchar(50) NULL,
    [APIKey] varbinary(max) NULL,
    [RemoteSessionAPIKey] varbinary(max) NULL,
    [HP_PasswordListID] int NULL DEFAULT (0),
    [LastHostsNavTreeNode] int NULL DEFAULT (0),
    [PG_IncludeAlphaSpecial] bit NULL DEFAULT (1),
    [PG_IncludeWordPhrases] bit NULL DEFAULT (0),
    [PG_MinLength] int NULL DEFAULT (12),
    [PG_MaxLength] int NULL DEFAULT (12),
    [PG_LowerCaseChars] bit NULL DEFAULT (1),
    [PG_UpperCaseChars] bit NULL DEFAULT (1),
    [PG_NumericChars] bit NULL DEFAULT (1),
    [PG_HigherAlphaRatio] bit NULL DEFAULT (0),
    [PG_AmbiguousChars] bit NULL DEFAULT (0),
    [PG_SpecialChars] bit NULL DEFAULT (0),
    [PG_SpecialCharsText] nvarchar(255) NULL DEFAULT (''),
    [PG_BracketChars] bit NULL DEFAULT (0),
    [PG_BracketCharsText] nvarchar(255) NULL DEFAULT (''),
    [PG_NumberOfWords] int NULL DEFAULT (0),
    [PG_MaximumWordLength] int NULL DEFAULT (0),
    [PG_PrefixAppendWords] nvarchar(255) NULL DEFAULT (''),
    [PG_SeparateWordsWith] nvarchar(255) NULL DEFAULT (''),
    [PG_ExcludeChars] nvarchar(255) NULL DEFAULT (''),
    [PG_GeneratePattern] bit NULL DEFAULT (0),
    [PG_Pattern] nvarchar(255) NULL DEFAULT ('')
)
GO

CREATE TABLE [dbo].[ValidationScripts] (
    [ScriptID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptName] nvarchar(255) NULL,
    [Script] varbinary(max) NULL,
    [Inbuilt] bit NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[WordDictionary] (
    [Word] nvarchar(255) NULL
)
GO

-- The settings of a new installation. Secret3 and Secret4 are the database halves of the shares
-- whose other halves are Web.config's Secret1 and Secret2. Keys left NULL read as "" (none set);
-- an empty APIAllowedIPRanges admits every address.
INSERT INTO [dbo].[SystemSettings] ([Secret3], [Secret4], [FIPSMode], [AnonAPIAllowed], [WinAPIAllowed], [PreventAPIKeyQS], [ForceSSL], [MailServer], [MailServerPort], [MailTLS], [MB_SendViaMB], [MB_SMTPAddress], [CultureInfo], [BadPasswordStrengthIndicator], [UseRegExMatchingBadPasswords], [ValidateADPasswordsInSync], [PasswordGenComplianceRetries], [DelayPasswordResetTasks], [SyncLinkedPasswordDeleteStatus], [MobileAccessPermissionsDefault], [AttemptBrowserFormFill], [AllowPreventAuditing], [AllowSelfDestructViaAPI], [SelfDestructForcePassphrase], [FormsBasedAuthentication], [OutOfBandADSync])
VALUES ('2-6a6e97a2b3ad088f82dde5ab9df60ab1b86738f2c623dcb395ecec0a1ec26b7fa65f5a5d4e7e4386f44a1e39476b7a628f5a33ec62e9cca572543618833e4c12', '2-046aee3420482eec99c21a51f7d8408c648017c5ef82891f430b144a8485721063902fd5e9f00d75a79f628c3373b23e3095fa71f268f8b5336da4a60c94f47162f0b8ef3bc92dd47cbf6f5bc51555e8f0de57954ee165d23300813564d560ab16bf6d3ccfaa3db506c6295efe561ab4461ce9e992ea9d8473a3604a0246c686', 0, 1, 1, 0, 0, '', 25, 0, 0, '', 'en-US', 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0)
GO

INSERT INTO [dbo].[PR_SystemSettings] ([OutOfBandADSync]) VALUES (0)
GO

-- A new password list takes generator 0 (read as 1) and strength policy 1.
INSERT INTO [dbo].[PasswordGenerators] ([GeneratorName], [PG_IncludeAlphaSpecial], [PG_IncludeWordPhrases], [PG_MinLength], [PG_MaxLength], [PG_LowerCaseChars], [PG_UpperCaseChars], [PG_NumericChars], [PG_HigherAlphaRatio], [PG_AmbiguousChars], [PG_SpecialChars], [PG_SpecialCharsText], [PG_BracketChars], [PG_BracketCharsText], [PG_NumberOfWords], [PG_MaximumWordLength], [PG_PrefixAppendWords], [PG_SeparateWordsWith], [PG_ExcludeChars], [PG_GeneratePattern], [PG_Pattern])
VALUES ('Default', 1, 0, 12, 12, 1, 1, 1, 0, 0, 0, '', 0, '', 0, 0, '', '', '', 0, '')
GO

INSERT INTO [dbo].[PasswordStrengthPolicies] ([PolicyName], [PolicyDescription], [MinimumLowerCaseCharacters], [MinimumNumericCharacters], [MinimumSymbolCharacters], [MinimumUpperCaseCharacters], [PreferredPasswordLength], [RequiresUpperAndLowerCase], [CalculationWeightings], [PasswordStrengthCompliance], [ComplianceMandatory])
VALUES ('Default', '', 0, 0, 0, 0, 12, 0, '25;25;25;25', 0, 0)
GO

-- The e-mail templates of self-destruct messages: the mail that tells the recipient where to read
-- the message, and the body that a message about a password record is made from.
INSERT INTO [dbo].[EmailTemplates] ([Category], [EmailSubject], [EmailBody], [Enabled], [Description1], [GenericMailboxes])
VALUES ('Self Destruct Message Email', 'Self Destruct Message', 'Hi [ToFirstName],<br /><br />[UserName] has sent you a self destruct message, which can be read at <a href="[URL]">[URL]</a> and expires in [ExpirePeriod].', 1, '', '')
GO

INSERT INTO [dbo].[EmailTemplates] ([Category], [EmailSubject], [EmailBody], [Enabled], [Description1], [GenericMailboxes])
VALUES ('Self Destruct Message Content', '', '<strong>[Title]</strong><br />[All Other Selected Fields]', 1, '', '')
GO

-- The words that word phrases are made of (IncludeWordPhrases).
INSERT INTO [dbo].[WordDictionary] ([Word]) VALUES
    ('able'), ('about'), ('above'), ('accept'), ('across'), ('action'), ('active'), ('actor'), ('add'), ('address'), ('admit'), ('adult'), ('advice'), ('afraid'),
    ('after'), ('again'), ('agent'), ('agree'), ('ahead'), ('air'), ('allow'), ('almost'), ('alone'), ('along'), ('already'), ('also'), ('always'), ('amount'),
    ('anchor'), ('angle'), ('animal'), ('answer'), ('apple'), ('area'), ('argue'), ('arm'), ('army'), ('around'), ('arrive'), ('art'), ('article'), ('artist'),
    ('ask'), ('attack'), ('autumn'), ('avoid'), ('away'), ('baby'), ('back'), ('bacon'), ('badge'), ('bag'), ('bake'), ('balance'), ('ball'), ('banana'),
    ('band'), ('bank'), ('barrel'), ('base'), ('basket'), ('battle'), ('beach'), ('bean'), ('bear'), ('beauty'), ('become'), ('bed'), ('before'), ('begin'),
    ('behind'), ('believe'), ('bell'), ('below'), ('belt'), ('bench'), ('berry'), ('best'), ('better'), ('between'), ('bicycle'), ('big'), ('bird'), ('birthday'),
    ('black'), ('blanket'), ('blue'), ('board'), ('boat'), ('body'), ('bone'), ('book'), ('border'), ('bottle'), ('bottom'), ('bowl'), ('box'), ('brain'),
    ('branch'), ('brave'), ('bread'), ('break'), ('breakfast'), ('breeze'), ('brick'), ('bridge'), ('bright'), ('bring'), ('broad'), ('brother'), ('brown'), ('brush'),
    ('bucket'), ('build'), ('bundle'), ('butter'), ('button'), ('cabin'), ('cable'), ('cactus'), ('cake'), ('calm'), ('camera'), ('camp'), ('candle'), ('canvas'),
    ('captain'), ('car'), ('card'), ('care'), ('carpet'), ('carrot'), ('carry'), ('castle'), ('cat'), ('catch'), ('cattle'), ('cause'), ('celery'), ('center'),
    ('chair'), ('chalk'), ('change'), ('chapter'), ('cheese'), ('cherry'), ('chicken'), ('child'), ('circle'), ('city'), ('class'), ('clean'), ('clear'), ('climb'),
    ('clock'), ('cloud'), ('coast'), ('coffee'), ('coin'), ('cold'), ('collect'), ('color'), ('comet'), ('common'), ('copper'), ('corner'), ('cotton'), ('country'),
    ('cousin'), ('cover'), ('cradle'), ('crane'), ('cream'), ('create'), ('crystal'), ('cup'), ('curtain'), ('custom'), ('cycle'), ('daily'), ('dance'), ('danger'),
    ('dark'), ('daughter'), ('dawn'), ('day'), ('deep'), ('deer'), ('desert'), ('design'), ('desk'), ('detail'), ('diamond'), ('dinner'), ('direct'), ('doctor'),
    ('dog'), ('dollar'), ('donkey'), ('door'), ('double'), ('dragon'), ('drawer'), ('dream'), ('dress'), ('drink'), ('driver'), ('drum'), ('duck'), ('eagle'),
    ('early'), ('earth'), ('east'), ('easy'), ('echo'), ('edge'), ('effort'), ('egg'), ('eight'), ('elbow'), ('element'), ('elephant'), ('empty'), ('energy'),
    ('engine'), ('enjoy'), ('enough'), ('entry'), ('equal'), ('escape'), ('evening'), ('event'), ('exact'), ('example'), ('family'), ('famous'), ('farm'), ('father'),
    ('feather'), ('fence'), ('field'), ('figure'), ('finger'), ('finish'), ('fire'), ('fish'), ('flag'), ('flame'), ('flat'), ('flower'), ('fluid'), ('focus'),
    ('follow'), ('forest'), ('fork'), ('fossil'), ('fountain'), ('fox'), ('frame'), ('fresh'), ('friend'), ('frog'), ('fruit'), ('funny'), ('future'), ('galaxy'),
    ('garden'), ('garlic'), ('gate'), ('gentle'), ('giant'), ('ginger'), ('glass'), ('globe'), ('glove'), ('gold'), ('good'), ('grape'), ('grass'), ('gravel'),
    ('great'), ('green'), ('ground'), ('group'), ('guitar'), ('habit'), ('hammer'), ('hand'), ('happy'), ('harbor'), ('harvest'), ('hat'), ('hawk'), ('health'),
    ('heart'), ('heavy'), ('helmet'), ('hero'), ('hidden'), ('hill'), ('history'), ('hobby'), ('honey'), ('horse'), ('hotel'), ('house'), ('humble'), ('hunter'),
    ('idea'), ('island'), ('ivory'), ('jacket'), ('jaguar'), ('jelly'), ('jewel'), ('journey'), ('juice'), ('jungle'), ('kettle'), ('key'), ('kind'), ('king'),
    ('kitchen'), ('kite'), ('kitten'), ('knife'), ('label'), ('ladder'), ('lake'), ('lamp'), ('large'), ('laser'), ('lemon'), ('letter'), ('level'), ('library'),
    ('light'), ('lion'), ('liquid'), ('little'), ('lizard'), ('lobster'), ('lucky'), ('lunch'), ('magnet'), ('mango'), ('maple'), ('marble'), ('market'), ('meadow'),
    ('melon'), ('metal'), ('middle'), ('minute'), ('mirror'), ('modern'), ('moment'), ('monkey'), ('moon'), ('morning'), ('mountain'), ('mouse'), ('music'), ('narrow'),
    ('nature'), ('needle'), ('nest'), ('never'), ('night'), ('noble'), ('noodle'), ('north'), ('number'), ('ocean'), ('office'), ('olive'), ('onion'), ('orange'),
    ('orbit'), ('orchard'), ('outside'), ('oven'), ('owl'), ('paddle'), ('palace'), ('paper'), ('parent'), ('parrot'), ('party'), ('pencil'), ('pepper'), ('piano'),
    ('picnic'), ('pillow'), ('pilot'), ('planet'), ('plastic'), ('pocket'), ('poem'), ('polar'), ('pony'), ('potato'), ('powder'), ('prince'), ('puzzle'), ('quick'),
    ('quiet'), ('rabbit'), ('radio'), ('rain'), ('random'), ('rapid'), ('raven'), ('ready'), ('record'), ('river'), ('robot'), ('rocket'), ('roof'), ('rose'),
    ('round'), ('ruler'), ('saddle'), ('sailor'), ('salad'), ('salmon'), ('sand'), ('season'), ('second'), ('secret'), ('seed'), ('shadow'), ('shelf'), ('shell'),
    ('shiny'), ('silver'), ('simple'), ('sister'), ('sketch'), ('slow'), ('smile'), ('smooth'), ('snake'), ('soft'), ('soldier'), ('solid'), ('sound'), ('south'),
    ('spark'), ('spider'), ('spoon'), ('spring'), ('square'), ('squirrel'), ('stable'), ('star'), ('station'), ('stone'), ('storm'), ('story'), ('strong'), ('sugar'),
    ('summer'), ('sun'), ('sunset'), ('super'), ('swift'), ('table'), ('tiger'), ('timber'), ('toast'), ('today'), ('tomato'), ('tomorrow'), ('tower'), ('tractor'),
    ('travel'), ('treasure'), ('tree'), ('tribe'), ('truck'), ('tulip'), ('tunnel'), ('turtle'), ('twelve'), ('umbrella'), ('uncle'), ('under'), ('unique'), ('valley'),
    ('velvet'), ('village'), ('violin'), ('voice'), ('volcano'), ('wagon'), ('walnut'), ('water'), ('weather'), ('whale'), ('wheat'), ('window'), ('winter'), ('wizard'),
    ('wolf'), ('wonder'), ('wooden'), ('yellow'), ('yogurt'), ('young'), ('zebra'), ('zero')
GO
