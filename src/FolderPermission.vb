''' <summary>
''' Carries one folder permission request as string properties; Permission and APIKey start as empty
''' strings, and every other property stays Nothing until assigned.
''' </summary>
Public Class FolderPermission

    Public Property FolderID As String
    Public Property Permission As String = ""
    Public Property ApplyPermissionsForUserID As String
    Public Property ApplyPermissionsForSecurityGroupID As String
    Public Property ApplyPermissionsForSecurityGroupName As String
    Public Property FolderName As String
    Property PropagatePermissions As String
    Public Property APIKey As String = ""

End Class
