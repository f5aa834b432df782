' Plain data holders for the API. CodePage pairs a code page identifier with its description.
' JsonResponse carries a success flag, a message and a return flag, and each of its properties
' simply reads and writes its own private field with no checks.
Imports System.Web

Public Class CodePage
    Private _CodePage As String
    Private _Description As String
    Public Property CodePage() As String
        Get
            Return _CodePage
        End Get
        Set(value As String)
            _CodePage = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' Both values are assigned through the public properties, so the object is complete once it is
    ''' built; there is no parameterless constructor.
    ''' </summary>
    Public Sub New(NewCodePage As String, NewDescription As String)
        Me.CodePage = NewCodePage
        Me.Description = NewDescription
    End Sub
End Class

Public Class JsonResponse
    Public Property Success() As Boolean
        Get
            Return m_Success
        End Get
        Set(value As Boolean)
            m_Success = value
        End Set
    End Property
    Private m_Success As Boolean
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(value As String)
            m_Message = value
        End Set
    End Property
    Private m_Message As String

    Public Property ReturnFlag() As String
        Get
            Return m_ReturnFlag
        End Get
        Set(value As String)
            m_ReturnFlag = value
        End Set
    End Property
    Private m_ReturnFlag As String

End Class
