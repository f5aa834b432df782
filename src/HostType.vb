''' <summary>
''' Data holder: HostTypeID defaults to 0 and dc to Nothing until set.
''' </summary>
Public Class HostType

    Public Property HostTypeID As Integer
    Public Property dc As String

End Class
