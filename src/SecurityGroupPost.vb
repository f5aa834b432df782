''' <summary>
''' Carries a group's name, description and NetBIOS domain with an API key, but no group ID.
''' </summary>
Public Class SecurityGroupPost
    Public Property APIKey As String
    Public Property SecurityGroupName As String
    Public Property Description As String
    Public Property ADDomainNetBIOS As String
End Class
