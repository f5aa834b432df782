''' <summary>
''' A folder as the API returns it. TreePath ends with the folder's own name.
''' </summary>
Public Class Folder
    Public Property FolderID As String
    Public Property FolderName As String
    Public Property Description As String
    Public Property TreePath As String
End Class
