' Exposes one Web API action that requests an out-of-band directory sync by setting the
' OutOfBandADSync flag in PR_SystemSettings. It first applies the same anonymous-API, maintenance,
' IP-range and portal API key checks as the enroll endpoint.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration
Imports System.Linq
Imports System.Web


Public Class PortalSecurityGroupsController
    Inherits System.Web.Http.ApiController

#Region "Reference Data"

    ''' <summary>
    ''' Routed by the action name ADSync. The key may come from the APIKey query parameter or the
    ''' APIKey header, and the query value wins when both are given.
    ''' </summary>
    <ActionName("ADSync")>
    Function GetADSync(Optional ByVal id As String = "", Optional ByVal APIKey As String = "") As HttpResponseMessage

        Dim sql As String = ""

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' This check runs before the passive-node test, so a query-string key is refused even on a
        ' passive node.
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If Common.PassiveNode = False Then

            'check if this this request originated from a valid IP Address
            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
            End If

            Dim ValidAPIKey As String = ""

            ' get API Key from Query String or Head Request
            If APIKey <> "" Then
                ValidAPIKey = APIKey
            ElseIf Request.Headers.Contains("APIKey") = True Then
                ValidAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault
            End If

            If ValidAPIKey = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Password Reset Portal API Key. Please check if the API Key on the Password Reset Portal Administration -> Systems Setting screen has been specified, and is correct."), True)
            End If

            If SystemSettings.PortalAPIKey.ToString <> ValidAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Password Reset Portal API Key. Please check if the API Key on the Password Reset Portal Administration -> Systems Setting screen has been specified, and is correct."), True)
            End If

            ' The action only sets the flag to 1; nothing here waits for the sync or clears the
            ' flag.
            Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sql = "UPDATE [PR_SystemSettings] SET OutOfBandADSync = 1"
            Dim command As New SqlCommand(sql, objConnection)

            ' The Using block disposes the connection once the update has run.
            Using objConnection

                objConnection.Open()
                command.ExecuteNonQuery()

            End Using


        End If

        ' The response is an empty 200 whether or not the update ran; passive nodes skip it.
        Return New HttpResponseMessage(HttpStatusCode.OK)

    End Function

#End Region


End Class
