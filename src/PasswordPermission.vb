''' <summary>
''' Carries one password permission request as string properties. Every ID, including PasswordID and
''' PasswordListID, is kept as a String rather than a number, so callers must parse or compare them
''' as text.
''' </summary>
Public Class PasswordPermission

    ''' <summary>
    ''' Permission and APIKey start as empty strings, so callers can read or concatenate them
    ''' straight after construction. Every other string property stays Nothing until it is set.
    ''' </summary>
    Public Sub New()
        Permission = ""
        Me.APIKey = ""
    End Sub

    Public Property PasswordID() As String
        Get
            Return _PasswordID
        End Get
        Set
            _PasswordID = Value
        End Set
    End Property
    Private _PasswordID As String

    Public Property PasswordListID() As String
        Get
            Return _PasswordListID
        End Get
        Set
            _PasswordListID = Value
        End Set
    End Property
    Private _PasswordListID As String

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set
            _Title = Value
        End Set
    End Property
    Private _Title As String

    Public Property PasswordList() As String
        Get
            Return _PasswordList
        End Get
        Set
            _PasswordList = Value
        End Set
    End Property
    Private _PasswordList As String

    Public Property Permission() As String
        Get
            Return _Permission
        End Get
        Set
            _Permission = Value
        End Set
    End Property
    Private _Permission As String

    ''' <summary>
    ''' The three ApplyPermissionsFor properties are independent. Nothing here requires that only
    ''' one of the user ID, group ID or group name be filled in, so the consumer decides which one
    ''' wins.
    ''' </summary>
    Public Property ApplyPermissionsForUserID() As String
        Get
            Return _ApplyPermissionsForUserID
        End Get
        Set
            _ApplyPermissionsForUserID = Value
        End Set
    End Property
    Private _ApplyPermissionsForUserID As String

    Public Property ApplyPermissionsForSecurityGroupID() As String
        Get
            Return _ApplyPermissionsForSecurityGroupID
        End Get
        Set
            _ApplyPermissionsForSecurityGroupID = Value
        End Set
    End Property
    Private _ApplyPermissionsForSecurityGroupID As String

    Public Property ApplyPermissionsForSecurityGroupName() As String
        Get
            Return _ApplyPermissionsForSecurityGroupName
        End Get
        Set
            _ApplyPermissionsForSecurityGroupName = Value
        End Set
    End Property
    Private _ApplyPermissionsForSecurityGroupName As String

    ''' <summary>
    ''' APIKey is a plain string with no check on length or format. An empty value is the state a
    ''' new object starts in.
    ''' </summary>
    Public Property APIKey() As String
        Get
            Return _APIKey
        End Get
        Set
            _APIKey = Value
        End Set
    End Property
    Private _APIKey As String

End Class
