''' <summary>
''' Data holder: HostTypeID defaults to 0 and HostType to Nothing until set.
''' </summary>
Public Class HostType

    Public Property HostTypeID As Integer
    Public Property HostType As String

End Class
