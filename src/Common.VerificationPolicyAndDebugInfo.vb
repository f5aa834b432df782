' Part of the Common API controller class: it finds the verification policies that apply to a user
' and writes diagnostic rows to the DebugInfo table, and it declares a size-unit enum.
' QueryVerificationPolicyForUser runs one UNION query against the database named by
' PasswordstateConnectionString and copies each policy's ID and name into a new DataTable. If that
' query fails, it passes the message and stack trace to AddDebugInfoData and still returns the
' table. AddDebugInfoData opens its own connection on every call.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Mvc
Imports System.Web.Security.AntiXss
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports System.Net.Mime.MediaTypeNames
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ServiceModel.Security
Imports System.Diagnostics
Imports System.Web.Routing
Imports System.Web.UI

Imports BSIDAPI
Imports System.Web.UI.WebControls
Imports System.Web.Configuration
Imports System.Web.Http.WebHost
Imports Ais.Net.Radius
Imports OATH.Net

Imports System.Data.SQLite
Imports Moserware.SecretSplitter
Imports System.ServiceProcess

Partial Public Class Common
    Inherits ApiController


    ''' <summary>
    ''' If an error occurs, the caller gets the rows read before the failure, or only the two empty
    ''' columns.
    ''' </summary>
    Public Shared Function QueryVerificationPolicyForUser(ByVal UserID As String) As DataTable

        Dim sql As String = ""
        Dim myDataTable As New DataTable

        myDataTable = New DataTable
        ' No column types are given, so both columns hold strings, which is why the reader values
        ' are passed through ToString.
        myDataTable.Columns.Add("VerificationPolicyID")
        myDataTable.Columns.Add("PolicyName")

        Try

            ' Need to query against the group assigned to a security group, as well as any groups nested in AD/LDAP
            Using myConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            myConnection.Open()

            ' First branch: policies whose ACL row names the user directly. The inner join on the
            ' ACL's UserID discards policies that have no matching ACL row.
            sql = "SELECT PR_VerificationPolicies.* "
            sql = sql & "FROM [PR_VerificationPolicies] "
            sql = sql & "LEFT OUTER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID "
            sql = sql & "INNER JOIN [PR_UserAccounts] ON PR_UserAccounts.UserID = PR_VerificationPoliciesACL.UserID  "
            sql = sql & "WHERE (PR_UserAccounts.UserID = ?) "

            sql = sql & "UNION "

            ' Second branch: policies granted to a security group that the user belongs to,
            ' through PR_SecurityGroupsMembership.
            sql = sql & "SELECT PR_VerificationPolicies.* "
            sql = sql & "FROM [PR_VerificationPolicies] "
            sql = sql & "LEFT OUTER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID "
            sql = sql & "LEFT OUTER JOIN PR_SecurityGroupsMembership ON PR_SecurityGroupsMembership.SecurityGroupID = PR_VerificationPoliciesACL.SecurityGroupID  "
            sql = sql & "INNER JOIN [PR_UserAccounts] ON PR_UserAccounts.UserID = PR_SecurityGroupsMembership.UserID "
            sql = sql & "WHERE (PR_SecurityGroupsMembership.UserID = ?) "

            ' Everyone Policy
            sql = sql & "UNION "
            ' Third branch: ACL rows with UserID '0' and SecurityGroupID 0 apply to every user and
            ' take no parameter. UNION removes duplicate rows, so a policy granted both directly
            ' and through a group is listed once.
            sql = sql & "SELECT PR_VerificationPolicies.*  "
            sql = sql & "FROM [PR_UserAccounts], [PR_VerificationPolicies] "
            sql = sql & "INNER JOIN [PR_VerificationPoliciesACL] ON PR_VerificationPoliciesACL.VerificationPolicyID = PR_VerificationPolicies.VerificationPolicyID  "
            sql = sql & "WHERE (PR_VerificationPoliciesACL.UserID = '0') AND (PR_VerificationPoliciesACL.SecurityGroupID = 0) "
            ' This ORDER BY sorts the whole union result, first by OrderIndex and then by
            ' PolicyName.
            sql = sql & "ORDER BY PR_VerificationPolicies.OrderIndex, PR_VerificationPolicies.PolicyName "

            Using myCommand As New OleDbCommand(sql, myConnection)
            ' OleDb fills the ? markers by position, so the two values bind to the first and
            ' second branch in order and their names do not matter.
            myCommand.Parameters.AddWithValue("UserID", UserID)
            myCommand.Parameters.AddWithValue("UserID", UserID)
            Using myReader As OleDbDataReader = myCommand.ExecuteReader()

            ' When no rows are returned, the loop is skipped and the table keeps only its columns.
            If myReader.HasRows Then
                While myReader.Read()
                    myDataTable.Rows.Add(myReader("VerificationPolicyID").ToString(), myReader("PolicyName").ToString())
                End While
            End If
            myReader.Dispose()
            End Using

            myCommand.Dispose()
            End Using
            myConnection.Dispose()
            End Using

        Catch ex As Exception

            AddDebugInfoData("General Error", "Error Code = " & ex.Message.ToString & ", StackTrace = " & ex.StackTrace.ToString, "Error")

        End Try

        Return myDataTable

    End Function


    ''' <summary>
    ''' Inserts one row stamped with GetCurrentDateTime(). Category is cut to 100 characters and
    ''' EventType to 20; DebugInformation is stored at full length. Any exception here reaches the
    ''' caller.
    ''' </summary>
    Public Shared Sub AddDebugInfoData(ByVal Category As String, ByVal DebugInformation As String, ByVal EventType As String)

        Dim sql As String = ""

        Using myConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            Dim myCommand As New OleDbCommand(sql, myConnection)

            sql = "INSERT INTO [DebugInfo] (DebugDateTime, Category, DebugInformation, EventType) "
            sql = sql & "VALUES (?, ?, ?, ?)"

            myCommand = New OleDbCommand(sql, myConnection)
            myCommand.Parameters.AddWithValue("DebugDateTime", GetCurrentDateTime())
            myCommand.Parameters.AddWithValue("Category", Left(Category, 100))
            myCommand.Parameters.AddWithValue("DebugInformation", DebugInformation)
            myCommand.Parameters.AddWithValue("EventType", Left(EventType, 20))
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()

        End Using

    End Sub


    ''' <summary>
    ''' No values are assigned, so the members take 0 through 8 in declaration order, from B = 0 to
    ''' YI = 8.
    ''' </summary>
    Public Enum convTo
        B
        KB
        MB
        GB
        TB
        PB
        EB
        ZI
        YI
    End Enum


End Class
