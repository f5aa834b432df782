Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Mvc
Imports Newtonsoft.Json
Imports System.Web.Http.Controllers
Imports System.Web.Http.Description

Public Class GeneratePasswordWebTierController
    Inherits System.Web.Http.ApiController
    ' NOTE: There are no checks performed in this controller for the "Prevent API's in weblogic", because these methods are only calls from other parts of the application
    ' IE generating a password from the popup on the Add Password page.
    ' However we still check for maintenance mode

    Public Function GetRandomPassword(ByVal PasswordGeneratorID As Integer) As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        Common.CheckMaintenanceMode()

        If Not Request.Headers.Contains("APIKey") Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
        End If

        Dim PathAPIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey.ToString() Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        Return Common.GetRandomPassword(PasswordGeneratorID, 1, 0)
    End Function

    <System.Web.Mvc.ActionName("GetUserPassword")>
    Public Function GetUserPassword(ByVal id As String) As IEnumerable(Of PasswordstateAPI.GeneratePassword)
        Common.CheckMaintenanceMode()

        If Not Request.Headers.Contains("APIKey") Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check if the System Wide Password Generator API Key value has been specified, and is correct.", False)
        End If

        Dim PathAPIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        If SystemSettings.PasswordGeneratorAPIKey.ToString() <> PathAPIKey.ToString() Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key for the Password Generator feature. Please check the System Wide Password Generator API Key value is correct.", False)
        End If

        Dim sql As String = ""

        ' Need to get the user's default Password Generator settings
        Dim Passwords As New List(Of GeneratePassword)
        id = id.Replace("-", "\")

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings.Item("PasswordstateConnectionString").ConnectionString)
            con.Open()

            sql = "SELECT PG_IncludeAlphaSpecial, PG_IncludeWordPhrases, PG_MinLength, PG_MaxLength, PG_LowerCaseChars, PG_UpperCaseChars, PG_NumericChars, PG_HigherAlphaRatio, PG_AmbiguousChars, PG_SpecialChars, PG_BracketChars, PG_SpecialCharsText, PG_BracketCharsText, "
            sql += "PG_NumberOfWords, PG_MaximumWordLength, PG_PrefixAppendWords, PG_SeparateWordsWith, PG_ExcludeChars, PG_GeneratePattern, PG_Pattern "
            sql += "FROM [UserAccounts] "
            sql += "WHERE (UserID = @UserID)"

            Dim cmd As New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@UserID", id)

            Dim myReader As SqlDataReader = cmd.ExecuteReader()

            If myReader.HasRows Then
                ' Means there is already a user account entry for this User (this should always be the case)
                While myReader.Read() ' Loops through if there is more than 1 Password Generator template for this user.

                    Dim NewPassword As New GeneratePassword
                    NewPassword.Password = RandomPassword.Generate(myReader("PG_IncludeAlphaSpecial"), myReader("PG_IncludeWordPhrases"), CInt(myReader("PG_MinLength")), CInt(myReader("PG_MaxLength")), myReader("PG_LowerCaseChars"), myReader("PG_UpperCaseChars"), myReader("PG_NumericChars"), myReader("PG_HigherAlphaRatio"), myReader("PG_AmbiguousChars"), myReader("PG_SpecialChars"), CStr(myReader("PG_SpecialCharsText")),
                                                                  myReader("PG_BracketChars"), CStr(myReader("PG_BracketCharsText")), CInt(myReader("PG_NumberOfWords")), CInt(myReader("PG_MaximumWordLength")), CStr(myReader("PG_PrefixAppendWords")), CStr(myReader("PG_SeparateWordsWith")), 0, CStr(myReader("PG_ExcludeChars").ToString()), CBool(myReader("PG_GeneratePattern")), CStr(myReader("PG_Pattern").ToString()))

                    Passwords.Add(NewPassword)

                End While
            Else
                ' If no entry, add a default one
                Return Common.GetRandomPassword(1, 1, 0)
            End If

            myReader.Dispose()
        End Using

        Return Passwords

    End Function


End Class
