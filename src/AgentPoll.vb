''' <summary>
''' Groups the settings returned by an agent poll and has no logic of its own. Most values are
''' strings, including timeouts, the packet size and the build numbers. Poll frequency is an
''' integer, and the maintenance and table-refresh switches are booleans.
''' </summary>
Public Class AgentPoll
    Public Property SubscriptionActive As String
    Public Property InMaintenanceMode As Boolean
    Public Property BuildNo As String
    Public Property PollFrequency As Integer
    Public Property RefreshTables As Boolean
    ''' <summary>
    ''' Maintenance start and finish are plain text, so any parsing into times happens in whichever
    ''' code reads them.
    ''' </summary>
    Public Property MaintenanceStart As String
    Public Property MaintenanceFinish As String
    Public Property OpenTimeout As String
    Public Property OperationTimeout As String
    Public Property ODPNETFolder As String
    Public Property HBPingRequests As String
    Public Property PingPacketSize As String
    Public Property HBPingTimeout As String
    Public Property HBOpenPortTimeout As String
    Public Property GatewayURL As String
    Public Property AgentUpgradeBuildNo As String

End Class
