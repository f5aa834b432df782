''' <summary>
''' Discovery agent results. Every field, even elapsed time, is a string.
''' </summary>
Public Class AgentPostResults

    Public Property EncryptedData() As String

    Public Property ElapsedTime() As String

    Public Property DiscoveryJobID() As String

End Class
