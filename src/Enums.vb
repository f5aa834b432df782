' The three values below are passed to Common.AddAuditing as its Platform argument. Every other
' Web API audit call passes the literal 2 there, so each of them is 2.

Public Class SystemEnums
    Public Enum LogType
        WebAPI = 2
    End Enum
End Class

Public Class PasswordstateEnums
    Public Enum AuditActivity
        RunReport = 2
    End Enum
End Class

Public Enum SearchTypeEnum
    PasswordListID = 2
End Enum
