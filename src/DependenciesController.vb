' Handles an HTTP POST that adds a new dependency row to the ResetTasks table and returns it to
' the caller. Every request first passes the maintenance, IP-range and anonymous-API checks. Only
' when PassiveNode is False does it go on: it requires PasswordID and ScriptID, finds the password
' list and checks the API key against that list. Absent optional fields fall back to empty strings
' or "0", a host name is resolved to a host ID, and the script ID is checked before the insert.
' The new identity value becomes the TaskID of the Dependency sent back with status 201 Created.
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports System.Web.Script.Serialization
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web
Imports Newtonsoft.Json

Public Class DependenciesController
	Inherits ApiController

	''' <summary>
	''' Add a new Dependency 
	''' </summary>
	Function Post(MyDependency As DependencyPost) As HttpResponseMessage

		' These gate checks run before any request field is read or any database work is done.
		CheckMaintenanceMode()

		If SystemSettings.ValidIPAddress = False Then
			ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
		End If

		If SystemSettings.AnonAPIAllowed = False Then
			ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
		End If

		' These are the defaults used when optional fields are absent: the type and name stay
		' empty strings, and the host and script IDs stay "0", which are the values then stored in
		' the row.
		Dim sqlQuery As String = ""
		Dim passwordListID As Integer = 0
		Dim taskID As Integer = 0
		Dim scriptID As String = "0"
		Dim hostID As String = "0"
		Dim dependencyType As String = ""
		Dim dependencyName As String = ""

		Dim scripts As New List(Of GeneratePassword)

		If PassiveNode = False Then

			If IsNothing(MyDependency.PasswordID) Then
				ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The PasswordID value is missing and must be specified."), True)
			End If

			If IsNothing(MyDependency.ScriptID) Then
				ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The ScriptID value is missing and must be specified."), True)
			End If

			' The password list ID is looked up first because the API key is validated against the
			' list that owns the password, not against the password itself.
			passwordListID = QueryPasswordListID(MyDependency.PasswordID)

			' A key sent in the APIKey request header takes precedence over one in the body, and
			' if the header holds several values only the first is used.
			If Request.Headers.Contains("APIKey") Then
				Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()
				If ValidateAPIKey(passwordListID, APIKey) = False Then
					ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", passwordListID), True)
				End If
			Else
				If ValidateAPIKey(passwordListID, MyDependency.APIKey) = False Then
					ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", passwordListID), True)
				End If
			End If

			If IsNothing(MyDependency.DependencyType) = False Then
				dependencyType = MyDependency.DependencyType
			End If

			If IsNothing(MyDependency.DependencyName) = False Then
				dependencyName = MyDependency.DependencyName
			End If

			If IsNothing(MyDependency.HostName) = False Then
				hostID = QueryHostID(MyDependency.HostName)

				' An empty string from QueryHostID means no host matched the name, and the request
				' is answered with 400 Bad Request. An absent HostName instead stores host ID "0".
				If hostID = "" Then
					ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Host Name was not found in the database."), True)
				End If
			Else
				hostID = "0"
			End If

			If IsNothing(MyDependency.ScriptID) = False Then
				CheckResetScriptExists(MyDependency.ScriptID)
				scriptID = MyDependency.ScriptID
			End If

			' SET NOCOUNT ON suppresses row-count messages, so ExecuteScalar returns the first
			' column of the SELECT @@IDENTITY result, which is the ID generated for the inserted
			' row.
			sqlQuery = "SET NOCOUNT ON "
			sqlQuery = sqlQuery & "INSERT INTO [ResetTasks] "
			sqlQuery = sqlQuery & "(DependencyType, DependencyName, HostID, PasswordID, ScriptID, OrderIndex) "
			sqlQuery = sqlQuery & "VALUES (@DependencyType, @DependencyName, @HostID, @PasswordID, @ScriptID, @OrderIndex)"
			sqlQuery = sqlQuery & "SELECT @@IDENTITY "
			sqlQuery = sqlQuery & "SET NOCOUNT OFF"

			Dim MyConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
			Dim MyCommand As New SqlCommand(sqlQuery, MyConnection)
			MyCommand.Parameters.AddWithValue("@DependencyType", dependencyType)
			MyCommand.Parameters.AddWithValue("@DependencyName", dependencyName)
			MyCommand.Parameters.AddWithValue("@HostID", hostID)
			MyCommand.Parameters.AddWithValue("@PasswordID", MyDependency.PasswordID)
			MyCommand.Parameters.AddWithValue("@ScriptID", scriptID)
			' Every dependency added here starts with order index "0".
			MyCommand.Parameters.AddWithValue("@OrderIndex", "0")

			' The Using block closes the connection even if the insert throws.
			Using MyConnection
				MyConnection.Open()
				taskID = CLng(MyCommand.ExecuteScalar)
			End Using


			' The list only ever holds the one new item, and Item(0) is the response body.
			' HostName is echoed exactly as sent, and the resolved host ID is not returned.
			Dim MyDependencies As New List(Of Dependency)
			Dim MyDependencyItem As New Dependency

			MyDependencyItem.TaskID = taskID
			MyDependencyItem.DependencyType = dependencyType
			MyDependencyItem.DependencyName = dependencyName
			MyDependencyItem.HostName = MyDependency.HostName
			MyDependencyItem.PasswordID = MyDependency.PasswordID
			MyDependencyItem.ScriptID = scriptID
			MyDependencies.Add(MyDependencyItem)

			Return Request.CreateResponse(HttpStatusCode.Created, MyDependencies.Item(0))

		Else

			' When PassiveNode is True no insert is attempted, and a 403 Forbidden message is
			' produced instead.
			ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)

			Return Nothing

		End If

	End Function


End Class
