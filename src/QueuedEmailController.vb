Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Public Class QueuedEmailController
    Inherits System.Web.Http.ApiController

    Public Function Post(ByVal QueuedEmail As QueuedEmailPost) As HttpResponseMessage

        Dim strQuery As String = ""
        Dim PasswordListID As Object = Nothing
        Dim PasswordID As Object = Nothing

        Common.CheckMaintenanceMode()

        ' The SQL Server Native Client OLE DB provider is put in front of the configured
        ' connection string, so the query binds parameters by position through ? markers rather
        ' than by name.
        Dim objConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        strQuery = "INSERT INTO [QueuedEmail] (Category, ToEmailAddress, ToFirstName, PasswordList, PasswordTitle, PermissionType, AccessExpiresAt, AccessExpiresOnPasswordChange, AdditionalBodyText, FromFirstName, FromSurname, EmailDate, PasswordListID, PasswordID, ToUserID) "
        strQuery = strQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

        Dim myCommand As New OleDb.OleDbCommand(strQuery, objConnection)

        ' OleDb ignores these parameter names: the AddWithValue calls must stay in the same order
        ' as the column list, or values land in the wrong columns.
        myCommand.Parameters.AddWithValue("Category", QueuedEmail.Category)
        myCommand.Parameters.AddWithValue("ToEmailAddress", QueuedEmail.ToEmailAddress)
        myCommand.Parameters.AddWithValue("ToFirstName", QueuedEmail.ToFirstName)
        ' Left keeps the first 1000 characters, so a longer list name is cut before the insert.
        myCommand.Parameters.AddWithValue("PasswordList", Left(QueuedEmail.PasswordList, 1000))
        myCommand.Parameters.AddWithValue("PasswordTitle", QueuedEmail.PasswordTitle)
        myCommand.Parameters.AddWithValue("PermissionType", QueuedEmail.PermissionType)
        ' When AccessExpiresAt is Nothing, DBNull.Value is bound so the column gets NULL.
        myCommand.Parameters.AddWithValue("AccessExpiresAt", If(CObj(QueuedEmail.AccessExpiresAt), DBNull.Value))
        ' This column is always stored as False, whatever the request holds.
        myCommand.Parameters.AddWithValue("AccessExpiresOnPasswordChange", False)
        myCommand.Parameters.AddWithValue("AdditionalBodyText", Left(QueuedEmail.AdditionalBodyText, 8000))
        myCommand.Parameters.AddWithValue("FromFirstName", QueuedEmail.FromFirstName)
        myCommand.Parameters.AddWithValue("FromSurname", QueuedEmail.FromSurname)
        ' A value CDate cannot convert throws here, before the connection is opened.
        myCommand.Parameters.AddWithValue("EmailDate", Common.ConvertCurrentDateTime(CDate(QueuedEmail.EmailDate)))

        ' An ID of "0" or "" is stored as NULL. For example, "0" becomes DBNull, while "42" is
        ' passed through as the string "42".
        If QueuedEmail.PasswordListID = "0" Or QueuedEmail.PasswordListID = "" Then
            PasswordListID = DBNull.Value
        Else
            PasswordListID = QueuedEmail.PasswordListID
        End If

        If QueuedEmail.PasswordID = "0" Or QueuedEmail.PasswordID = "" Then
            PasswordID = DBNull.Value
        Else
            PasswordID = QueuedEmail.PasswordID
        End If

        myCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
        myCommand.Parameters.AddWithValue("PasswordID", PasswordID)
        myCommand.Parameters.AddWithValue("ToUserID", If(CObj(QueuedEmail.ToUserID), DBNull.Value))

        ' Finally closes and disposes even when Open or the insert throws; the exception still
        ' propagates, so no Created response is sent.
        Try
            objConnection.Open()

            myCommand.ExecuteNonQuery()
        Finally
            objConnection.Close()

            myCommand.Dispose()
            objConnection.Dispose()
        End Try

        ' The response echoes the posted object with status 201; the inserted row's key is not
        ' read back.
        Dim response = Request.CreateResponse(Of QueuedEmailPost)(HttpStatusCode.Created, QueuedEmail)
        Return response

    End Function


End Class
