Imports System.Web.Http

Public Module WebApiConfig
    ''' <summary>
    ''' Routes are tried in the order added, and the controller constraint is an anchored pattern,
    ''' so only the listed controllers take an action segment.
    ''' </summary>
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Controllers whose actions are named (ActionName) take the action from the URL, e.g.
        ' api/RemoteAgent/AgentPoll?id=..., api/Document/Password/5, api/WebCharts/TopActivity/1.
        config.Routes.MapHttpRoute(
            name:="ActionApi",
            routeTemplate:="api/{controller}/{action}/{id}",
            defaults:=New With {.id = RouteParameter.Optional},
            constraints:=New With {.controller = "Document|GatewayMaintenance|HighAvailability|PortalSecurityGroups|RemoteAgent|RemoteAgentDiscovery|RemoteAgentHeartbeat|RemoteAgentResets|WebCharts"}
        )
        ' Every other controller lands here, and Web API chooses its action from the HTTP method.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
    End Sub
End Module
