' Post-processes every Web API response once the rest of the pipeline has finished. When the
' response body holds an HttpError, the failure is audited and the body is rebuilt. With
' FullHttpResponseDebug on, all error values are returned joined together in a 500 response.
' Otherwise only single-line values are kept and wrapped in a small JSON error document that keeps
' the original status code. Responses without an HttpError pass through unchanged, and an
' exception while rewriting is audited with the client address and URL and answered with a generic
' JSON error.
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web.Http

Public Class CustomModifyingErrorMessageDelegatingHandler
    Inherits DelegatingHandler

    Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        ' Mono does not flow HttpContext.Current into the continuation; AddAuditing reads it.
        Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
        Return MyBase.SendAsync(request, cancellationToken).ContinueWith(
        Function(responseToCompleteTask)
            System.Web.HttpContext.Current = context
            Dim response As HttpResponseMessage = responseToCompleteTask.Result
            Dim newResponse As HttpResponseMessage = Nothing
            Dim newContent As String = ""
            Dim x As Integer = 0
            ' This string is used directly as an If condition, so Visual Basic converts it to
            ' Boolean; a value such as True or False is expected.
            Dim EnableFullErrorReturn As String = ConfigurationManager.AppSettings("FullHttpResponseDebug")
            Dim JsonContent As String = ""
            Try
                Dim errors As HttpError = Nothing
                ' TryGetContentValue succeeds only when the response content is an HttpError,
                ' which is what Web API error responses carry.
                If response.TryGetContentValue(errors) Then
                    Common.AddAuditing("Failed API Call", "Failed API Call: " + errors.Message, 0, 0, 2, "", "WebAPI", "Web API", "Account")

                    ' HttpError is a dictionary, so each of its non-empty values (message,
                    ' exception details and so on) is appended in turn, followed by a comma and a
                    ' space.
                    For x = 0 To errors.Count - 1
                        If errors.Values.ElementAtOrDefault(x).ToString() <> "" Then
                            If EnableFullErrorReturn Then
                                newContent = newContent + errors.Values.ElementAtOrDefault(x).ToString() + ", "
                            Else
                                ' Only return the error message if it is a single line of text.
                                If errors.Values.ElementAtOrDefault(x).ToString().IndexOf(vbCr) = -1 And errors.Values.ElementAtOrDefault(x).ToString().IndexOf(vbLf) = -1 Then
                                    newContent = newContent + errors.Values.ElementAtOrDefault(x).ToString() + ", "
                                End If
                            End If
                        End If
                    Next

                    Dim charsToTrim() As Char = {","c, " "c}
                    ' Removes the separator after the last value, so "Bad request, " becomes "Bad
                    ' request"; if no value was kept, the result is empty.
                    newContent = newContent.TrimEnd(charsToTrim)
                    If EnableFullErrorReturn Then
                        newResponse = request.CreateResponse(HttpStatusCode.InternalServerError, newContent)
                    Else
                        ' The same JSON text goes into both the body and ReasonPhrase, so a client
                        ' reading either one sees the error.
                        JsonContent = "[{""errors"":[{""message"":""" & response.ReasonPhrase & """},{""phrase"":""" & newContent & """}]}]"
                        newResponse = New HttpResponseMessage(response.StatusCode)
                        newResponse.Content = New StringContent(JsonContent)
                        newResponse.ReasonPhrase = JsonContent
                    End If
                Else
                    ' No error
                    newResponse = response
                End If
            Catch ex As Exception
                Dim ipaddress As Object = Nothing
                Dim fullURL As Object = Nothing
                Dim AuditError As String

                ' The client address and URL are recovered only when ASP.NET hosts the request and
                ' stores its HttpContextWrapper under MS_HttpContext.
                If request.Properties.ContainsKey("MS_HttpContext") Then
                    Dim ctx = TryCast(request.Properties("MS_HttpContext"), System.Web.HttpContextWrapper)
                    If ctx IsNot Nothing Then
                        ipaddress = ctx.Request.UserHostAddress
                        fullURL = request.RequestUri.ToString()
                    End If
                End If

                AuditError = "An exception has occurred executing an API Script. Error = " & ex.Message.ToString & " from IP Address " & ipaddress.ToString & ", using a URL of " & fullURL & "."

                Common.AddAuditingGlobalException("Failed API Call", "Failed API Call: " + AuditError, 0, 0, 2, "", "WebAPI", "Web API", "Account", ipaddress)

                JsonContent = "[{""errors"":[{""message"":""Invalid API Call""},{""phrase"":""Error = " & ex.Message.ToString & """}]}]"
                newResponse = New HttpResponseMessage(response.StatusCode)
                newResponse.Content = New StringContent(JsonContent)
                newResponse.ReasonPhrase = JsonContent

            End Try

            Return newResponse
        End Function)

    End Function

End Class
