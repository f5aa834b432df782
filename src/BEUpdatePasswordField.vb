' Pairs a URL with a WebPasswordID, carried alongside an auth_key string.
Imports Newtonsoft.Json

Public Class BEUpdatePasswordField

    Public Property auth_key() As String

    Public Property URL() As String

    Public Property WebPasswordID() As String

End Class
