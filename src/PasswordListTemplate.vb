''' <summary>
''' Carries one template's integer ID, a list string and an Inbuilt flag as plain get/set properties
''' with no validation. Until set, the Integer is 0, the Boolean is False and the string is Nothing.
''' </summary>
Public Class PasswordListTemplate

    Public Property PasswordListTemplateID() As Integer
        Get
            Return _PasswordListTemplateID
        End Get
        Set
            _PasswordListTemplateID = Value
        End Set
    End Property
    Private _PasswordListTemplateID As Integer

    Public Property PasswordList() As String
        Get
            Return _PasswordList
        End Get
        Set
            _PasswordList = Value
        End Set
    End Property
    Private _PasswordList As String

    Public Property Inbuilt() As Boolean
        Get
            Return _Inbuilt
        End Get
        Set
            _Inbuilt = Value
        End Set
    End Property
    Private _Inbuilt As Boolean

End Class
