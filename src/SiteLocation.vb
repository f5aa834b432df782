' Keeps site settings in shared properties visible across the application.
Imports System.Web

Public Class SiteLocation

    Public Shared Property SiteID As String
    ''' <summary>
    ''' Defaults to an empty array rather than Nothing.
    ''' </summary>
    Public Shared Property EncryptionKey() As Byte() = {}
    Public Shared Property AllowedIPRanges As String

End Class
