' Serves a Web API for downloading and uploading documents attached to password records, password
' lists and folders, with their contents stored encrypted in SQL Server. Each GET action runs the
' maintenance, anonymous-API, IP-range and API-key checks through Common and SystemSettings, loads
' the document row, writes a "Document Viewed" audit entry, then decrypts the content and returns
' it as a file attachment. Each POST action resolves the API key from the query string or the
' APIKey header and loads the owning record with QueryPasswordDetails or QueryPasswordListDetails.
' It then hands the raw request body to UploadDocument or UploadPasswordListDocument, which insert
' or overwrite by document name and audit the upload. The stored document's ID and name are read
' back through the matching Query...DocumentProperties helper and returned with 201 Created.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' ActionName groups the routes into Password, PasswordList and Folder. Each group has a pair of
''' GET overloads, one taking APIKey as a parameter and one reading it only from the header, plus
''' one POST. The database helpers at the bottom are Shared and each opens its own connection from
''' the configured connection string, so they hold no state between calls and need no controller
''' instance.
''' </summary>
Public Class DocumentController
    Inherits ApiController

#Region "GET"

    '/// <summary>
    '/// Perform a GET call to download a Password document.
    '/// </summary>
    <ActionName("Password")>
    Function GetPasswordDocument(ByVal id As Integer, ByVal APIKey As String) As HttpResponseMessage
        ' Assigned only inside the row loop below, where each pass builds a fresh OK response from
        ' that row.
        Dim response As HttpResponseMessage = Nothing

        ' Checks in this overload run in this order: maintenance mode, the query-string key
        ' policy, the anonymous-API switch, then the allowed IP ranges.
        Common.CheckMaintenanceMode()

        ' VB's And evaluates both operands. A Nothing APIKey compares equal to "" in VB string
        ' comparison, so a request with no query-string key never meets this condition. Only a
        ' non-empty key sent while PreventAPIKeyQS is on does.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        ' Every action in this controller tests this system-wide switch before it touches the
        ' database.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' ValidIPAddress is read from SystemSettings as a property; no client address is passed
        ' from this method.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' The empty table created on the line above is replaced by the one
        ' Common.QueryPasswordDocument returns for this document ID.
        Dim p As DataTable = New DataTable
        p = Common.QueryPasswordDocument(id)

        ' With no matching row the id is echoed in the message; for example, id 57 gives "A
        ' Password Document of ID '57' was not found in the database."
        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password Document of ID '{0}' was not found in the database.", id), True)
        Else
            ' The key can only be validated after the lookup, because the owning list is known
            ' only from the row's PasswordListID. A key is therefore accepted for a document only
            ' if ValidateAPIKey approves it for that document's list.
            For Each r As DataRow In p.Rows
                ' IsNothing catches a key that was never bound. An empty string is not Nothing, so
                ' "" is passed on to ValidateAPIKey like any other value.
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                ' The Reason header is optional. Only its first value is taken, and an absent or
                ' empty header leaves the audit text unchanged.
                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The audit text names the document, the password's Title and its list. For
                ' example, a document "vpn.cfg" on password "Router" in list "Network" yields "...
                ' 'vpn.cfg' ... 'Router' (Network)."
                Dim auditString As String = "A Password Document call '" & r.Item("DocumentName") & "' was retrieved from the Passwordstate API for the Password record '" & r.Item("Title").ToString & "' (" & r.Item("PasswordList").ToString & ")."
                ' A non-empty reason is appended as a sentence; for example, Reason "quarterly
                ' check" adds " Reason = quarterly check."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                ' The audit entry receives both the list ID and the password ID as strings, so the
                ' view is recorded against the specific password record as well as its list.
                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, r.Item("PasswordID").ToString, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                ' The audit entry above is written before decryption, so a view is logged even if
                ' the decryption step that follows fails.
                response = Request.CreateResponse(HttpStatusCode.OK)
                ' The upload helpers below store content as Crypto.AES_Encrypt of
                ' Text.Encoding.Default.GetString(bytes). Here Crypto.AES_Decrypt returns that
                ' string, and Default.GetBytes turns it back into bytes. The encoding used here
                ' and the one used on upload must therefore stay the same.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                ' The byte array is wrapped in a MemoryStream, and StreamContent reads it from
                ' there when the response body is sent.
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                ' An attachment disposition with FileName set to the stored DocumentName tells the
                ' client to save the body under the name it was uploaded with.
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        ' The table is disposed after the loop; the response content no longer depends on it,
        ' because the bytes were already copied into the stream.
        p.Dispose()

        Return response
    End Function

    ''' <summary>
    ''' This header-only overload takes no APIKey parameter, so it skips the PreventAPIKeyQS test
    ''' and requires the key in the APIKey request header.
    ''' </summary>
    <ActionName("Password")>
    Function GetPasswordDocument(ByVal id As Integer) As HttpResponseMessage
        Dim response As HttpResponseMessage = Nothing

        ' The order differs from the query-string overload: maintenance mode, then IP ranges, then
        ' the anonymous-API switch, then the header's presence.
        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' HttpHeaders.GetValues throws when the named header is absent, so the header's presence
        ' is tested before it is read.
        If Request.Headers.Contains("APIKey") = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
        End If

        ' Only the first APIKey header value is used. If a request carries two APIKey headers, "a"
        ' then "b", the key is "a".
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        Dim p As DataTable = New DataTable
        ' This looks up the same document query as the query-string overload, so both routes
        ' return identical content for the same id.
        p = Common.QueryPasswordDocument(id)

        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password Document of ID '{0}' was not found in the database.", id), True)
        Else
            For Each r As DataRow In p.Rows
                ' This guards the value from FirstOrDefault; from there, validation against the
                ' row's PasswordListID matches the query-string overload.
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The audit text and arguments match the query-string overload, so log entries do
                ' not reveal which way the key was supplied.
                Dim auditString As String = "A Password Document call '" & r.Item("DocumentName") & "' was retrieved from the Passwordstate API for the Password record '" & r.Item("Title").ToString & "' (" & r.Item("PasswordList").ToString & ")."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, r.Item("PasswordID").ToString, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                response = Request.CreateResponse(HttpStatusCode.OK)
                ' Decoding mirrors the upload path: the AES_Decrypt string is turned into bytes
                ' with the system default encoding.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                ' The stored DocumentName becomes the download file name in the
                ' Content-Disposition header.
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        p.Dispose()

        Return response
    End Function


    '/// <summary>
    '/// Perform a GET call to download a Password List document.
    '/// </summary>
    <ActionName("PasswordList")>
    Function GetPasswordListDocument(id As String, ByVal APIKey As String) As HttpResponseMessage
        ' Declared before any check runs, and assigned only when a row is found.
        Dim response As HttpResponseMessage = Nothing
        ' The table is declared up front here and filled later from
        ' Common.QueryPasswordListDocument.
        Dim p As DataTable = New DataTable

        ' In this overload the query-string policy is checked first, before the anonymous switch,
        ' maintenance mode and IP ranges; the same Nothing-equals-"" rule applies to APIKey.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' id is kept as a String and passed unchanged to the list-document query.
        p = Common.QueryPasswordListDocument(id)

        If p.Rows.Count = 0 Then
            ' The not-found message names a Password List Document, for example "A Password List
            ' Document of ID '12' was not found in the database."
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password List Document of ID '{0}' was not found in the database.", id), True)
        Else
            For Each r As DataRow In p.Rows
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The row's PasswordListID is the list that owns the document, and the key
                    ' must be valid for that list.
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The audit text names only the list, because a list document is not tied to one
                ' password record. For example, "... 'policy.docx' was retrieved via ... the
                ' Password List 'Finance'."
                Dim auditString As String = "A Password List Document call '" & r.Item("DocumentName") & "' was retrieved via the Passwordstate API for the Password List '" & r.Item("PasswordList").ToString & "'."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                ' 0 is passed as the password ID, so the entry is recorded against the list alone.
                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                response = Request.CreateResponse(HttpStatusCode.OK)
                ' The content goes through the same decrypt-then-Default.GetBytes path as password
                ' documents, matching how UploadPasswordListDocument stores it.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        ' The data table is released once the response content has been built.
        p.Dispose()

        Return response
    End Function

    ''' <summary>
    ''' This header-key variant of the list download reads the key only from the APIKey header.
    ''' </summary>
    <ActionName("PasswordList")>
    Function GetPasswordListDocument(id As String) As HttpResponseMessage
        Dim response As HttpResponseMessage = Nothing

        Common.CheckMaintenanceMode()

        ' Checks run in this order: maintenance mode, IP ranges, the anonymous-API switch, then
        ' the key header.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' The header's presence is tested first, because GetValues on a missing header throws
        ' rather than returning an empty set.
        If Request.Headers.Contains("APIKey") = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
        End If
        ' FirstOrDefault takes the first APIKey header value when several are sent.
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        Dim p As DataTable = New DataTable
        ' The list-document row supplies the PasswordListID, list name and stored content used
        ' below.
        p = Common.QueryPasswordListDocument(id)

        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password List Document of ID '{0}' was not found in the database.", id), True)
        Else
            For Each r As DataRow In p.Rows
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The key is validated per row against the owning list, exactly as in the
                    ' query-string variant.
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The wording matches the query-string variant, so both routes log identical
                ' entries.
                Dim auditString As String = "A Password List Document call '" & r.Item("DocumentName") & "' was retrieved via the Passwordstate API for the Password List '" & r.Item("PasswordList").ToString & "'."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                ' The password ID argument is 0 here as well, because list documents carry no
                ' password record.
                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                response = Request.CreateResponse(HttpStatusCode.OK)
                ' Content written by UploadPasswordListDocument is decrypted and re-encoded with
                ' the default encoding.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        ' The data table is disposed before returning.
        p.Dispose()

        Return response
    End Function


    '/// <summary>
    '/// Perform a GET call to download a Folder document.
    '/// </summary>
    <ActionName("Folder")>
    Function GetFolderDocument(id As String, ByVal APIKey As String) As HttpResponseMessage
        ' Stays Nothing until a document row has been processed.
        Dim response As HttpResponseMessage = Nothing
        Dim p As DataTable = New DataTable

        ' A non-empty query-string key is refused when PreventAPIKeyQS is set; a missing key reads
        ' as "" and passes this test.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' In this overload maintenance mode is checked after the key policy and the anonymous
        ' switch.
        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        ' Folder documents come from their own query, Common.QueryFolderDocument. The rows it
        ' returns still carry PasswordListID, PasswordList, DocumentName and DocumentContent
        ' columns, which the loop relies on.
        p = Common.QueryFolderDocument(id)

        If p.Rows.Count = 0 Then
            ' The not-found message names a Folder Document; for example, id 9 gives "A Folder
            ' Document of ID '9' was not found in the database."
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Folder Document of ID '{0}' was not found in the database.", id), True)
        Else
            For Each r As DataRow In p.Rows
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The key is validated against the row's PasswordListID column, so folder
                    ' access is decided by the same ValidateAPIKey call as list access.
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The folder's display name is read from the row's PasswordList column. For
                ' example, folder "Shared" and document "readme.txt" give "... 'readme.txt' ...
                ' for the Folder 'Shared'."
                Dim auditString As String = "A Password List Document call '" & r.Item("DocumentName") & "' was retrieved via the Passwordstate API for the Folder '" & r.Item("PasswordList").ToString & "'."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                ' As with lists, the password ID argument is 0.
                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                response = Request.CreateResponse(HttpStatusCode.OK)
                ' Decoding matches UploadPasswordListDocument, which also stores folder uploads.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        ' The table is disposed once the loop has copied the content into the response.
        p.Dispose()

        Return response
    End Function

    ''' <summary>
    ''' This header-key variant of the folder download takes its key only from the APIKey request
    ''' header.
    ''' </summary>
    <ActionName("Folder")>
    Function GetFolderDocument(id As String) As HttpResponseMessage
        Dim response As HttpResponseMessage = Nothing

        ' Checks run in this order: maintenance mode, IP ranges, the anonymous-API switch, then
        ' the APIKey header.
        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        ' Presence is checked before GetValues, which throws for an absent header.
        If Request.Headers.Contains("APIKey") = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
        End If

        ' With repeated APIKey headers, only the first value is used.
        Dim APIKey As String = Request.Headers.GetValues("APIKey").FirstOrDefault()

        Dim p As DataTable = New DataTable
        ' The same folder query is used as in the query-string overload.
        p = Common.QueryFolderDocument(id)

        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Folder Document of ID '{0}' was not found in the database.", id), True)
        Else
            For Each r As DataRow In p.Rows
                If IsNothing(APIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The key must be valid for the PasswordListID recorded on the folder document
                    ' row.
                    If Common.ValidateAPIKey(r.Item("PasswordListID"), APIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for DocumentID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' Folder audit wording here matches the query-string folder route.
                Dim auditString As String = "A Password List Document call '" & r.Item("DocumentName") & "' was retrieved via the Passwordstate API for the Folder '" & r.Item("PasswordList").ToString & "'."
                If reason <> "" Then
                    auditString = auditString & " Reason = " & reason & "."
                End If

                Common.AddAuditing("Document Viewed", auditString, r.Item("PasswordListID").ToString, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

                response = Request.CreateResponse(HttpStatusCode.OK)
                ' The stored encrypted text is decrypted and turned back into bytes with the
                ' system default encoding.
                Dim document = Text.Encoding.Default.GetBytes(Passwordstate.Crypto.AES_Decrypt(r.Item("DocumentContent")))
                Dim docStream = New IO.MemoryStream(document)
                response.Content = New StreamContent(docStream)
                response.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment")
                response.Content.Headers.ContentDisposition.FileName = r.Item("DocumentName")
            Next
        End If

        ' The data table is disposed before the response is returned.
        p.Dispose()

        Return response
    End Function

#End Region

#Region "POST"

    '/// <summary>
    '/// Perform a POST call to upload a Password document.
    <HttpPostAttribute>
    <ActionName("Password")>
    Function AddPasswordDocument(id As String, DocumentName As String, Optional APIKey As String = "", Optional DocumentDescription As String = "") As HttpResponseMessage
        ' Set once per owning row in the loop below, to a 201 response carrying the new or updated
        ' document's properties.
        Dim response As HttpResponseMessage = Nothing
        ' This holds the byte length of the uploaded body, not of the encrypted text that is
        ' stored.
        Dim FileSize As Integer = 0
        ' This is resolved below from either the query string or the APIKey header, and is the
        ' only key later validated.
        Dim MyAPIKey As String = ""

        ' The POST actions check the anonymous-API switch first, then maintenance mode, then key
        ' resolution, and only then IP ranges.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' We need to have this check here for those SDKs/PowerShell APIs that cater for POST calls that have parameters passed via the query string
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            ' The optional parameter defaults to "", so this branch runs only when a non-empty key
            ' arrived as a parameter while query-string keys are disallowed.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        ElseIf APIKey <> "" Then
            ' For example, with PreventAPIKeyQS off and ?APIKey=k, MyAPIKey becomes k and any
            ' APIKey header is ignored.
            MyAPIKey = APIKey
        Else
            ' Without a parameter key the header becomes mandatory, and its presence is tested
            ' because GetValues throws on a missing header.
            If Request.Headers.Contains("APIKey") = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
            End If

            ' The first APIKey header value wins when several are present.
            MyAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' In the POST actions the IP-range check comes after key resolution.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim p As DataTable = New DataTable
        ' id here is a password ID. The lookup returns its Title, PasswordListID and list name,
        ' and no row if the password or its list is missing.
        p = QueryPasswordDetails(id)

        If p.Rows.Count = 0 Then
            ' A missing password gives a message such as "A Password record of ID '88' was not
            ' found in the database."
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password record of ID '{0}' was not found in the database.", id), True)
        Else
            For Each pRow As DataRow In p.Rows
                If IsNothing(MyAPIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The upload is allowed only when the key validates for the list that owns the
                    ' password.
                    If Common.ValidateAPIKey(pRow("PasswordListID"), MyAPIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The whole request body is read as the file's raw bytes, and .Result blocks the
                ' thread until the read completes.
                Dim content As Byte() = Request.Content.ReadAsByteArrayAsync().Result
                ' For example, a 3,072-byte file sets FileSize to 3072, and this value is stored
                ' even though the saved content is the longer encrypted text.
                FileSize = content.Length

                ' UploadDocument either creates a document or overwrites the one with the same
                ' name on this password. Either way it returns the document's ID, which the
                ' property lookup below needs.
                Dim documentID As Integer = UploadDocument(id, pRow("PasswordListID"), pRow("Title").ToString, pRow("PasswordList").ToString, DocumentDescription, DocumentName, content, FileSize, reason)

                ' Now fetch freshly added record, and then we'll return some data back in the response
                Dim myDocument As New List(Of DocumentProperties)
                ' The read-back returns DocumentID and DocumentName from PasswordDocuments, giving
                ' the caller the ID to use for later GETs.
                myDocument = QueryPasswordDocumentProperties(documentID)

                p.Dispose()
                ' Clearing the reference lets the body bytes be collected before the response is
                ' sent.
                content = Nothing

                ' The first element is the row for the ID UploadDocument just returned, sent back
                ' with 201 Created.
                response = Request.CreateResponse(Of DocumentProperties)(HttpStatusCode.Created, myDocument(0))
            Next
        End If

        Return response
    End Function


    '/// <summary>
    '/// Perform a POST call to upload a Password List document.
    <HttpPostAttribute>
    <ActionName("PasswordList")>
    Function AddPasswordListDocument(id As String, DocumentName As String, Optional APIKey As String = "", Optional DocumentDescription As String = "") As HttpResponseMessage
        ' Holds the 201 response once the list has been found and the upload stored.
        Dim response As HttpResponseMessage = Nothing
        Dim FileSize As Integer = 0
        Dim MyAPIKey As String = ""

        ' As in the password upload, the anonymous switch is checked before maintenance mode.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' We need to have this check here for those SDKs/PowerShell APIs that cater for POST calls that have parameters passed via the query string
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            ' A key passed as a parameter is refused outright when PreventAPIKeyQS is set, even if
            ' it would otherwise validate.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        ElseIf APIKey <> "" Then
            ' The parameter key is used as-is and the APIKey header is not read.
            MyAPIKey = APIKey
        Else
            If Request.Headers.Contains("APIKey") = False Then
                ' Messages in this action name the PasswordListID rather than a PasswordID.
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
            End If

            ' The header path runs only when no parameter key was supplied.
            MyAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' The IP-range check runs only after the key source has been settled.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim p As DataTable = New DataTable
        ' id is a password list ID, and the returned row supplies the list name used in the audit
        ' text.
        p = QueryPasswordListDetails(id)

        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Password List record of ID '{0}' was not found in the database.", id), True)
        Else
            For Each pRow As DataRow In p.Rows
                If IsNothing(MyAPIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' The key must validate for the target list itself.
                    If Common.ValidateAPIKey(pRow("PasswordListID"), MyAPIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The raw body bytes are the document; their count becomes FileSize.
                Dim content As Byte() = Request.Content.ReadAsByteArrayAsync().Result
                FileSize = content.Length

                ' Folder is False, so the upload is audited with Password List wording; the list
                ' ID is the id passed in.
                Dim documentID As Integer = UploadPasswordListDocument(id, pRow("PasswordList").ToString, DocumentDescription, DocumentName, content, FileSize, False, reason)

                ' Now fetch freshly added record, and then we'll return some data back in the response
                Dim myDocument As New List(Of DocumentProperties)
                ' The stored row is read back from PasswordListDocuments for the response body.
                myDocument = QueryPasswordListDocumentProperties(documentID)

                p.Dispose()
                content = Nothing

                ' The caller receives the document ID and name of the row just written.
                response = Request.CreateResponse(Of DocumentProperties)(HttpStatusCode.Created, myDocument(0))
            Next
        End If

        Return response
    End Function


    '/// <summary>
    '/// Perform a POST call to upload a Folder document.
    <HttpPostAttribute>
    <ActionName("Folder")>
    Function AddFolderDocument(id As String, DocumentName As String, Optional APIKey As String = "", Optional DocumentDescription As String = "") As HttpResponseMessage
        ' Holds the 201 response for the folder upload.
        Dim response As HttpResponseMessage = Nothing
        Dim FileSize As Integer = 0
        Dim MyAPIKey As String = ""

        ' Checks start with the anonymous-API switch, as in the other POST actions.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' We need to have this check here for those SDKs/PowerShell APIs that cater for POST calls that have parameters passed via the query string
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            ' A non-empty parameter key is refused while PreventAPIKeyQS is on.
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        ElseIf APIKey <> "" Then
            ' With the policy off, a parameter key takes priority over any header.
            MyAPIKey = APIKey
        Else
            If Request.Headers.Contains("APIKey") = False Then
                ' This missing-header message names the Folder by its id.
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for Folder '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
            End If

            MyAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' The IP-range check follows key resolution.
        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim p As DataTable = New DataTable
        ' The folder id is looked up with QueryPasswordListDetails, so it must exist as a
        ' PasswordListID in the PasswordLists table, or the folder is reported as not found.
        p = QueryPasswordListDetails(id)

        If p.Rows.Count = 0 Then
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("A Folder record of ID '{0}' was not found in the database.", id), True)
        Else
            For Each pRow As DataRow In p.Rows
                If IsNothing(MyAPIKey) Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for FolderID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                Else
                    ' Validation uses the PasswordListID from that PasswordLists row, which is the
                    ' folder's own ID.
                    If Common.ValidateAPIKey(pRow("PasswordListID"), MyAPIKey) = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for FolderID '{0}'. Please check the API Key value has been specified, and is correct.", id), True)
                    End If
                End If

                Dim reason As String = ""
                If Request.Headers.Contains("Reason") Then
                    reason = Request.Headers.GetValues("Reason").FirstOrDefault()
                End If

                ' The request body is taken whole as the file content.
                Dim content As Byte() = Request.Content.ReadAsByteArrayAsync().Result
                FileSize = content.Length

                ' Folder is True, so the document is stored exactly like a list document and only
                ' the audit wording changes to name a Folder.
                Dim documentID As Integer = UploadPasswordListDocument(id, pRow("PasswordList").ToString, DocumentDescription, DocumentName, content, FileSize, True, reason)

                ' Now fetch freshly added record, and then we'll return some data back in the response
                Dim myDocument As New List(Of DocumentProperties)
                ' Read back from PasswordListDocuments, the same table that list uploads use.
                myDocument = QueryPasswordListDocumentProperties(documentID)

                p.Dispose()
                content = Nothing

                ' The response carries the ID and name of the stored folder document.
                response = Request.CreateResponse(Of DocumentProperties)(HttpStatusCode.Created, myDocument(0))
            Next
        End If

        Return response
    End Function

#End Region

    ''' <summary>
    ''' Returns zero or one DocumentProperties for a PasswordDocuments row, and an empty list when
    ''' no row has that ID. DocumentID is copied from the argument, not from the column, while
    ''' DocumentName comes from the row.
    ''' </summary>
    Public Shared Function QueryPasswordDocumentProperties(DocumentID As String) As IEnumerable(Of DocumentProperties)
        Dim SQL As String = ""
        Dim results As New List(Of DocumentProperties)

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()
            Dim command As New SqlCommand
            SQL = "SELECT DocumentID, DocumentName "
            SQL += "FROM [PasswordDocuments] "
            SQL += "WHERE (DocumentID = @DocumentID)"
            Dim myCommand As New SqlCommand(SQL, sqlConnection1)
            ' The ID is bound as a named SqlClient parameter, so the value is never spliced into
            ' the SQL text.
            myCommand.Parameters.AddWithValue("@DocumentID", DocumentID)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            If myReader.HasRows Then
                While myReader.Read()
                    Dim newObj As New DocumentProperties
                    ' The result echoes the ID string passed in; for example, "15" gives
                    ' DocumentID 15 when assigned.
                    newObj.DocumentID = DocumentID
                    newObj.DocumentName = myReader.Item("DocumentName").ToString
                    results.Add(newObj)
                End While
            End If
        End Using

        Return results
    End Function

    ''' <summary>
    ''' This is the list and folder counterpart of QueryPasswordDocumentProperties. It reads the
    ''' PasswordListDocuments table, with the same empty-list result when no row matches.
    ''' </summary>
    Public Shared Function QueryPasswordListDocumentProperties(DocumentID As String) As IEnumerable(Of DocumentProperties)
        Dim SQL As String = ""
        Dim results As New List(Of DocumentProperties)

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()
            Dim command As New SqlCommand
            SQL = "SELECT DocumentID, DocumentName "
            SQL += "FROM [PasswordListDocuments] "
            SQL += "WHERE (DocumentID = @DocumentID)"
            Dim myCommand As New SqlCommand(SQL, sqlConnection1)
            ' The DocumentID is bound by name through SqlClient.
            myCommand.Parameters.AddWithValue("@DocumentID", DocumentID)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            If myReader.HasRows Then
                While myReader.Read()
                    Dim newObj As New DocumentProperties
                    ' As in the password variant, the ID comes from the argument and only the name
                    ' comes from the row.
                    newObj.DocumentID = DocumentID
                    newObj.DocumentName = myReader.Item("DocumentName").ToString
                    results.Add(newObj)
                End While
            End If
        End Using

        Return results
    End Function

    ''' <summary>
    ''' Stores an uploaded file against a password, keyed on the PasswordID and DocumentName pair.
    ''' Re-uploading the same name to the same password rewrites content, description, timestamp and
    ''' size in place, keeping its ID and GUID, while a new name inserts a row. After the write it
    ''' audits "Document Uploaded" and returns the document ID.
    ''' </summary>
    Public Shared Function UploadDocument(PasswordID As Integer, PasswordListID As Integer, Title As String, PasswordList As String, DocumentDescription As String, DocumentName As String, DocumentContent As Object, FileSize As String, MyReason As String) As Integer
        Dim DocumentID As Integer = 0

        Dim SQL As String = ""

        ' OLE DB is reached by prefixing a provider to the configured connection string.
        ' OleDbCommand binds ? placeholders by position, so the order of the AddWithValue calls
        ' must follow the placeholders; the names given here do not affect binding.
        Dim sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim myCmd As New OleDbCommand(SQL, sqlConnection1)
        Dim myReader As OleDbDataReader = Nothing
        Try
        sqlConnection1.Open()

        SQL = "SELECT DocumentID "
        SQL += "FROM [PasswordDocuments] "
        ' The placeholder order is PasswordID then DocumentName, matching the two AddWithValue
        ' calls below.
        SQL += "WHERE (PasswordID = ?) AND (DocumentName = ?)"

        myCmd = New OleDbCommand(SQL, sqlConnection1)
        myCmd.Parameters.AddWithValue("PasswordID", PasswordID)
        myCmd.Parameters.AddWithValue("DocumentName", DocumentName)
        myReader = myCmd.ExecuteReader()

        ' If several rows share the name, the loop keeps the last ID read. No match leaves
        ' DocumentID at 0, which selects the insert branch.
        If myReader.HasRows Then
            While myReader.Read()
                DocumentID = myReader.Item("DocumentID")
            End While
        End If

        Finally
        ' The reader, command and lookup connection are released in this Finally before the write
        ' opens a second connection.
        If myReader IsNot Nothing Then myReader.Dispose()
        myCmd.Dispose()
        sqlConnection1.Dispose()
        End Try

        ' 0 means no existing document with this name on this password.
        If DocumentID = 0 Then
            ' Add record
            Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' NOCOUNT suppresses the insert's row-count result, so ExecuteScalar reads the value
            ' of SELECT @@IDENTITY, the identity created by this INSERT on the same connection.
            SQL = "SET NOCOUNT ON "
            SQL += "INSERT INTO [PasswordDocuments] (DocumentName, DocumentDescription, DocumentContent, Modified, ModifiedBy, FileSize, PasswordID, GUID) "
            SQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?) "
            SQL += "SELECT @@IDENTITY "
            SQL += "SET NOCOUNT OFF"

            Dim sqlCmd2 As New OleDbCommand(SQL, sqlConnection2)
            Try
            sqlCmd2.Parameters.AddWithValue("DocumentName", DocumentName)
            sqlCmd2.Parameters.AddWithValue("DocumentDescription", DocumentDescription)
            ' The bytes are turned into a string with the system default encoding and then
            ' AES-encrypted. The download actions reverse this with AES_Decrypt and
            ' Default.GetBytes.
            sqlCmd2.Parameters.AddWithValue("DocumentContent", Passwordstate.Crypto.AES_Encrypt(Text.Encoding.Default.GetString(DocumentContent)))
            ' The timestamp comes from Common.GetCurrentDateTime, and the modifier is recorded as
            ' the literal "Web API".
            sqlCmd2.Parameters.AddWithValue("Modified", Common.GetCurrentDateTime())
            sqlCmd2.Parameters.AddWithValue("ModifiedBy", "Web API")
            ' FileSize is the original byte count measured by the caller, not the length of the
            ' encrypted text.
            sqlCmd2.Parameters.AddWithValue("FileSize", FileSize)
            sqlCmd2.Parameters.AddWithValue("PasswordID", PasswordID)
            ' The GUID column is filled from Crypto.GenerateHMACHash of the PasswordID, and only
            ' on insert; the update branch leaves it unchanged.
            sqlCmd2.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(PasswordID))

            ' The connection is opened only after all eight parameters are bound, and the Finally
            ' below disposes the command and connection even if the insert fails.
            sqlConnection2.Open()
            ' The identity value returned by ExecuteScalar is converted to Integer on assignment
            ' and becomes the method's result.
            DocumentID = sqlCmd2.ExecuteScalar()
            sqlConnection2.Close()

            Finally
            sqlCmd2.Dispose()
            sqlConnection2.Dispose()
            End Try
        Else
            ' Update existing record
            Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' The update never changes PasswordID or GUID. DocumentName is written back with the
            ' same value it was matched on.
            SQL = "UPDATE [PasswordDocuments] SET DocumentName = ?, DocumentDescription = ?, DocumentContent = ?, Modified = ?, ModifiedBy = ?, FileSize = ? "
            SQL += "WHERE (DocumentID = ?) "

            Dim sqlCmd2 As New OleDbCommand(SQL, sqlConnection2)
            Try
            sqlCmd2.Parameters.AddWithValue("DocumentName", DocumentName)
            sqlCmd2.Parameters.AddWithValue("DocumentDescription", DocumentDescription)
            sqlCmd2.Parameters.AddWithValue("DocumentContent", Passwordstate.Crypto.AES_Encrypt(Text.Encoding.Default.GetString(DocumentContent)))
            sqlCmd2.Parameters.AddWithValue("Modified", Common.GetCurrentDateTime())
            sqlCmd2.Parameters.AddWithValue("ModifiedBy", "Web API")
            sqlCmd2.Parameters.AddWithValue("FileSize", FileSize)
            ' DocumentID is bound last to match the WHERE placeholder that follows the six SET
            ' placeholders.
            sqlCmd2.Parameters.AddWithValue("DocumentID", DocumentID)

            sqlConnection2.Open()
            ' ExecuteNonQuery is used because the update returns no new ID; DocumentID already
            ' holds the existing one.
            sqlCmd2.ExecuteNonQuery()
            sqlConnection2.Close()

            Finally
            sqlCmd2.Dispose()
            sqlConnection2.Dispose()
            End Try

        End If

        ' The audit follows either branch, so overwrites and new uploads are logged identically.
        ' For example, "... uploaded the document 'key.pem' for the Password record 'Web01'
        ' (Servers)."
        Dim auditString As String = "The Web API (WebAPI) uploaded the document '" & DocumentName & "' for the Password record '" & Title & "' (" & PasswordList & ")."
        If MyReason <> "" Then
            auditString = auditString & " Reason = " & MyReason & "."
        End If

        ' The IDs are passed here as integers, unlike the string IDs in the GET actions.
        Common.AddAuditing("Document Uploaded", auditString, PasswordListID, PasswordID, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")

        ' This is the new identity on insert, or the matched ID on update.
        Return DocumentID

    End Function

    ''' <summary>
    ''' Same insert-or-update flow as UploadDocument, but on PasswordListDocuments and keyed on the
    ''' PasswordListID and DocumentName pair. Both list uploads and folder uploads end up in this
    ''' table. The Folder flag only switches the audit text between Folder and Password List
    ''' wording.
    ''' </summary>
    Public Shared Function UploadPasswordListDocument(PasswordListID As Integer, PasswordList As String, DocumentDescription As String, DocumentName As String, DocumentContent As Object, FileSize As String, Folder As Boolean, MyReason As String) As Integer
        Dim DocumentID As Integer = 0

        Dim SQL As String = ""

        ' The provider prefix turns the configured connection string into an OLE DB one, and
        ' parameters are bound positionally.
        Dim sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim myCmd As New OleDbCommand(SQL, sqlConnection1)
        Dim myReader As OleDbDataReader = Nothing
        Try
        sqlConnection1.Open()

        SQL = "SELECT DocumentID "
        SQL += "FROM [PasswordListDocuments] "
        ' PasswordListID binds to the first ? and DocumentName to the second, in AddWithValue
        ' order.
        SQL += "WHERE (PasswordListID = ?) AND (DocumentName = ?)"

        myCmd = New OleDbCommand(SQL, sqlConnection1)
        myCmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
        myCmd.Parameters.AddWithValue("DocumentName", DocumentName)
        myReader = myCmd.ExecuteReader()

        If myReader.HasRows Then
            While myReader.Read()
                ' The last matching row's ID is kept; with no match, 0 selects the insert.
                DocumentID = myReader.Item("DocumentID")
            End While
        End If

        Finally
        ' The lookup's reader and connection are closed before the write connection is opened.
        If myReader IsNot Nothing Then myReader.Dispose()
        myCmd.Dispose()
        sqlConnection1.Dispose()
        End Try

        If DocumentID = 0 Then
            ' Add record
            Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQL = "SET NOCOUNT ON "
            SQL += "INSERT INTO [PasswordListDocuments] (DocumentName, DocumentDescription, DocumentContent, Modified, ModifiedBy, FileSize, PasswordListID, GUID) "
            SQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?) "
            ' With NOCOUNT on, ExecuteScalar receives the @@IDENTITY value of the new list
            ' document row.
            SQL += "SELECT @@IDENTITY "
            SQL += "SET NOCOUNT OFF"

            Dim sqlCmd2 As New OleDbCommand(SQL, sqlConnection2)
            Try
            sqlCmd2.Parameters.AddWithValue("DocumentName", DocumentName)
            sqlCmd2.Parameters.AddWithValue("DocumentDescription", DocumentDescription)
            ' The encoding and encryption match UploadDocument, so the GET list and folder routes
            ' can decode the content the same way.
            sqlCmd2.Parameters.AddWithValue("DocumentContent", Passwordstate.Crypto.AES_Encrypt(Text.Encoding.Default.GetString(DocumentContent)))
            sqlCmd2.Parameters.AddWithValue("Modified", Common.GetCurrentDateTime())
            sqlCmd2.Parameters.AddWithValue("ModifiedBy", "Web API")
            sqlCmd2.Parameters.AddWithValue("FileSize", FileSize)
            sqlCmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
            ' The GUID is derived from the PasswordListID via Crypto.GenerateHMACHash, and only
            ' when the row is inserted.
            sqlCmd2.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(PasswordListID))

            sqlConnection2.Open()
            DocumentID = sqlCmd2.ExecuteScalar()
            sqlConnection2.Close()

            Finally
            sqlCmd2.Dispose()
            sqlConnection2.Dispose()
            End Try
        Else
            ' Update existing record
            Dim sqlConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' The overwrite keeps PasswordListID and GUID and refreshes the name, description,
            ' content, time, modifier and size.
            SQL = "UPDATE [PasswordListDocuments] SET DocumentName = ?, DocumentDescription = ?, DocumentContent = ?, Modified = ?, ModifiedBy = ?, FileSize = ? "
            SQL += "WHERE (DocumentID = ?) "

            Dim sqlCmd2 As New OleDbCommand(SQL, sqlConnection2)
            Try
            sqlCmd2.Parameters.AddWithValue("DocumentName", DocumentName)
            sqlCmd2.Parameters.AddWithValue("DocumentDescription", DocumentDescription)
            sqlCmd2.Parameters.AddWithValue("DocumentContent", Passwordstate.Crypto.AES_Encrypt(Text.Encoding.Default.GetString(DocumentContent)))
            sqlCmd2.Parameters.AddWithValue("Modified", Common.GetCurrentDateTime())
            sqlCmd2.Parameters.AddWithValue("ModifiedBy", "Web API")
            sqlCmd2.Parameters.AddWithValue("FileSize", FileSize)
            ' The document ID is bound last for the WHERE clause.
            sqlCmd2.Parameters.AddWithValue("DocumentID", DocumentID)

            sqlConnection2.Open()
            sqlCmd2.ExecuteNonQuery()
            sqlConnection2.Close()

            Finally
            sqlCmd2.Dispose()
            sqlConnection2.Dispose()
            End Try

        End If

        ' Both audit branches pass 0 as the password ID; only the sentence differs. For example,
        ' "... uploaded the document 'plan.xlsx' to the Folder 'Ops'." versus "... to the Password
        ' List 'Ops'."
        If Folder Then
            Dim auditString As String = "The Web API (WebAPI) uploaded the document '" & DocumentName & "' to the Folder '" & PasswordList & "'."
            If MyReason <> "" Then
                auditString = auditString & " Reason = " & MyReason & "."
            End If
            Common.AddAuditing("Document Uploaded", auditString, PasswordListID, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")
        Else
            Dim auditString As String = "The Web API (WebAPI) uploaded the document '" & DocumentName & "' to the Password List '" & PasswordList & "'."
            If MyReason <> "" Then
                auditString = auditString & " Reason = " & MyReason & "."
            End If
            Common.AddAuditing("Document Uploaded", auditString, PasswordListID, 0, SystemEnums.LogType.WebAPI, "", "WebAPI", "Web API", "Account")
        End If

        ' This is the ID of the inserted or overwritten row, which the POST actions pass to
        ' QueryPasswordListDocumentProperties.
        Return DocumentID

    End Function

    ''' <summary>
    ''' Returns a DataTable of the password's ID, Title, list ID and list name, typed so that the
    ''' IDs are Integer. The POST action reads PasswordListID, Title and PasswordList from it by
    ''' column name.
    ''' </summary>
    Public Shared Function QueryPasswordDetails(PasswordID As String) As DataTable
        Dim SQL As String
        Dim results As New DataTable
        results = New DataTable()
        ' Columns are added in the order Rows.Add fills them below: PasswordID, Title,
        ' PasswordListID, PasswordList.
        results.Columns.Add("PasswordID").DataType = GetType(Integer)
        results.Columns.Add("Title")
        results.Columns.Add("PasswordListID").DataType = GetType(Integer)
        results.Columns.Add("PasswordList")

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            SQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.PasswordListID, PasswordLists.PasswordList "
            SQL += "FROM [Passwords] "
            ' The INNER JOIN drops a password whose PasswordListID has no PasswordLists row, so
            ' such a password reports as not found.
            SQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQL += "WHERE (Passwords.PasswordID = @PasswordID) "

            Dim myCommand As New SqlCommand(SQL, sqlConnection1)
            ' The ID string is bound as a named parameter.
            myCommand.Parameters.AddWithValue("@PasswordID", PasswordID)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            If myReader.HasRows Then
                While myReader.Read()
                    ' The values are positional and follow the column order above; Title and
                    ' PasswordList are stored as strings.
                    results.Rows.Add(myReader.Item("PasswordID"), myReader.Item("Title").ToString, myReader.Item("PasswordListID"), myReader.Item("PasswordList").ToString)
                End While
            End If
            ' The reader is disposed before End Using closes the connection.
            myReader.Dispose()
        End Using

        Return results
    End Function

    ''' <summary>
    ''' Returns the list's ID and name from PasswordLists, or an empty table. Both the password list
    ''' and the folder upload actions use it to confirm that the target exists and to fetch its
    ''' name.
    ''' </summary>
    Public Shared Function QueryPasswordListDetails(PasswordListID As String) As DataTable
        Dim SQL As String
        Dim results As New DataTable
        results = New DataTable()
        ' The column order, PasswordListID then PasswordList, must match the Rows.Add call below.
        results.Columns.Add("PasswordListID").DataType = GetType(Integer)
        results.Columns.Add("PasswordList")

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            SQL = "SELECT PasswordListID, PasswordList "
            SQL += "FROM [PasswordLists] "
            ' Only PasswordLists is queried, so any ID present there passes for both list and
            ' folder uploads.
            SQL += "WHERE (PasswordListID = @PasswordListID) "

            Dim myCommand As New SqlCommand(SQL, sqlConnection1)
            myCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            If myReader.HasRows Then
                While myReader.Read()
                    ' Each row is added positionally as the integer ID followed by the name as a
                    ' string.
                    results.Rows.Add(myReader.Item("PasswordListID"), myReader.Item("PasswordList").ToString)
                End While
            End If
            ' The reader is released inside the Using, ahead of the connection.
            myReader.Dispose()
        End Using

        Return results
    End Function

End Class
