''' <summary>
''' Carries a single password string, with no other data or logic.
''' </summary>
Public Class GeneratePassword
    Public Property Password As String
End Class
