''' <summary>
''' Holds an account type's ID and name; the name is kept in a private backing field.
''' </summary>
Public Class AccountType
    Private _AccountType As String

    Public Property AccountTypeID As String

    Public Property AccountType As String
        Get
            Return _AccountType
        End Get
        Set(value As String)
            _AccountType = value
        End Set
    End Property
End Class
