''' <summary>
''' Wraps a single auth key string, with no validation or default value.
''' </summary>
Public Class BEAuthKey
    Public Property auth_key As String
End Class
