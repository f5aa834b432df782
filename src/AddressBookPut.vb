''' <summary>
''' Update request: AddressBookPost plus the ID of the entry to change.
''' </summary>
Public Class AddressBookPut
    Inherits AddressBookPost
    Public Property AddressBookID As String
End Class
