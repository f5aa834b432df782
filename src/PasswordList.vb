''' <summary>
''' Newtonsoft.Json maps each property by its exact name, so renaming any property
''' changes the JSON field clients send or receive.
''' </summary>
Public Class PasswordList
    ''' <summary>
    ''' Properties declared with no access modifier are Public, so Newtonsoft.Json reads and writes
    ''' every property in this class.
    ''' </summary>
    Property PasswordListID As Integer
    Property PasswordList As String
    Property Description As String
    Property ImageFileName As String
    Property Guide As String
    ''' <summary>
    ''' Newtonsoft.Json leaves a property at its default when its field is missing from incoming
    ''' JSON, so a Boolean such as this one stays False.
    ''' </summary>
    Property AllowExport As Boolean
    Property PrivatePasswordList As Boolean
    Property NoApprovers As String
    Property DisableNotifications As Boolean
    Property TimeBasedAccessRequired As Boolean
    Property PasswordStrengthPolicyID As Integer
    Property PasswordGeneratorID As Integer
    ''' <summary>
    ''' A String property whose field is absent stays Nothing, not an empty string.
    ''' </summary>
    Property CodePage As String
    Property PreventPasswordReuse As Integer
    Property AuthenticationType As String
    Property AuthenticationPerSession As Boolean
    Property PreventExpiryDateModification As Boolean
    Property SetExpiryDate As Integer
    Property ResetExpiryDate As Integer
    Property PreventDragDrop As Boolean
    Property PreventBadPasswordUse As Boolean
    Property ProvideAccessReason As Boolean
    Property TreePath As String
    Property TotalPasswords As Integer
    Property GeneratorName As String
    Property PolicyName As String
    Property PasswordResetEnabled As Boolean
    Property ForcePasswordGenerator As Boolean
    Property HidePasswords As Boolean
    Property ShowGuide As Boolean
    Property EnablePasswordResetSchedule As Boolean
    Property PasswordResetSchedule As String
    Property AddDaysToExpiryDate As Integer
    ''' <summary>
    ''' An Integer property whose field is omitted reads 0, so a 0 here looks the same as a missing
    ''' value.
    ''' </summary>
    Property SiteID As Integer
    Property SiteLocation As String
    Property OneTimePasswords As Boolean
End Class
