''' <summary>
''' Holds a message's sender, recipient, text and linked password IDs as settable properties.
''' </summary>
Public Class SelfDestructMessage
    Public Property SelfDestructID() As Integer
    Public Property FromUserID() As String
    Public Property FromFirstName() As String
    Public Property FromSurname() As String
    Public Property ToEmailAddress() As String
    Public Property Message() As String
    Public Property PasswordID() As String
    Public Property PasswordListID() As String
    Public Property FromEmailAddress() As String
    ''' <summary>
    ''' NoViews is a String, not a number, and nothing here counts or limits it.
    ''' </summary>
    Public Property NoViews() As String
End Class
