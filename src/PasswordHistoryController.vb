Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports BSIDAPI

''' <summary>
''' Returns the change history of one stored password. The two overloads differ only in where
''' the API key is read from.
''' </summary>
Public Class PasswordHistoryController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Web API binds APIKey from the query string here, so this overload serves requests that
    ''' pass the key in the URL.
    ''' </summary>
    Function GetPasswordHistory(ByVal id As Integer, ByVal APIKey As String, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of PasswordHistory)

        ' Check if Anonymous API access is not permitted. If so, throw an error
        If Not SystemSettings.AnonAPIAllowed Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Check if Maintenance Mode is enabled
        CheckMaintenanceMode()

        ' A non-empty APIKey can only have come from the query string, so this is the setting
        ' that forbids keys there. An empty value counts as no key sent.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If Not SystemSettings.ValidIPAddress Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' An empty string means no access reason was given.
        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            ' If several Reason headers are sent, only the first value is used.
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Query the Password History data in the database, which will return a generic JSOn object for us
        Return QueryPasswordHistory(id, APIKey, True, True, Reason, ExcludePassword, HashType)

    End Function

    ''' <summary>
    ''' This overload serves requests with no APIKey query parameter, so the key must come from
    ''' the request header.
    ''' </summary>
    Function GetPasswordHistory(ByVal id As Integer, Optional ByVal ExcludePassword As Boolean = False, Optional ByVal HashType As String = "") As IEnumerable(Of PasswordHistory)

        ' Check if Anonymous API access is not permitted. If so, throw an error
        If Not SystemSettings.AnonAPIAllowed Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Check if Maintenance Mode is enabled
        CheckMaintenanceMode()

        ' Make sure an API Key has been specified. If not then throw an error
        If Not Request.Headers.Contains("APIKey") Then ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", id), True)

        If Not SystemSettings.ValidIPAddress Then
            ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim Reason As String = ""

        If Request.Headers.Contains("Reason") Then
            Reason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Get the API Key from the Header object
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Query the Password History data in the database, which will return a generic JSOn object for us
        Return QueryPasswordHistory(id, APIKey, True, True, Reason, ExcludePassword, HashType)

    End Function

End Class
