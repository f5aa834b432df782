''' <summary>
''' Pairs an Integer Value with a Date and separate text month, day and time values.
''' </summary>
Public Class RemoteSessionChart
    Public Property Interval() As Date
    Public Property MonthValue() As String
    Public Property DayValue() As String
    Public Property TimeValue() As String
    Public Property Value() As Integer
End Class
