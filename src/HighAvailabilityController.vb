Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Serves polling between high-availability nodes. PrimaryPoll reports whether this server can
''' query its database, and HAPoll records the calling node's details and heartbeat in HANodes
''' through UpdateHANodeInfo.
''' </summary>
Public Class HighAvailabilityController
    Inherits System.Web.Http.ApiController


    ' This is the isOnline() method, which is always called on the Primary Server
    <System.Web.Http.ActionName("PrimaryPoll")>
    Public Function GetPrimaryStatus(ByVal id As String) As HttpResponseMessage
        ' success starts True and nothing below sets it False, so any query that completes reports
        ' success, even one that returns no rows. Only an exception, such as an unreachable
        ' database, produces False.
        Dim success As Boolean = True
        Dim sql As String = ""
        Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.OK, "")

        Try
            ' The database round trip is the liveness test: the result depends on whether opening
            ' the connection and reading SystemSettings succeeds.
            Using SQLconn As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
                SQLconn.Open()

                sql = "SELECT BuildNo FROM [SystemSettings]"
                Dim cmd As New SqlCommand(sql, SQLconn)
                cmd.CommandTimeout = SQLcommandTimeout

                Dim myReader As SqlDataReader = cmd.ExecuteReader()

                If myReader.HasRows Then
                    While myReader.Read()
                        success = True
                    End While
                End If

                myReader.Dispose()
                cmd.Dispose()
                SQLconn.Dispose()
            End Using

            Dim healthInfo As New PrimaryOnline
            healthInfo.success = success

            ' Both outcomes use HTTP 200, so a poller must read the success field in the body
            ' rather than the status code.
            Return Request.CreateResponse(HttpStatusCode.OK, healthInfo)
        Catch ex As Exception
            Dim healthInfo As New PrimaryOnline
            healthInfo.success = False

            Return Request.CreateResponse(HttpStatusCode.OK, healthInfo)
        End Try

    End Function

    ' Uses GET method
    <System.Web.Http.ActionName("HAPoll")>
    Public Function GetHAPoll(ByVal id As String) As HttpResponseMessage
        Dim success As Boolean = True
        Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.OK, "")

        Try
            Dim ServerName As String = ""
            Dim InstallPath As String = ""
            Dim BuildNo As String = ""
            Dim HAMode As String = ""

            ' Each node detail comes from an optional header. A missing header leaves its value as
            ' an empty string, which is still passed on and stored.
            If Request.Headers.Contains("ServerName") Then
                ServerName = Request.Headers.GetValues("ServerName").FirstOrDefault()
            End If

            If Request.Headers.Contains("InstallPath") Then
                InstallPath = Request.Headers.GetValues("InstallPath").FirstOrDefault()
            End If

            If Request.Headers.Contains("BuildNo") Then
                BuildNo = Request.Headers.GetValues("BuildNo").FirstOrDefault()
            End If

            If Request.Headers.Contains("HAMode") Then
                HAMode = Request.Headers.GetValues("HAMode").FirstOrDefault()
            End If

            UpdateHANodeInfo(ServerName, InstallPath, BuildNo, HAMode)

            Dim healthInfo As New PollStatus
            healthInfo.success = success

            Return Request.CreateResponse(HttpStatusCode.OK, healthInfo)
        Catch ex As Exception
            ' The exception message is logged, and the caller still gets 200 with success False.
            Common.AddDebugInfoData("General Error", ex.Message.ToString(), "Error")

            Dim healthInfo As New PollStatus
            healthInfo.success = False

            Return Request.CreateResponse(HttpStatusCode.OK, healthInfo)

        End Try

    End Function

    ''' <summary>
    ''' Upserts one HANodes row keyed by ServerName. A lookup finds the existing HANodeID, and then
    ''' either an insert or an update runs on a fresh connection.
    ''' </summary>
    Public Sub UpdateHANodeInfo(ByVal ServerName As String, ByVal InstallPath As String, ByVal BuildNo As String, ByVal HAMode As String)
        Dim sql As String = ""
        Dim HANodeID As String = ""

        Using SQLconn As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            SQLconn.Open()

            Dim cmd As New SqlCommand

            sql = "SELECT HANodeID "
            sql += "FROM [HANodes] "
            sql += "WHERE (ServerName = @ServerName) "

            cmd = New SqlCommand(sql, SQLconn)
            cmd.Parameters.AddWithValue("@ServerName", ServerName)

            Dim myReader As SqlDataReader = cmd.ExecuteReader()

            If myReader.HasRows Then
                ' If several rows share the ServerName, the ID from the last row read is kept.
                While myReader.Read()
                    HANodeID = myReader("HANodeID").ToString()
                End While
            End If

            myReader.Close()
            cmd.Dispose()
        End Using


        If HANodeID = "" Then
            ' The insert goes through OleDb, which binds ? placeholders by position. The
            ' AddWithValue calls must stay in the same order as the column list, and their names
            ' play no part in binding.
            Dim SQLconn As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            sql = "INSERT INTO [HANodes] (ServerName, InstallPath, BuildNo, PollHeartbeatTime, HAMode) "
            sql += "VALUES (?, ?, ?, ?, ?)"

            Dim cmd As New OleDbCommand(sql, SQLconn)
            cmd.Parameters.AddWithValue("ServerName", ServerName)
            ' InstallPath is lowercased and cut to its first 200 characters; Left returns shorter
            ' paths unchanged.
            cmd.Parameters.AddWithValue("InstallPath", Left(InstallPath.ToString().ToLower(), 200))
            cmd.Parameters.AddWithValue("BuildNo", BuildNo)
            ' The insert stamps the heartbeat with the application's Common.GetCurrentDateTime(),
            ' while the update below uses the database server's GetDate().
            cmd.Parameters.AddWithValue("PollHeartbeatTime", Common.GetCurrentDateTime())
            cmd.Parameters.AddWithValue("HAMode", HAMode)

            Try
                SQLconn.Open()
                cmd.ExecuteNonQuery()
                SQLconn.Close()
            Finally
                cmd.Dispose()
                SQLconn.Dispose()
            End Try
        Else
            Dim con As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            sql = "UPDATE [HANodes] SET ServerName = @ServerName, InstallPath = @InstallPath, BuildNo = @BuildNo, PollHeartbeatTime = GetDate(), HAMode = @HAMode WHERE (HANodeID = @HANodeID)"

            Dim cmd As New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@ServerName", ServerName)
            cmd.Parameters.AddWithValue("@InstallPath", Left(InstallPath.ToString().ToLower(), 200))
            cmd.Parameters.AddWithValue("@BuildNo", BuildNo)
            cmd.Parameters.AddWithValue("@HAMode", HAMode)
            cmd.Parameters.AddWithValue("@HANodeID", HANodeID)

            Using con
                con.Open()
                cmd.ExecuteNonQuery()
            End Using

        End If

    End Sub
End Class

    ''' <summary>
    ''' success is declared String although a Boolean is assigned, so the response body carries the
    ''' text "True" or "False".
    ''' </summary>
    Public Class PrimaryOnline
        Public Property success As String
    End Class

    ''' <summary>
    ''' Same shape as PrimaryOnline; HAPoll returns it with the same String success field.
    ''' </summary>
    Public Class PollStatus
        Public Property success As String
    End Class
