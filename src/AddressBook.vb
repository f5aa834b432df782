''' <summary>
''' An address book entry as the API returns it. GlobalContact is the text of the stored flag.
''' </summary>
Public Class AddressBook
    Public Property AddressBookID As String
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
    Public Property PassPhrase As String
    Public Property GlobalContact As String
End Class
