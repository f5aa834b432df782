' Holds an auth_key plus four string settings; BEPasswordGeneratorList embeds one as its
' BEUpdatePreferences property.
Imports Newtonsoft.Json

Public Class BEUpdatePreferences

    Public Property auth_key() As String

    Public Property BEAutoFill() As String

    Public Property BEEnableIconOverlay() As String

    Public Property BEDefaultPasswordList() As String

    Public Property BEDefaultPasswordGenerator() As String

End Class
