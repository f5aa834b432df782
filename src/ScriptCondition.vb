''' <summary>
''' Links a results match and a results type to a script through its integer ScriptID.
''' </summary>
Public Class ScriptCondition
    Public Property ScriptConditionID As Integer
    Public Property ResultsMatch As String
    Public Property ResultsType As String
    Public Property ScriptID As Integer
End Class
