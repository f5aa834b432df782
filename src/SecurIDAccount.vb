''' <summary>
''' Pairs a user name with a passcode, both held as plain strings.
''' </summary>
Public Class SecurIDAccount
    Public Property UserName() As String
    Public Property Passcode() As String
End Class
