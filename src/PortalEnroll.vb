''' <summary>
''' Holds one user's enrollment data as plain strings with no validation: a user ID, five further
''' account identifiers, an e-mail address and two request-only values.
''' </summary>
Public Class PortalEnroll

    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set
            _UserID = Value
        End Set
    End Property
    Private _UserID As String

    ''' <summary>
    ''' The five account identifier properties are independent of each other. Any of them may stay
    ''' Nothing, because nothing here requires one to be set.
    ''' </summary>
    Public Property RADIUSUserName() As String
        Get
            Return _RADIUSUserName
        End Get
        Set
            _RADIUSUserName = Value
        End Set
    End Property
    Private _RADIUSUserName As String

    Public Property SecurIDUserID() As String
        Get
            Return _SecurIDUserID
        End Get
        Set
            _SecurIDUserID = Value
        End Set
    End Property
    Private _SecurIDUserID As String

    Public Property AuthAnvilUsername() As String
        Get
            Return _AuthAnvilUsername
        End Get
        Set
            _AuthAnvilUsername = Value
        End Set
    End Property
    Private _AuthAnvilUsername As String

    Public Property DuoUserName() As String
        Get
            Return _DuoUserName
        End Get
        Set
            _DuoUserName = Value
        End Set
    End Property
    Private _DuoUserName As String

    Public Property SafeNetUserName() As String
        Get
            Return _SafeNetUserName
        End Get
        Set
            _SafeNetUserName = Value
        End Set
    End Property
    Private _SafeNetUserName As String

    ''' <summary>
    ''' No format check is made on the address, so any string, empty or Nothing, is stored as given.
    ''' </summary>
    Public Property TempPinCodeEmailAddress() As String
        Get
            Return _TempPinCodeEmailAddress
        End Get
        Set
            _TempPinCodeEmailAddress = Value
        End Set
    End Property
    Private _TempPinCodeEmailAddress As String

    ''' <summary>
    ''' Because PINNumber is a String, leading zeros survive. Nothing here checks its length or that
    ''' it holds only digits.
    ''' </summary>
    Public Property PINNumber() As String 'Not in the database - for API access only
        Get
            Return _PINNumber
        End Get
        Set
            _PINNumber = Value
        End Set
    End Property
    Private _PINNumber As String

    Public Property APIKey() As String 'Not in the database - for API access only
        Get
            Return _APIKey
        End Get
        Set
            _APIKey = Value
        End Set
    End Property
    Private _APIKey As String

End Class
