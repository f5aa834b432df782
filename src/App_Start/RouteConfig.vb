Imports System.Web.Mvc
Imports System.Web.Routing

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Requests for .axd handler resources bypass MVC routing entirely.
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        ' A bare request maps to Home/Index, and id may be omitted.
        routes.MapRoute(
            name:="Default",
            url:="{controller}/{action}/{id}",
            defaults:=New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}
        )
    End Sub
End Module
