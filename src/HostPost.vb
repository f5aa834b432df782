''' <summary>
''' Carries a flat set of host values as one object with no methods, so any checks on them fall to
''' the code that fills or reads it. Ports, addresses and IDs are all kept as String, and only two
''' Boolean properties have set starting values: VirtualMachine is True and SessionRecording is
''' False until a caller changes them.
''' </summary>
Public Class HostPost
    Public Property HostName As String
    Public Property HostType As String
    Public Property OperatingSystem As String
    Public Property DatabaseServerType As String
    Public Property SQLInstanceName As String
    Public Property DatabasePortNumber As String
    Public Property RemoteConnectionType As String
    Public Property RemoteConnectionPortNumber As String
    Public Property RemoteConnectionParameters As String
    Public Property Tag As String
    Public Property SiteID As String
    Public Property InternalIP As String
    Public Property ExternalIP As String
    Public Property MACAddress As String
    Public Property VirtualMachine As Boolean = True
    Public Property VirtualMachineType As String
    Public Property Notes As String
    Public Property Title As String
    Public Property APIKey As String
    Public Property SessionRecording As Boolean = False
End Class
