Imports System.Web.Mvc

Public Module FilterConfig
    Public Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        ' Applies HandleErrorAttribute globally, so unhandled MVC action exceptions get MVC's
        ' error handling.
        filters.Add(New HandleErrorAttribute())
    End Sub
End Module
