''' <summary>
''' Holds two text values, an ID and a name, with no logic of its own.
''' </summary>
Public Class DocumentProperties
    Public Property DocumentID As String
    Public Property DocumentName As String
End Class
