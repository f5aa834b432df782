Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Configuration
Imports Newtonsoft.Json

''' <summary>
''' Defines a UserExists type with a string success property and a controller that hands out launch
''' parameters once. Post reads the "ID" request header and passes it to
''' QueryRemoteSessionLauncherParameters. That method finds the RSLTemp row keyed by an HMAC hash of
''' the ID, decrypts its RSLData, and then deletes the row, so a second call with the same ID finds
''' nothing. Post answers 200 in every path, using a fixed message when the header is missing or no
''' data is found.
''' </summary>
Public Class UserExists
    Public Property success As String
End Class

Public Class RemoteSessionLauncherController
    Inherits System.Web.Http.ApiController

    ''Begin
    Function Post() As HttpResponseMessage

        Dim strCredentials As String = ""

        ''List to store query results, etc
        Dim MyRemoteSessionLauncherParameters As New List(Of RemoteSessionLauncher)
        Dim MyRemoteSessionLauncherParameter As New RemoteSessionLauncher

        ' A missing header and an empty lookup produce the same message and status, so callers
        ' cannot tell them apart.
        If Request.Headers.Contains("ID") Then
            Dim headerValues As IEnumerable(Of String) = Request.Headers.GetValues("ID")
            ' Only the first header value is used; FirstOrDefault yields Nothing when the header
            ' has no values.
            Dim GUID As String = headerValues.FirstOrDefault()

            strCredentials = QueryRemoteSessionLauncherParameters(GUID)
            If Not strCredentials = "" Then
                MyRemoteSessionLauncherParameter.LaunchParameters = strCredentials
                MyRemoteSessionLauncherParameters.Add(MyRemoteSessionLauncherParameter)
            Else
                MyRemoteSessionLauncherParameter.LaunchParameters = "No Remote Session Credentials found."
                MyRemoteSessionLauncherParameters.Add(MyRemoteSessionLauncherParameter)
            End If

        Else
            MyRemoteSessionLauncherParameter.LaunchParameters = "No Remote Session Credentials found."
            MyRemoteSessionLauncherParameters.Add(MyRemoteSessionLauncherParameter)
        End If

        ''Return the Remote Session Launcher parameters
        Return Request.CreateResponse(HttpStatusCode.OK, MyRemoteSessionLauncherParameters.Item(0))

    End Function
    ''End

    ''Begin
    Function QueryRemoteSessionLauncherParameters(ByVal ID As String) As String

        Dim strCredentials As String = ""
        Dim strSQL As String = ""


        Using MyConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            strSQL = "SELECT * "
            strSQL = strSQL & "FROM [RSLTemp] "
            strSQL = strSQL & "WHERE (GUID = @GUID) "

            Dim MyCommand As New SqlCommand(strSQL, MyConnection)
            ' Rows are matched on the HMAC hash of the ID rather than the raw ID, and the delete
            ' below uses the same hash.
            MyCommand.Parameters.AddWithValue("@GUID", Passwordstate.Crypto.GenerateHMACHash(ID))

            Dim myReader As SqlDataReader
            myReader = MyCommand.ExecuteReader()

            If myReader.HasRows Then

                Do While myReader.Read()
                    ' If several rows match, the last row read supplies the credentials.
                    strCredentials = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(myReader("RSLData")))
                Loop

            End If
            myReader.Dispose()

        End Using

        ' The delete goes through OleDb, with the SQLNCLI11 provider prefixed to the same
        ' connection string and a positional "?" parameter. It runs whether or not a row was
        ' found, so any lookup consumes the entry.
        Dim MyMITConnection As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        strSQL = "DELETE FROM [RSLTemp] WHERE (GUID = ?)"

        Dim MyMITSqlCommand As New OleDbCommand(strSQL, MyMITConnection)
        MyMITSqlCommand.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(ID))

        MyMITConnection.Open()
        MyMITSqlCommand.ExecuteNonQuery()
        MyMITConnection.Close()
        MyMITSqlCommand.Dispose()
        MyMITConnection.Dispose()

        ' Returns "" when no row matched, which Post turns into its fixed not-found message.
        Return strCredentials

    End Function
    ''End

End Class
