''' <summary>
''' Holds the recipient, sender, password list and password details for a queued email, all as
''' Strings except EmailDate. EmailDate declares no type, so it is an Object.
''' </summary>
Public Class QueuedEmailPost

    Public Property Category As String
    Public Property ToEmailAddress As String
    Public Property ToFirstName As String
    Public Property PasswordList As String
    Public Property PasswordTitle As String
    Public Property PermissionType As String
    Public Property AccessExpiresAt As String
    Public Property AdditionalBodyText As String
    Public Property FromFirstName As String
    Public Property FromSurname As String
    Public Property EmailDate
    Public Property PasswordListID As String
    Public Property PasswordID As String
    Public Property ToUserID As String

End Class
