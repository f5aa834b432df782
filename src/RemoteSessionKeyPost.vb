''' <summary>
''' Groups a password ID, user ID and API key, all as strings.
''' </summary>
Public Class RemoteSessionKeyPost
    Public Property PasswordID() As String
    Public Property UserID() As String
    Public Property APIKey() As String
End Class
