''' <summary>
''' Pairs an auth key with a password ID, a URL and a logging flag.
''' </summary>
Public Class BAEAuthKeyAndPasswordID
    Public Property auth_key As String
    Public Property PasswordID As String
    Public Property IsLogPassword As Boolean
    Public Property URL As String
End Class
