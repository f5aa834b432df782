''' <summary>
''' Holds four text values for one password entry, including its current and new password.
''' </summary>
Public Class PasswordQueued
    Public Property PasswordID As String
    Public Property Status As String
    Public Property CurrentPassword As String
    Public Property NewPassword As String
End Class
