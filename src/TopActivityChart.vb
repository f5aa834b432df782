''' <summary>
''' Carries one user's ID and name with an integer value, without behaviour.
''' </summary>
Public Class TopActivityChart
    Public Property UserID As String
    Public Property FirstName As String
    Public Property Surname As String
    Public Property Value As Integer
End Class
