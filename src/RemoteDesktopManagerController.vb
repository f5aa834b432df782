Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient

Public Class RemoteDesktopManagerController
    Inherits System.Web.Http.ApiController

    ''Begin
    Public Function GetRDMData(ByVal ReturnKeyType As String, Optional ByVal APIKey As String = "") As RDMAPIKeyType
        'Check To see If Scheduled Administration Downtime Is Active
        Common.CheckMaintenanceMode()

        If APIKey = "" AndAlso Request.Headers.Contains("APIKey") Then
            ''Pick Up APIKey from custom Header, apikey
            Dim i As IEnumerable(Of String) = Request.Headers.GetValues("APIKey")
            APIKey = i.FirstOrDefault()
        End If

        Return RemoteDesktopManager.QueryAPIKeyType(APIKey)
    End Function
    ''End

    ''Gets PasswordList for Remote Desktop Manager API
    Public Function GetRDMData(Optional ByVal APIKey As String = "") As IEnumerable(Of RDMPasswordList)
        'Check To see If Scheduled Administration Downtime Is Active
        Common.CheckMaintenanceMode()

        If APIKey = "" AndAlso Request.Headers.Contains("APIKey") Then
            ''Pick Up APIKey from custom Header, apikey
            Dim i As IEnumerable(Of String) = Request.Headers.GetValues("APIKey")
            APIKey = i.FirstOrDefault()
        End If

        Return RemoteDesktopManager.QueryPasswordLists(APIKey)
    End Function

    ''Gets Passwords for Remote Desktop Manager API
    Public Function GetRDMData(ByVal id As Integer, Optional ByVal APIKey As String = "") As IEnumerable(Of RDMPassword)
        'Check To see If Scheduled Administration Downtime Is Active
        Common.CheckMaintenanceMode()

        If APIKey = "" AndAlso Request.Headers.Contains("APIKey") Then
            ''Pick Up APIKey from custom Header, apikey
            Dim i As IEnumerable(Of String) = Request.Headers.GetValues("APIKey")
            APIKey = i.FirstOrDefault()
        End If

        Return RemoteDesktopManager.QueryPasswords(id, APIKey)
    End Function

End Class
