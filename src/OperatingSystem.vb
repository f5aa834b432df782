''' <summary>
''' Holds one entry of plain data: an integer ID, a text name, an integer host-type ID and a text
''' attribute.
''' </summary>
Public Class OperatingSystem
    Public Property OperatingSystemID As Integer
    Public Property OperatingSystem As String
    Public Property HostTypeID As Integer
    Public Property ADAttribute As String
End Class
