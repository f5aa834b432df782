''' <summary>
''' An audit row posted for storing. The IDs are text, and "0" or "" stores NULL.
''' </summary>
Public Class AuditingPost
    Public Property AuditDate As DateTime
    Public Property UserID As String
    Public Property FirstName As String
    Public Property Surname As String
    Public Property Activity As String
    Public Property Description As String
    Public Property IPAddress As String
    Public Property PasswordListID As String
    Public Property PasswordID As String
    Public Property Platform As String
    Public Property HostID As String
End Class
