''' <summary>
''' Describes a security group with an integer ID plus string name, description, AD group, NetBIOS
''' domain and object SID.
''' </summary>
Public Class SecurityGroup
    Public Property SecurityGroupID As Integer
    Public Property SecurityGroupName As String
    Public Property Description As String
    Public Property ADSecurityGroup As String
    Public Property ADDomainNetBIOS As String
    Public Property ObjectSID As String

End Class
