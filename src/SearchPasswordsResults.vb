''' <summary>
''' Adds PasswordListID and PasswordList strings to everything inherited from Password.
''' </summary>
Public Class SearchPasswordsResults
    Inherits Password
    Public Property PasswordListID() As String
    Public Property PasswordList() As String
End Class
