''' <summary>
''' Wraps one string of launch parameters with no parsing or checks.
''' </summary>
Public Class RemoteSessionLauncher
    Public Property LaunchParameters() As String
End Class
