''' <summary>
''' The key travels in the body, like the other posted models.
''' </summary>
Public Class AddressBookPost
    Public Property FirstName As String
    Public Property Surname As String
    Public Property EmailAddress As String
    Public Property Company As String
    Public Property BusinessPhone As String
    Public Property PersonalPhone As String
    Public Property Street As String
    Public Property City As String
    Public Property State As String
    Public Property Zipcode As String
    Public Property Country As String
    Public Property Notes As String
    Public Property Passphrase As String
    Public Property APIKey As String
End Class
