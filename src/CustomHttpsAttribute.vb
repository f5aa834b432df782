' Web API action filter that answers non-HTTPS requests with 403 Forbidden when
' SystemSettings.ForceSSL equals "True".
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters


Public Class CustomHttpsAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(actionContext As HttpActionContext)

        ' ForceSSL must match "True" exactly, case included, while the scheme check ignores case.
        If SystemSettings.ForceSSL = "True" AndAlso
          Not String.Equals(actionContext.Request.RequestUri.Scheme, "https",
                            StringComparison.OrdinalIgnoreCase) Then

            ' Assigning Response here stops the action from running.
            actionContext.Response = New HttpResponseMessage(HttpStatusCode.Forbidden) With {
            .Content = New StringContent("HTTPS Required")
        }
        End If
    End Sub
End Class
