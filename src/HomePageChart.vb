''' <summary>
''' ChartUsersVsEnrolled plus MonthInteger, the month number that the auditing charts match
''' query rows on.
''' </summary>
Public Class HomePageChart
    Inherits ChartUsersVsEnrolled
    Public Property MonthInteger As Integer
End Class
