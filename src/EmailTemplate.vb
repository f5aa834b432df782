''' <summary>
''' Holds an email's subject and body as two settable text properties.
''' </summary>
Public Class EmailTemplate
    Public Property EmailSubject As String
    Public Property EmailBody As String
End Class
