' Groups an auth_key with a URL and its WebsiteFavIcon text value.
Imports Newtonsoft.Json

Public Class BEUpdateFavicon

    Public Property auth_key() As String

    Public Property WebsiteFavIcon() As String

    Public Property URL() As String

End Class
