''' <summary>
''' Holds a script's integer ID, its name, its body text and its Inbuilt value as a string.
''' </summary>
Public Class ValidationScripts
    Public Property ScriptID As Integer
    Public Property ScriptName As String
    Public Property Script As String
    Public Property Inbuilt As String
End Class
