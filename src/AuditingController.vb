Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.OleDb

Public Class AuditingController
  Inherits System.Web.Http.ApiController

  ''' <summary>
  ''' Writes one row to the Auditing table from the posted record, then returns 201 Created with the
  ''' same record as the response body.
  ''' </summary>
  Public Function Post(ByVal AuditRecord As AuditingPost) As HttpResponseMessage
    Dim sqlQuery As String = CStr(0)
    Dim thisHostID As Object = Nothing
    Dim thisPasswordListID As Object = Nothing
    Dim thisPasswordID As Object = Nothing

    ' The shared connection string is prefixed with an OLE DB provider keyword so that
    ' OleDbConnection can use it.
    Dim thisConnection As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

    sqlQuery = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HAInstance, HostID) "
    ' OLE DB placeholders are positional, so the AddWithValue calls below must stay in the same
    ' order as the column list. The parameter names themselves are ignored.
    sqlQuery += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "

    Dim thisCommand As OleDbCommand = New OleDbCommand(sqlQuery, thisConnection)
    thisCommand.Parameters.AddWithValue("AuditDate", AuditRecord.AuditDate)
    thisCommand.Parameters.AddWithValue("UserID", AuditRecord.UserID)
    thisCommand.Parameters.AddWithValue("FirstName", AuditRecord.FirstName)
    thisCommand.Parameters.AddWithValue("Surname", AuditRecord.Surname)
    ' Left keeps only the first 50 characters of Activity, and Description is cut to 1000 the same
    ' way below.
    thisCommand.Parameters.AddWithValue("Activity", Left(AuditRecord.Activity, 50))
    thisCommand.Parameters.AddWithValue("Description", Left(AuditRecord.Description, 1000))
    thisCommand.Parameters.AddWithValue("IPAddress", AuditRecord.IPAddress)
    ' Both "0" and an empty string mean no list and are stored as NULL. PasswordID and HostID
    ' follow the same rule.
    If AuditRecord.PasswordListID = "0" Or AuditRecord.PasswordListID = "" Then
      thisPasswordListID = DBNull.Value
    Else
      thisPasswordListID = AuditRecord.PasswordListID
    End If
    If AuditRecord.PasswordID = "0" Or AuditRecord.PasswordID = "" Then
      thisPasswordID = DBNull.Value
    Else
      thisPasswordID = AuditRecord.PasswordID
    End If
    thisCommand.Parameters.AddWithValue("PasswordListID", thisPasswordListID)
    thisCommand.Parameters.AddWithValue("PasswordID", thisPasswordID)
    thisCommand.Parameters.AddWithValue("Platform", AuditRecord.Platform)
    ' HAInstance is always written as True.
    thisCommand.Parameters.AddWithValue("HAInstance", True)
    If AuditRecord.HostID = "0" Or AuditRecord.HostID = "" Then
      thisHostID = DBNull.Value
    Else
      thisHostID = AuditRecord.HostID
    End If
    thisCommand.Parameters.AddWithValue("HostID", thisHostID)

    ' Finally disposes the command and the connection even when Open or ExecuteNonQuery throws,
    ' and the exception still propagates to the caller.
    Try
      thisConnection.Open()
      thisCommand.ExecuteNonQuery()
      thisConnection.Close()
    Finally
      thisCommand.Dispose()
      thisConnection.Dispose()
    End Try

    Return Request.CreateResponse(Of AuditingPost)(HttpStatusCode.Created, AuditRecord)
  End Function

End Class
