''' <summary>
''' A folder as the API returns it. From GetFolders, TreePath ends with the folder's own name; from
''' Post it is the path of the folders that hold it (QueryPasswordListPath), so "\" at the root.
''' </summary>
Public Class Folder
    Public Property FolderID As String
    Public Property FolderName As String
    Public Property Description As String
    Public Property TreePath As String
End Class
