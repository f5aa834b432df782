' Exposes a search endpoint for password records as eight overloads of GetPasswords on one
' ApiController. Each overload runs the same gate sequence: anonymous API allowed, maintenance
' mode, rules on where the key comes from, allowed IP ranges and permission to suppress auditing.
' It then reads an optional Reason header and hands everything to Common.SearchPasswords or
' Common.SearchPasswordsByCriteria. The overloads differ in three ways: a list id or none, a
' free-text Search string or a SearchPasswordsCriteria object bound from the query string, and a
' key from the query string or from an APIKey header.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' Web API chooses among the GetPasswords overloads by matching the parameter names present in the
''' request URL, so adding or renaming a parameter can change which variant answers an existing
''' call.
''' </summary>
Public Class SearchPasswordsController
    Inherits System.Web.Http.ApiController

    'QueryString URL Example: http://localhost/api/SearchPasswords?id=52in82&Search=e2c5927&APIKey=1234
    Function GetPasswords(id As Integer, Search As String, APIKey As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' The checks run in a fixed order, with the global anonymous-API switch and maintenance
        ' mode first, so those conditions are reported before anything about the caller's key,
        ' address or auditing flag is examined.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        ' A non-empty query-string key is rejected when PreventAPIKeyQS is set. An empty APIKey
        ' passes this test and is forwarded unchanged.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        ' PreventAuditing=true is refused only when AllowPreventAuditing is off.
        ' PreventAuditing=false always passes, and with the setting on, either value reaches the
        ' search call.
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        ' Reason defaults to an empty string when the header is absent.
        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            ' Only the first header value is used, so a request that sends Reason twice passes
            ' just the first one.
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The id selects the password list. Reason, SiteID, SiteLocation and HashType are passed
        ' through untouched.
        Return Common.SearchPasswords(id, Search, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'QueryString URL Example: http://localhost/api/SearchPasswords?id=52in82&Search=e2c5927
    'Header Example (Key = APIKey, Value = 1234)
    Function GetPasswords(id As Integer, Search As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This is the header-key variant of the id search. There is no APIKey parameter, so
        ' PreventAPIKeyQS has no bearing here and the APIKey header is required instead.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        ' The Unauthorized message quotes the requested id; for example, id=52 yields
        ' "...PasswordListID '52'...". This check comes before the IP and auditing checks.
        If Not Request.Headers.Contains("APIKey") Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", id), True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            ' Reason is read the same way as in every overload: first value only, or empty when
            ' the header is absent.
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' This runs after the presence check above, and only the first APIKey header value is used
        ' if several are sent.
        Dim APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' The header key is passed in the same argument position as the query-string key in the
        ' first overload, so the search call cannot tell which source supplied it.
        Return Common.SearchPasswords(id, Search, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'QueryString URL Example: http://localhost/api/SearchPasswords?Search=e2c5927&APIKey=1234
    Function GetPasswords(Search As String, APIKey As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This variant has no id and takes its key from the query string, so the same
        ' PreventAPIKeyQS rule as the first overload applies.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' An empty string is passed as the id argument because this variant receives no list id.
        Return Common.SearchPasswords("", Search, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function


    'QueryString URL Example: http://localhost/api/SearchPasswords?Search=e2c5927
    'Header Example (Key = APIKey, Value = 1234)
    Function GetPasswords(Search As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This is the header-key variant without an id. With no id to quote, its missing-header
        ' message is fixed text rather than one naming a list.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        ' String.Format here has no placeholders, so the message is returned verbatim.
        If Not Request.Headers.Contains("APIKey") Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("You must specify an API Key if you wish to search for some Password Records."), True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            ' Reason handling is identical to the other overloads.
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' Read after the presence check; the first APIKey header value wins.
        Dim APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Same dispatch as the query-string variant without an id; only the source of the key
        ' differs.
        Return Common.SearchPasswords("", Search, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'URL Example: http://localhost/api/SearchPasswords?id=144&HostName=server01&FolderID=94&APIKey=1234&PreventAuditing=true
    Function GetPasswords(<FromUri()> id As Integer, <FromUri()> SearchCriteria As SearchPasswordsCriteria, <FromUri()> APIKey As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' In the criteria variants, FromUri makes Web API build SearchPasswordsCriteria from
        ' query-string fields matched to its properties by name, while id and APIKey bind as plain
        ' values.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        ' Reason is taken from the request headers even though the search fields come from the
        ' URL.
        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The gating is the same as in the free-text overloads, but results come from
        ' SearchPasswordsByCriteria, which receives the whole criteria object instead of one
        ' Search string.
        Return Common.SearchPasswordsByCriteria(id, SearchCriteria, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'URL Example: http://localhost/api/SearchPasswords?Title=Orange&UserName=PERSON&APIKey=1234&PreventAuditing=true
    Function GetPasswords(<FromUri()> SearchCriteria As SearchPasswordsCriteria, <FromUri()> APIKey As String, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This is a criteria search without an id and with a query-string key, so PreventAPIKeyQS
        ' applies as in the free-text equivalent.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        ' Empty Reason when the header is absent; otherwise its first value.
        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The id argument is again an empty string because no list id is bound.
        Return Common.SearchPasswordsByCriteria("", SearchCriteria, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'URL Example: http://localhost/api/SearchPasswords?APIKey=1234id=144&HostName=server01
    Function GetPasswords(<FromUri()> id As Integer, <FromUri()> SearchCriteria As SearchPasswordsCriteria, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This is a criteria search with an id, whose key must come from the APIKey header. The
        ' missing-header message echoes the id.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        If Not Request.Headers.Contains("APIKey") Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", id), True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        ' Reason handling matches the other overloads.
        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The first APIKey header value is used after the presence check above.
        Dim APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' The header key takes the position that the query-string key holds in the matching
        ' overload.
        Return Common.SearchPasswordsByCriteria(id, SearchCriteria, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function

    'URL Example: http://localhost/api/SearchPasswords?APIKey=1234Title=Orange&UserName=PERSON
    Function GetPasswords(<FromUri()> SearchCriteria As SearchPasswordsCriteria, Optional ExcludePassword As Boolean = False, Optional PreventAuditing As Boolean = False, Optional SiteID As String = "", Optional SiteLocation As String = "", Optional HashType As String = "") As IEnumerable(Of SearchPasswordsResults)
        ' This is a criteria search with neither an id nor a query-string key, so the header is
        ' the only key source.
        If Not SystemSettings.AnonAPIAllowed Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        Common.CheckMaintenanceMode()
        ' This message has no placeholders because there is no id to report.
        If Not Request.Headers.Contains("APIKey") Then Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("You must specify an API Key if you wish to search for some Password Records."), True)
        If Not SystemSettings.ValidIPAddress Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        If Not SystemSettings.AllowPreventAuditing And PreventAuditing Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "A System Settings is preventing execution of this API method as you are not allowed to prevent the adding of auditing data.", True)

        ' Reason handling matches the other overloads.
        Dim strReason = ""
        If Request.Headers.Contains("Reason") Then
            strReason = Request.Headers.GetValues("Reason").FirstOrDefault()
        End If

        ' The first APIKey header value is taken after the presence check.
        Dim APIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()

        ' Dispatch matches the previous overload except that an empty string is passed as the id.
        Return Common.SearchPasswordsByCriteria("", SearchCriteria, APIKey, ExcludePassword, PreventAuditing, SiteID, SiteLocation, strReason, HashType)
    End Function


End Class
