''' <summary>
''' Holds one URL string per instance, so a list of URLs needs many instances.
''' </summary>
Public Class BEIgnoredURLs
    Public Property URL As String
End Class
