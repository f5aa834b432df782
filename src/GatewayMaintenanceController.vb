Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json

Public Class GatewayMaintenanceController
    Inherits ApiController

    ' Validates that the SourceIP calling can still make contact with the API Service. 
    <ActionName("APIAlive")> _
    Function GetAPIAlive(ByVal id As String) As HttpResponseMessage


        ' Answers with an empty 200 response; the id argument is not read, so any value succeeds.
        Return New HttpResponseMessage(HttpStatusCode.OK)
    End Function


    ''' <summary>
    ''' Returns the file names of the recordings flagged for deletion at the site given by id, then
    ''' passes the same id to Common.DeleteRecordedSessions.
    ''' </summary>
    <ActionName("RecordedSessions")> _
    Function GetRecordedSessionsToDelete(ByVal id As String) As HttpResponseMessage

        Dim TSQL As String = ""
        Dim _RecordedSessions As New List(Of RecordedSession)

        Using SQLConn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQLConn.Open()

            Dim SQLCmd As New SqlCommand
            TSQL = "SELECT FileName " 
            TSQL += "FROM [SessionRecordings] WHERE (MarkedForDeletion = 1) AND (SiteID = @SiteID) "

            SQLCmd = New SqlCommand(TSQL, SQLConn)
            ' The site id is bound as a parameter rather than concatenated into the query text.
            SQLCmd.Parameters.AddWithValue("@SiteID", id)


            Dim SQLReader As SqlDataReader = SQLCmd.ExecuteReader()

            ' When no rows match, the list stays empty and the response body is "[]".
            If SQLReader.HasRows Then
                While SQLReader.Read()
                    Dim _RecordedSession As New RecordedSession
                    _RecordedSession.FileName = SQLReader("FileName").ToString 
                    _RecordedSessions.Add(_RecordedSession)

                End While
            End If

            SQLReader.Close()
            SQLCmd.Dispose()

        End Using

        ' Runs only after every file name has been read and the connection closed, so the returned
        ' list holds the rows as they were before this call.
        Common.DeleteRecordedSessions(id) 

        ' The list is serialized as a JSON array of RecordedSession objects.
        Dim ReturnJSON = JsonConvert.SerializeObject(_RecordedSessions)
        Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(ReturnJSON)}

    End Function

End Class
