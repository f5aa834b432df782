''' <summary>
''' Defines two data-only types. PasswordListPath is a small record of a list's ID, name and parent
''' ID. PasswordListPost gathers the values for a list along with settings and permission source
''' IDs, with all IDs stored as String.
''' </summary>
Public Class PasswordListPath
    ''' <summary>
    ''' These are public fields, not properties, so code that reflects only over properties will not
    ''' see them.
    ''' </summary>
    Public PasswordListID As Integer
    Public PasswordList As String
    Public ParentListID As Integer
End Class

Public Class PasswordListPost
    Public Property PasswordList As String
    Public Property Description As String
    Public Property PrivatePasswordList As Boolean = False
    Public Property CopySettingsFromPasswordListID As String
    Public Property CopySettingsFromTemplateID As String
    Public Property LinkToTemplate As Boolean = False
    Public Property CopyPermissionsFromPasswordListID As String
    Public Property CopyPermissionsFromTemplateID As String
    Public Property ApplyPermissionsForUserID As String
    Public Property ApplyPermissionsForSecurityGroupID As String
    Public Property ApplyPermissionsForSecurityGroupName As String
    Public Property Permission As String = ""
    ''' <summary>
    ''' This starts as the text "0", while the matching IDs in PasswordListPath are Integers.
    ''' </summary>
    Public Property NestUnderFolderID As String = "0"
    Public Property APIKey As String
    Public Property SiteID As String
    Public Property Guide As String
    Public Property ImageFileName As String
End Class
