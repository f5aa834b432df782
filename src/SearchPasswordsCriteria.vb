''' <summary>
''' Gathers password search criteria as one optional String per field; unset fields stay Nothing,
''' and nothing here parses or validates them.
''' </summary>
Public Class SearchPasswordsCriteria
    Public Property Title() As String
    Public Property UserName() As String
    Public Property Description() As String
    Public Property AccountType() As String
    Public Property AccountTypeID() As String
    Public Property GenericField1() As String
    Public Property GenericField2() As String
    Public Property GenericField3() As String
    Public Property GenericField4() As String
    Public Property GenericField5() As String
    Public Property GenericField6() As String
    Public Property GenericField7() As String
    Public Property GenericField8() As String
    Public Property GenericField9() As String
    Public Property GenericField10() As String
    Public Property Notes() As String
    Public Property URL() As String
    ''' <summary>
    ''' ExpiryDate and ExpiryDateRange are plain strings, so no date format is enforced here.
    ''' </summary>
    Public Property ExpiryDate() As String
    Public Property ExpiryDateRange() As String
    ''' <summary>
    ''' This is the only property with an initializer, so a new instance starts with "AND" here and
    ''' Nothing everywhere else.
    ''' </summary>
    Public Property AndOr() As String = "AND"
    Public Property HostName() As String
    Public Property ADDomainNetBIOS() As String
    Public Property PasswordResetEnabled() As String
End Class
