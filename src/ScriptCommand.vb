''' <summary>
''' Holds one command step as plain properties: the command text, an expected-output string, a
''' comment, and two integers for its script and position. Nothing here enforces uniqueness or
''' ordering of OrderIndex within a ScriptID, so sorting is left to the code that reads these
''' objects.
''' </summary>
Public Class ScriptCommand

    Public Property ScriptCommandID() As Integer
        Get
            Return _ScriptCommandID
        End Get
        Set
            _ScriptCommandID = Value
        End Set
    End Property
    Private _ScriptCommandID As Integer

    Public Property Command() As String
        Get
            Return _Command
        End Get
        Set
            _Command = Value
        End Set
    End Property
    Private _Command As String

    ''' <summary>
    ''' WaitForOutput is typed as String, not Boolean, so callers compare its text. It is Nothing
    ''' until set.
    ''' </summary>
    Public Property WaitForOutput() As String
        Get
            Return _WaitForOutput
        End Get
        Set
            _WaitForOutput = Value
        End Set
    End Property
    Private _WaitForOutput As String

    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set
            _Comment = Value
        End Set
    End Property
    Private _Comment As String

    Public Property ScriptID() As Integer
        Get
            Return _ScriptID
        End Get
        Set
            _ScriptID = Value
        End Set
    End Property
    Private _ScriptID As Integer

    Public Property OrderIndex() As Integer
        Get
            Return _OrderIndex
        End Get
        Set
            _OrderIndex = Value
        End Set
    End Property
    Private _OrderIndex As Integer

End Class
