''' <summary>
''' Holds one file name as a string with no checking; it is Nothing until set.
''' </summary>
Public Class RecordedSession

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set
            _FileName = Value
        End Set
    End Property
    Private _FileName As String

End Class
