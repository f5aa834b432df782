''' <summary>
''' Holds a browser extension URL and a build number, both kept as strings.
''' </summary>
Public Class BEAuthenticate
    Public Property BrowserExtensionURL As String
    Public Property BuildNo As String
End Class
