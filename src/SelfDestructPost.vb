''' <summary>
''' Bundles a passphrase, expiry, sender and recipient details, message and email text, and an API
''' key into one object. Every property is a string, including the expiry time, the view count and
''' the IDs.
''' </summary>
Public Class SelfDestructPost
    Public Property Passphrase As String
    Public Property ExpiresAt As String
    Public Property FromUserID As String
    Public Property FromFirstName As String
    Public Property FromSurname As String
    Public Property FromEmailAddress As String
    Public Property ToEmailAddress As String
    Public Property PasswordID As String
    Public Property Reason As String
    ''' <summary>
    ''' NoViews is text rather than a number, so any count parsing or range check is done by the
    ''' code that reads it.
    ''' </summary>
    Public Property NoViews As String
    Public Property APIKey As String
    Public Property PrefixMessageContent As String
    Public Property Message As String
    Public Property AppendMessageContent As String
    Public Property EmailSubject As String
    Public Property EmailBody As String
    Public Property ToFirstName As String

End Class
