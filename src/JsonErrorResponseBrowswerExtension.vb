''' <summary>
''' Holds one error message, serialized under the bracket-escaped property name error.
''' </summary>
Public Class JsonErrorResponseBrowswerExtension
  Public Property [error] As String
End Class
