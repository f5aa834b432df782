''' <summary>
''' Holds the values for a password record that is identified by PasswordID instead of a list ID. It
''' has the same properties as PasswordPost except for AccountType. It only carries data: nothing
''' validates or converts the values. Dates, flags, schedules, day counts and IDs are all stored as
''' plain Strings whose format depends on the caller. The two generate options and
''' ValidatewithPrivAccount are the only Booleans and begin as False, while any string left unset is
''' Nothing.
''' </summary>
Public Class PasswordPut

    Public Property PasswordID As String
    Public Property Title As String
    Public Property UserName As String
    Public Property Description As String
    Public Property GenericField1 As String
    Public Property GenericField2 As String
    Public Property GenericField3 As String
    Public Property GenericField4 As String
    Public Property GenericField5 As String
    Public Property GenericField6 As String
    Public Property GenericField7 As String
    Public Property GenericField8 As String
    Public Property GenericField9 As String
    Public Property GenericField10 As String
    Public Property AccountTypeID As String
    Public Property Notes As String
    Public Property URL As String
    Public Property Password As String
    Public Property ExpiryDate As String
    Public Property AllowExport As String
    Public Property APIKey As String
    Public Property GeneratePassword As Boolean
    Public Property GenerateGenFieldPassword As Boolean
    Public Property PasswordResetEnabled As String
    Public Property EnablePasswordResetSchedule As String
    Public Property PasswordResetSchedule As String
    Public Property AddDaysToExpiryDate As String
    Public Property ScriptID As String
    Public Property ValidationScriptID As String
    Public Property HeartbeatEnabled As String
    Public Property HeartbeatSchedule As String
    Public Property PrivilegedAccountID As String
    Public Property HostName As String
    Public Property ADDomainNetBIOS As String
    Public Property ValidatewithPrivAccount As Boolean = False
    Public Property WebUser_ID As String
    Public Property WebPassword_ID As String

End Class
