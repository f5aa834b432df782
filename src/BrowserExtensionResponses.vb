Imports System.ServiceModel

#Region "Type BrowswerExtension"

Public Class AuthSuccessResponseBrowswerExtension
  Private m_PreventSavingOfLogins As Boolean

  Public Property auth_key As String

  ''' <summary>
  ''' The value is held as a Boolean, so the setter's CBool rejects text that isn't a boolean. The
  ''' getter always returns "True" or "False", for example "true" comes back as "True".
  ''' </summary>
  Public Property PreventSavingOfLogins As String
    Get
      Return CStr(m_PreventSavingOfLogins)
    End Get
    Set(ByVal value As String)
      m_PreventSavingOfLogins = CBool(value)
    End Set
  End Property

  Public Property AutoLogoutAfterClose As String
  Public Property AutoLogoutIdle As String
  Public Property BaseColor As String
  Public Property LoginUserName As String
End Class

Public Class SuccessResponseBrowswerExtension
  Public Property success As String
End Class

#End Region
