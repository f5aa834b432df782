''' <summary>
''' Carries four fields of a password record: ID, title, user name and description.
''' </summary>
Public Class RDMPassword
    Public Property PasswordID() As Integer
    Public Property Title() As String
    Public Property UserName() As String
    Public Property Description() As String
End Class
