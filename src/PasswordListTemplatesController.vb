' Serves password list templates for an id over Web API, running the anonymous-access and
' maintenance checks before the template query.
Imports System.Web.Http
Imports System.Net
Imports Newtonsoft.Json

Public Class PasswordListTemplatesController
	Inherits ApiController
	
	Public Function GetPasswordListTemplates(ByVal id As String) As IEnumerable(Of PasswordListTemplate)
		' Calls Common.ShowHttpResponseMessage with Forbidden when SystemSettings.AnonAPIAllowed
		' is False.
		If SystemSettings.AnonAPIAllowed = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
		Common.CheckMaintenanceMode()
		Return Common.QueryPasswordListTemplates(id)
	End Function
	

End Class
