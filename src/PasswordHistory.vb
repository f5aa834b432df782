''' <summary>
''' One history entry of a password. DateChanged is text in the site culture's general date and
''' time format, ExpiryDate in its short date format.
''' </summary>
Public Class PasswordHistory

    Public Property PasswordHistoryID As Integer
    Public Property PasswordID As Integer
    Public Property PasswordList As String
    Public Property Title As String
    Public Property UserName As String
    Public Property Description As String
    Public Property GenericField1 As String
    Public Property GenericField2 As String
    Public Property GenericField3 As String
    Public Property GenericField4 As String
    Public Property GenericField5 As String
    Public Property GenericField6 As String
    Public Property GenericField7 As String
    Public Property GenericField8 As String
    Public Property GenericField9 As String
    Public Property GenericField10 As String
    Public Property AccountTypeID As Integer
    Public Property AccountType As String
    Public Property Notes As String
    Public Property URL As String
    Public Property Password As String
    Public Property ExpiryDate As String
    Public Property DateChanged As String
    Public Property UserID As String
    Public Property FirstName As String
    Public Property Surname As String

End Class
