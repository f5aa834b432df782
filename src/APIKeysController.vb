Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports PasswordstateAPI.Passwordstate.Crypto
Imports System.Web.Http

''' <summary>
''' Web API controller with one GET action that lists the API key settings of shared password lists
''' and folders.
''' </summary>
Public Class APIKeysController
  Inherits System.Web.Http.ApiController

  ''' <summary>
  ''' The result is built only after a chain of checks, and each failed check is passed to
  ''' Common.ShowHttpResponseMessage with a status code. A non-empty APIKey argument comes from the
  ''' query string. An empty one means the key must be read from the APIKey request header instead.
  ''' </summary>
  Public Function GetAPIKeys(Optional ByVal APIKey As String = "") As IEnumerable(Of APIKey)
    Dim thisCommand As SqlCommand
    Dim thisReader As SqlDataReader
    Dim sqlQuery As String = ""
    Dim thisAPIKey As APIKey
    Dim currentAPIKey As String = ""
    Dim theseAPIKeys As List(Of APIKey) = New List(Of APIKey)

    ' Check if API calls are allowed
    If SystemSettings.AnonAPIAllowed = False Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
    End If

    Common.CheckMaintenanceMode()

    ' Check we have a valid IP to make API calls from (only if enabled by the Passwordstate Administrators)
    If SystemSettings.ValidIPAddress = False Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
    End If

    ' Next check if we actually allow API keys to be specified in the QueryStrings
    If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
    End If

    ' Either take the APIKey from the Header Request, or the URL PAth
    If APIKey = "" Then
      If Not Request.Headers.Contains("APIKey") Then
        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key. Please ensure a valid API Key is specified in the URL or HTTP Header Request.", True)
      Else
        ' FirstOrDefault keeps only the first value when the APIKey header is sent more than once.
        currentAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
      End If
    Else
      currentAPIKey = APIKey
    End If

    ' Validate the API Key is correct
    If Common.ValidateAPIKey("", currentAPIKey) = 0 Then
      Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct.", True)
    End If

    Using thisConnection As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
      thisConnection.Open()

      sqlQuery = "SELECT * "
      sqlQuery += "FROM [PasswordLists] "
      ' Rows whose APIKey column is empty are skipped, and so are private lists. Ordering by list
      ' name fixes the order of the returned items.
      sqlQuery += "WHERE (APIKey <> '') AND (PrivatePasswordList = 0) "
      sqlQuery += "ORDER BY PasswordLists.PasswordList"

      thisCommand = New SqlCommand(sqlQuery, thisConnection)

      thisReader = thisCommand.ExecuteReader()
      If thisReader.HasRows = True Then
        While thisReader.Read()
          thisAPIKey = New APIKey()

          thisAPIKey.PasswordListID = CInt(thisReader("PasswordListID").ToString())
          thisAPIKey.PasswordList = thisReader("PasswordList").ToString()
          thisAPIKey.Description = thisReader("Description").ToString()
          thisAPIKey.TreePath = thisReader("TreePath").ToString()
          ' The Folder column's text is parsed by CBool, so it must read as True or False.
          thisAPIKey.Folder = CBool(thisReader("Folder").ToString())
          ' The stored key goes through CheckNullByte and then AES_Decrypt. The result is passed
          ' to ExtractPasswordValue together with the table, ID column, row ID and column name.
          thisAPIKey.APIKey = Common.ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(thisReader("PasswordListID")), "APIKey", AES_Decrypt(Common.CheckNullByte(thisReader("APIKey"))))
          If thisReader("Folder").ToString() = "False" Then
            ' The decrypted permissions are a colon-separated string read by position, so
            ' "a:b:c:d:e:f" gives RetrievePasswords "a" through ReturnBlankPasswordsGenericFields
            ' "f". The value must hold at least six fields, or the indexing below fails.
            Dim authorisedAPICalls As String() = Common.ExtractPasswordValue("PasswordLists", "PasswordListID", CStr(thisReader("PasswordListID")), "AuthorisedAPICalls", AES_Decrypt(Common.CheckNullByte(thisReader("AuthorisedAPICalls")))).Split(":"c)
            thisAPIKey.RetrievePasswords = authorisedAPICalls(0)
            thisAPIKey.UpdatePasswords = authorisedAPICalls(1)
            thisAPIKey.AddPasswords = authorisedAPICalls(2)
            thisAPIKey.RetrieveHistory = authorisedAPICalls(3)
            thisAPIKey.ReturnBlankPasswords = authorisedAPICalls(4)
            thisAPIKey.ReturnBlankPasswordsGenericFields = authorisedAPICalls(5)
            thisAPIKey.HashRequired = thisReader("APIHashRequired").ToString()
            thisAPIKey.ReasonRequired = thisReader("APIReasonRequired").ToString()
          Else
            ' Folders carry no permissions, so every permission field, HashRequired and
            ' ReasonRequired are set to the literal NA.
            thisAPIKey.RetrievePasswords = "NA"
            thisAPIKey.UpdatePasswords = "NA"
            thisAPIKey.AddPasswords = "NA"
            thisAPIKey.RetrieveHistory = "NA"
            thisAPIKey.ReturnBlankPasswords = "NA"
            thisAPIKey.ReturnBlankPasswordsGenericFields = "NA"
            thisAPIKey.HashRequired = "NA"
            thisAPIKey.ReasonRequired = "NA"
          End If
          thisAPIKey.AllowedIPRanges = AES_Decrypt(Common.CheckNullByte(thisReader("APIAllowedIPRanges")))

          theseAPIKeys.Add(thisAPIKey)
        End While
      Else
        ' Unlike the other checks, this call passes False as its last argument, and theseAPIKeys
        ' is still empty at this point.
        Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, "There are no Shared Password Lists or Folders where the API Key has been specified.", False)
      End If

      ' The reader is closed and the command disposed inside the Using block, before the
      ' connection itself is disposed.
      thisReader.Close()
      thisCommand.Dispose()
    End Using

    Return theseAPIKeys
  End Function

End Class
