' Pairs a URL with a WebUserID, carried alongside an auth_key string.
Imports Newtonsoft.Json

Public Class BEUpdateUsernameField

    Public Property auth_key() As String

    Public Property URL() As String

    Public Property WebUserID() As String

End Class
