''' <summary>
''' Permission on a password list, shaped like PasswordPermission but without the per-password
''' fields. IDs are Strings.
''' </summary>
Public Class PLPermission

    ''' <summary>
    ''' Permission and APIKey start empty, and every other property starts as Nothing.
    ''' </summary>
    Public Sub New()
        ' The constructor assigns through the property setters, which only store the value, so
        ' this is equivalent to setting the backing fields directly.
        Permission = ""
        Me.APIKey = ""
    End Sub

    Public Property PasswordListID() As String
        Get
            Return _PasswordListID
        End Get
        Set
            _PasswordListID = Value
        End Set
    End Property
    Private _PasswordListID As String

    ''' <summary>
    ''' Permission is held as free text; nothing here checks its contents.
    ''' </summary>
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
    ''' The class does not check which of the user ID, security group ID and security group name are
    ''' set, or whether they agree; all three can be filled at once.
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
    ''' Like every property in this class, APIKey passes values straight through with no validation,
    ''' so any string, including Nothing, is stored as given.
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
