''' <summary>
''' A password from any list: Password plus the list it belongs to. PasswordListID is numeric
''' here, unlike SearchPasswordsResults.
''' </summary>
Public Class PasswordsAll
    Inherits Password
    Public Property PasswordListID As Integer
    Public Property PasswordList As String
    Public Property TreePath As String
End Class
