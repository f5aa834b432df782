''' <summary>
''' Holds one API key type value as a plain, unchecked String.
''' </summary>
Public Class RDMAPIKeyType

    Public Property APIKeyType As String

End Class
