''' <summary>
''' Holds one script's ID, name and text; Inbuilt is a String, not Boolean.
''' </summary>
Public Class Scripts
    Public Property ScriptID() As Integer
    Public Property ScriptName() As String
    Public Property Script() As String
    Public Property Inbuilt() As String
End Class
