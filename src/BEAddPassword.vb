''' <summary>
''' Carries an auth key and the fields of one password entry. Every property is a string, including
''' the list and web IDs, so any number conversion is left to callers.
''' </summary>
Public Class BEAddPassword
    Public Property auth_key As String
    Public Property PasswordListID As String
    Public Property PasswordList As String
    Public Property Title As String
    Public Property UserName As String
    Public Property Description As String
    Public Property URL As String
    Public Property Password As String
    Public Property WebUser_ID As String
    Public Property WebPassword_ID As String
    Public Property WebsiteFavicon As String

End Class
