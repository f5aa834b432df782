''' <summary>
''' Pairs a text strength category with an integer value, both freely settable.
''' </summary>
Public Class PasswordStrengthChart
    Public Property StrengthType As String
    Public Property Value As Integer
End Class
