Public Class APIKey

    Private _APIKey As String

    Public Property PasswordListID() As Integer

    Public Property PasswordList() As String

    Public Property Description() As String

    Public Property TreePath() As String

    Public Property Folder() As Boolean

    ''' <summary>
    ''' APIKey reads and writes the private _APIKey field. It is the only property with its own backing
    ''' field.
    ''' </summary>
    Public Property APIKey() As String
        Get
            Return _APIKey
        End Get
        Set(value As String)
            _APIKey = value
        End Set
    End Property

    ''' <summary>
    ''' Permission flags are strings, unlike the Boolean Folder, so callers must agree on the text
    ''' values.
    ''' </summary>
    Public Property RetrievePasswords() As String

    Public Property UpdatePasswords() As String

    Public Property AddPasswords() As String

    Public Property RetrieveHistory() As String

    Public Property ReturnBlankPasswords() As String

    Public Property ReturnBlankPasswordsGenericFields() As String

    Public Property HashRequired() As String

    Public Property ReasonRequired() As String

    Public Property AllowedIPRanges() As String

End Class
