''' <summary>
''' One password record as the API returns it. ExpiryDate and date-type generic fields are text
''' in the site culture's short date format, or "" when empty.
''' </summary>
Public Class Password

    Public Property PasswordID As Integer
    Public Property Title As String
    Public Property Domain As String
    Public Property HostName As String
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
    Public Property Notes As String
    Public Property URL As String
    Public Property Password As String
    Public Property ExpiryDate As String
    Public Property AllowExport As Boolean
    Public Property AccountType As String

End Class
