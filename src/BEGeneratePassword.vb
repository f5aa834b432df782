Public Class BEGeneratePassword

    Public Property auth_key() As String

    ''' <summary>
    ''' The name starts lowercase, but Json.NET binds request properties case-insensitively by
    ''' default.
    ''' </summary>
    Public Property passwordGeneratorID() As String

End Class
