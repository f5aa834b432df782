''' <summary>
''' Pairs an auth key with one URL; both are plain strings with no checks.
''' </summary>
Public Class BEAddIgnoredURL
    Public Property auth_key As String
    Public Property URL As String
End Class
