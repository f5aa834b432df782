' Configures the Web API application at startup and adds a security header to each request.
' Application_Start registers the IP and HTTPS filters, loads system settings, and sets up areas,
' routes and bundles. It then reads whether this node is passive and installs the error-rewriting
' message handler and the format mappings.
Imports System.Configuration
Imports System.Net.Http.Formatting
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.WebHost
Imports System.Web.Mvc
Imports System.Web.Routing

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Sub Application_BeginRequest()
        Dim protocol As String = Request.Url.Scheme
        If (protocol = "https") Then
            ' A max-age of 31536000 seconds tells browsers to use only HTTPS for this host for one
            ' year.
            Response.AddHeader("Strict-Transport-Security", "max-age=31536000")
        End If
    End Sub

    Public Sub Application_Start()
        Dim config As HttpConfiguration = GlobalConfiguration.Configuration
        config.Filters.Add(New AuthorizeIPAddressAttribute())
        config.Filters.Add(New CustomHttpsAttribute())

        Common.QuerySystemSettings()

        AreaRegistration.RegisterAllAreas()
        WebApiConfig.Register(GlobalConfiguration.Configuration)
        FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
        BundleConfig.RegisterBundles(System.Web.Optimization.BundleTable.Bundles)

        Dim passiveSetting As String = ConfigurationManager.AppSettings("PassiveNode").ToString.ToLower
        ' Only "false" or "active", in any letter case, make the node active; any other value
        ' marks it passive.
        If passiveSetting = "false" Or passiveSetting = "active" Then
            Common.PassiveNode = False
        Else
            Common.PassiveNode = True
        End If

        GlobalConfiguration.Configuration.MessageHandlers.Add(New CustomModifyingErrorMessageDelegatingHandler())

        ' With no XML media types left, content negotiation falls back to JSON, and a query string
        ' of format=json selects JSON explicitly.
        GlobalConfiguration.Configuration.Formatters.XmlFormatter.SupportedMediaTypes.Clear()
        GlobalConfiguration.Configuration.Formatters.JsonFormatter.MediaTypeMappings.Add(New QueryStringMapping("format", "json", "application/json"))
        GlobalConfiguration.Configuration.Formatters.XmlFormatter.MediaTypeMappings.Add(New QueryStringMapping("format", "xml", "text/xml"))

    End Sub
End Class
