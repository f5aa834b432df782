''' <summary>
''' Holds a single key value as a String, with no checks.
''' </summary>
Public Class PrivateKey

    Public Property Key As String

End Class
