''' <summary>
''' Holds a password list's details as settable properties; CustomImage is a raw byte array with no
''' size check.
''' </summary>
Public Class RDMPasswordList
    Public Property PasswordListID() As Integer
    Public Property PasswordList() As String
    Public Property Description() As String
    Public Property ImageFileName() As String
    Public Property TreePath() As String
    Public Property CustomImage() As Byte()
End Class
