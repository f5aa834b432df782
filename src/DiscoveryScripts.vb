''' <summary>
''' Holds a script's numeric ID, its name and its text as settable properties.
''' </summary>
Public Class DiscoveryScripts
    Public Property ScriptID() As Integer
    Public Property ScriptName() As String
    Public Property Script() As String
End Class
