Imports System.Data.OleDb
Imports System.Net.Http
Imports System.Web.Http
Imports System.Configuration

''' <summary>
''' Handles a Web API POST that sends a self-destructing message: either free-form text or the
''' rendered details of one stored password record. The recipient is emailed a link to it. Post runs
''' a chain of setting, IP, API-key and field checks, turns the ExpiresAt code into minutes and
''' wording, and builds the message HTML through PopulatePasswordData and
''' QueryPasswordForSelfDestructMessage when a record is involved. It then fills the notification
''' email from a stored or caller-supplied template. For each row from
''' GetSelfDestructMessageSettings it posts the encrypted message with SendSelfDestructMessage,
''' mails the link with SendEmail and writes an audit entry with AddAuditingData, all sharing one
''' generated link ID.
''' </summary>
Public Class SelfDestructController
    Inherits ApiController

    ''' <summary>
    ''' Every rejection below goes through Common.ShowHttpResponseMessage, and no Return follows
    ''' those calls, so whether processing stops at a failed check is decided inside that helper.
    ''' The optional APIKey argument is the query-string key referred to by the setting check below.
    ''' When it is blank, the key is taken from the request body instead. On success the method
    ''' returns a bare 200 response with no content.
    ''' </summary>
    Public Function Post(SelfDestruct As SelfDestructPost, Optional APIKey As String = "") As HttpResponseMessage

        ' Stays 0 for a free-form message. Otherwise it is set from the record's list row and
        ' passed on to the key check, the rendered body, the service payload and the audit entry.
        Dim PasswordListID As Integer = 0
        ' This is the content that gets encrypted and stored by the self-destruct service, not the
        ' notification email body, which is built separately in obj.
        Dim HTMLBody As String = ""
        ' The link ID generated once per request and reused both in the emailed URL and as UriID
        ' in the service payload.
        Dim ID1 As String = ""
        ' Human-readable lifetime such as "2 hours", substituted for the [ExpirePeriod] token in
        ' the email.
        Dim ExpiresAtText As String = ""

        ' Check to see if Anonymous API access is allowed
        If SystemSettings.AnonAPIAllowed = False
            Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True) 
        End If
    
        Common.CheckMaintenanceMode()

        ' Check to see if the system setting is configured to prevent API Key from being used in Querystrings
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> ""
            ' Only the APIKey argument is tested here, so a key carried in the request body is
            ' still accepted while this setting is on.
            Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True) 
        End If

        ' Now check to see if the system setting allows sending Self Destruct Messages via the API
        If SystemSettings.AllowSelfDestructViaAPI = "False"
            ' The setting is compared with the string "False", so any other stored value leaves
            ' sending via the API enabled.
            Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("As System Setting is preventing sending Self Destruct Messages via the API."), True)
        End If

        ' All sending and auditing happens only when this is not a passive node. On a passive node
        ' the request is answered with 403 and Nothing is returned.
        If Common.PassiveNode = False Then

            ' The allowed-IP check sits inside the non-passive branch, so it is not evaluated on a
            ' passive node.
            If SystemSettings.ValidIPAddress = False
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)      
            End If   

            Dim MyApiKey As String = ""

            ' The APIKey argument takes precedence over SelfDestruct.APIKey. The body value is
            ' read, and required to be non-blank, only when the argument is blank.
            If APIKey <> "" 
                MyApiKey = APIKey
            Else            

                '// Before we start, check to ensure all mandatory values have a non-blank value             
                If SelfDestruct.APIKey = "" 
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key. Please check if the API Key value has been specified, and is correct."), True)      
                End If 

                MyApiKey = SelfDestruct.APIKey
            End If   


            '// Before anything, if no PasswordID was specified, then the API Key must match what is in the API Key value on the Admin -> System Settings page
            If SelfDestruct.PasswordID = "" 'This means the blank message request is coming from Tools -> Self Destruct Messages from the main nav bar
                
                ' For a free-form message the key must equal the single system-wide self-destruct
                ' key as a string. Keys tied to password lists are not considered on this path.
                If SystemSettings.SelfDestructAPIKey.ToString() <> MyApiKey 
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key. Please check if the API Key value is correct."), True)          
                End If                
            Else 

                Dim PasswordListTable As New DataTable
                ' The list used for key validation comes from this lookup by PasswordID, not from
                ' anything in the request.
                PasswordListTable = Common.QueryPasswordListByPasswordID(SelfDestruct.PasswordID) 

                '// If specified, make sure we check that the Password List allows the password to be used via the API.                 
                For Each row As DataRow In PasswordListTable.Rows
                    ' A String is assigned to the Integer variable through implicit conversion.
                    ' With several rows the last row's ID is kept. With no rows it stays 0, and
                    ' Common.ValidateAPIKey below is then called with list 0.
                    PasswordListID = row("PasswordListID").ToString()

                    '// Check if the PasswordList requires us to specify a Reason before accessing the Password record
                    If row("ProvideAccessReason").ToString() = "True" And SelfDestruct.Reason = "" 
                        ' The reason requirement is read from the list row. When
                        ' ProvideAccessReason is "True", an empty Reason is refused with 403
                        ' before the key is even validated.
                        Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("The Password List this record belongs to requires your to specify a 'Reason' as to why you are accessing this record - please specify the Reason parameter as appropriate."), True) 
                    End If                     
                Next
                PasswordListTable.Dispose()


                ' A result of zero from Common.ValidateAPIKey is treated as failure; any other
                ' value lets the request continue.
                If Common.ValidateAPIKey(PasswordListID, MyApiKey) = 0
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordID '{0}'. Please check the PasswordID and API Key values have been specified, and are correct.", SelfDestruct.PasswordID), True)
                End If
            End If 

            '// Make sure the message is not blank, if no PasswordID was specified
            If SelfDestruct.PasswordID = "" AndAlso IsNothing(SelfDestruct.Message)
                ' Only a Message of Nothing is refused; an empty string passes and is sent as an
                ' empty body. When a PasswordID is given, Message is ignored, because the body
                ' then comes from PopulatePasswordData.
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The Message field is mandatory if sending a free-form message which is not related to a password record."), True)
            End If

            ' Holds the lifetime in whole minutes as a string. SendSelfDestructMessage adds it to
            ' the current time to get the absolute expiry.
            Dim ExpiresAt As String = ""
           
            ' ExpiresAt
            If String.IsNullOrEmpty(SelfDestruct.ExpiresAt)  
                ' String.IsNullOrEmpty rejects both a missing and an empty value, unlike the
                ' IsNothing checks on the later fields.
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The ExpiresAt field is mandatory and must have a value specified."),True)      
            Else

                ' The last character is the unit. A one-character value such as "h" leaves an
                ' empty count, which fails TryParse below and is refused with 400.
                Dim MyTimePeriod As String = SelfDestruct.ExpiresAt.Substring(SelfDestruct.ExpiresAt.Length - 1,1)
                If MyTimePeriod = "m" or MyTimePeriod = "h" or MyTimePeriod = "d"
                    
                    ' Everything before the unit is the count, e.g. "15m" gives "15".
                    Dim MyExpiresAtValue As String = Left(SelfDestruct.ExpiresAt, SelfDestruct.ExpiresAt.Length -1)                        
                    Dim i As Integer

                    ' TryParse only validates, and the count is read again with CInt. Any count
                    ' below 1 is raised to 1, so "0d" or "-3h" become one day or one hour.
                    ' Assigning 1 stores the string "1".
                    If int32.TryParse(MyExpiresAtValue, i) 
                        If CInt(MyExpiresAtValue) < 1 
                            MyExpiresAtValue = 1
                        End If
                    Else
                        Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("For the ExpiresAt field, the value specified before the m, h, or d character does not appear to be a valid interger."),True)      
                    End If
                    
                    ' Setting up the ExpiresAt dates for the distributed message                                   
                    ExpiresAtText = MyExpiresAtValue

                    ' Minutes are used as given: "15m" gives ExpiresAt "15" and the text "15
                    ' minutes".
                    If MyTimePeriod = "m" 
                        ExpiresAtText = ExpiresAtText & " minute"
                        ExpiresAt = MyExpiresAtValue
                    End If 

                    If MyTimePeriod = "h" 
                        ExpiresAtText = ExpiresAtText & " hour"
                        ' Hours are multiplied by 60 as a Double and stored back as a string: "2h"
                        ' gives ExpiresAt "120" and the text "2 hours".
                        ExpiresAt = (CDbl(MyExpiresAtValue) * 60)
                    End If 

                    If MyTimePeriod = "d" 
                        ExpiresAtText = ExpiresAtText & " day"
                        ' Days are multiplied by 1440, the minutes in a day: "3d" gives ExpiresAt
                        ' "4320" and the text "3 days".
                        ExpiresAt = (CDbl(MyExpiresAtValue) * 1440)
                    End If 

                    ' The plural "s" is added for every count except the exact string "1", so a
                    ' clamped "0d" reads "1 day".
                    If MyExpiresAtValue <> "1"                
                        ExpiresAtText = ExpiresAtText & "s"
                    End If
                Else
                    ' Reached when the last character is not one of the lowercase units m, h or d.
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("For the ExpiresAt field, the last character must be either m, h, or d - minutes, hours or days."), True) 
                End If
            End If
            
            ' FromUserID
            If IsNothing(SelfDestruct.FromUserID) 
                ' These required-field checks use IsNothing, so an empty string passes them; only
                ' an absent value is refused.
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The FromUserID field is mandatory and must have a value specified."),True)       
            End If
            
            ' FromFirstName
            If IsNothing(SelfDestruct.FromFirstName) 
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The FromFirstName field is mandatory and must have a value specified."),True)      
            End If

            ' FromSurname
            If IsNothing(SelfDestruct.FromSurname) 
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The FromSurname field is mandatory and must have a value specified."),True)       
            End If

            ' FromEmailAddress
            If IsNothing(SelfDestruct.FromEmailAddress) 
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The FromEmailAddress field is mandatory and must have a value specified."),True)      
            End If
                                
            ' ToEmailAddress
            If IsNothing(SelfDestruct.ToEmailAddress) 
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The ToEmailAddress field is mandatory and must have a value specified."),True)      
            End If



            ' NoViews
            If IsNothing(SelfDestruct.NoViews) 
                ' NoViews is not range-checked here; it is forwarded unchanged, as a string, to
                ' the self-destruct service.
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The NoViews field is mandatory and must have a value specified."),True)      
            End If


            ' Now run our check to ensure the UserID specified is a genuine User listed in the UserAccounts table 
            If Common.QueryUserName(SelfDestruct.FromUserID) = "" 
                ' An empty name from Common.QueryUserName marks FromUserID as unknown. The
                ' sender's names and email address used later still come from the request, not
                ' from this account.
                Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("The UserID specified was not found in the UserAccounts table in the database."),True)      
            End If
                                

            ' With a PasswordID the stored content is the rendered record, with
            ' PrefixMessageContent and AppendMessageContent wrapped around it. Without one it is
            ' the caller's Message as given.
            If SelfDestruct.PasswordID <> ""
                ' Set the Message Content
                HTMLBody = PopulatePasswordData(PasswordListID, SelfDestruct.PasswordID, SelfDestruct.PrefixMessageContent, SelfDestruct.AppendMessageContent)
                
            Else
                ' If here, then it is a free-form message not related to a password record. In this case, we need to prevent the PrefixMessageContent and AppendMessageContent 
                ' fields from being used (as they can only be used alongside a PasswordID as they are used to either prefix or append content to a password value)

                HTMLBody = SelfDestruct.Message

                ' Prefix and Append
                If SelfDestruct.PrefixMessageContent <> "" Or SelfDestruct.AppendMessageContent <> "" 
                    ' Prefix or append text only applies around record content, so supplying
                    ' either with a free-form message is refused with 400.
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("It is not necassary to use the fields PrefixMessageContent or AppendMessageContent when you are specifying the 'Message' field."),True)      
                End If
            End If
                                
            ' Now lets generate the email that will be sent to the recipient
            Dim obj As New EmailTemplate

            ' A blank EmailBody selects the stored notification template, whose subject the caller
            ' may still override. A caller-supplied body must come with its own subject.
            If SelfDestruct.EmailBody = ""

                ' Setup our Subject and Body 
                obj = ReturnEmailTemplateContent2()
                ' The stored template's subject is kept unless the caller gives a non-blank one.
                If SelfDestruct.EmailSubject <> "" 
                    obj.EmailSubject = SelfDestruct.EmailSubject
                End If

            Else

                If SelfDestruct.EmailSubject = "" 
                    Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.BadRequest, String.Format("As you are specifying your own email details for the recipient, you need to specify a Subject for the email."),True)           
                End If

                ' With a custom body the EmailTemplate created above is filled directly and no
                ' stored template is read.
                obj.EmailSubject = SelfDestruct.EmailSubject
                obj.EmailBody = SelfDestruct.EmailBody
                
            End If
                                    
            ' Tokens are filled after the template is chosen, so a caller-supplied EmailBody can
            ' use the same tokens. Names are HTML-encoded before Common.StripHTML runs on them,
            ' since the email is sent as HTML.
            obj.EmailBody = obj.EmailBody.Replace("[ToFirstName]", Common.StripHTML(System.Web.HttpUtility.HtmlEncode(SelfDestruct.ToFirstName)))
            ' When ToFirstName is empty the greeting becomes "Hi ,", and this line tidies it to
            ' "Hi,". It only works because it runs after the [ToFirstName] replacement.
            obj.EmailBody = obj.EmailBody.Replace("Hi ,", "Hi,")
            obj.EmailBody = obj.EmailBody.Replace("[UserName]", Common.StripHTML(System.Web.HttpUtility.HtmlEncode(SelfDestruct.FromFirstName & " " & SelfDestruct.FromSurname)))

            ' The token gets the wording built above, e.g. "2 hours", not the minute count sent to
            ' the service.
            obj.EmailBody = obj.EmailBody.Replace("[ExpirePeriod]", ExpiresAtText)

            obj.EmailBody = obj.EmailBody.Replace("[SiteURL]", Common.StripHTML(System.Web.HttpUtility.HtmlEncode(SystemSettings.SiteURL)))
            obj.EmailBody = obj.EmailBody.Replace("[Version]", SystemSettings.Version)

            Dim ActualURL As String = ""
            Dim Guid1 As Guid = Guid.NewGuid()
            ' Removing the hyphens from the GUID gives a 32-character hex string. The same value
            ' goes into the emailed URL and, as UriID, into the service payload, which is what
            ' lets the link find the stored message.
            ID1 = Guid1.ToString().Replace("-","")

            ' The embedded setting adds a /selfdestruct segment to the link.
            ' SendSelfDestructMessage applies the same rule to the service address, so the two
            ' must be changed together. TrimEnd means a base URL ending in "/" still yields base +
            ' "/selfdestruct/?id=" + the ID, with no double slash.
            If SystemSettings.SelfDestructSiteEmbedded = "True"
                ActualURL = SystemSettings.SelfDestructURL.TrimEnd("/"c) & "/selfdestruct/?id=" & ID1
            Else
                ActualURL = SystemSettings.SelfDestructURL.TrimEnd("/"c) & "/?id=" & ID1
            End If                 
            ' The [URL] token is the only place the link ID reaches the recipient.
            obj.EmailBody = obj.EmailBody.Replace("[URL]", ActualURL)
                                        
            ' First lets encrypt and pass all data to our SelfDestruct service
            Dim SelfDestructTable As New DataTable
            ' The settings come back with the encryption key and default passphrase already
            ' decrypted.
            SelfDestructTable = GetSelfDestructMessageSettings()
                        
            ' Each settings row triggers one service post, one email and one audit entry, all
            ' using the same link ID. If the table has no rows nothing is sent, yet the method
            ' still returns 200.
            For Each row As DataRow In SelfDestructTable.Rows
                
                ' The decrypted key is held as a hex string and converted to bytes for the AES
                ' encryption in SendSelfDestructMessage.
                Dim SelfDestructEncryptionKey As Byte() = PasswordstateAPI.Passwordstate.Crypto.ToHexBytes(row("SelfDestructEncryptionKey"))

                Dim Passphrase As String = ""
                ' Passphrase order: the caller's passphrase first. Otherwise the stored default is
                ' used, but only when the setting forces a passphrase. Otherwise there is none.
                ' The Boolean column's ToString gives "True" or "False".
                If SelfDestruct.Passphrase = ""
                    If (row("SelfDestructForcePassphrase").ToString() = "True")
                        Passphrase = row("SelfDestructDefaultPassphrase").ToString()
                    End If                           
                Else
                    Passphrase = SelfDestruct.Passphrase
                End If

                ' The message is posted to the service before the email goes out.
                ' HttpWebRequest.GetResponse raises a WebException on an error status, so a failed
                ' post means no email and no audit entry for this row.
                SendSelfDestructMessage(SelfDestructEncryptionKey, row("SelfDestructBuildNo").ToString(), SelfDestruct.PasswordID, PasswordListID, HTMLBody, SelfDestruct.ToEmailAddress, Passphrase, SelfDestruct.Reason, SelfDestruct.NoViews, ID1, ExpiresAt, SelfDestruct.FromUserID, SelfDestruct.FromFirstName, SelfDestruct.FromSurname, SelfDestruct.FromEmailAddress)

                ' Send email now
                SendEmail(obj.EmailSubject, obj.EmailBody, SelfDestruct.FromEmailAddress, SelfDestruct.ToEmailAddress)

                ' Add Audit data
                AddAuditingData(SelfDestruct.PasswordID, PasswordListID, SelfDestruct.FromUserID, SelfDestruct.FromFirstName, SelfDestruct.FromSurname, SelfDestruct.Reason, SelfDestruct.ToEmailAddress)          
            Next
            ' The settings table holds the decrypted key and passphrase, and is cleared and
            ' disposed once every row has been sent.
            SelfDestructTable.Clear()
            SelfDestructTable.Dispose()
            SelfDestructTable = Nothing

            Return New HttpResponseMessage(System.Net.HttpStatusCode.OK)
        Else
            Common.ShowHttpResponseMessage(System.Net.HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
            Return Nothing
        End If    
    End Function

    ''' <summary>
    ''' Reads every row of the SystemSettings table into a four-column DataTable, decrypting the
    ''' stored encryption key and default passphrase along the way. Values pass through
    ''' Common.CheckNullByte before AES_Decrypt. The column order set here must match the argument
    ''' order of Rows.Add in the loop. The caller owns and disposes the returned table.
    ''' </summary>
    Public Shared Function GetSelfDestructMessageSettings() As DataTable
        Dim SqlQuery As String = ""

        Dim SelfDestructTable As New Datatable
        SelfDestructTable = New DataTable

        SelfDestructTable.Columns.Add("SelfDestructEncryptionKey")
        SelfDestructTable.Columns.Add("SelfDestructBuildNo")
        ' Typed Boolean, so the "True"/"False" string from the reader is converted on Add. Post
        ' reads it back through ToString() and compares it with "True".
        SelfDestructTable.Columns.Add("SelfDestructForcePassphrase").DataType = GetType(Boolean)
        SelfDestructTable.Columns.Add("SelfDestructDefaultPassphrase")

        ' The provider keyword is prepended to the configured connection string, so that entry
        ' must hold only the remaining connection details.
        Dim conn As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        conn.Open()

        SqlQuery = "SELECT SelfDestructEncryptionKey, SelfDestructBuildNo, SelfDestructForcePassphrase, SelfDestructDefaultPassphrase "        
        SqlQuery &= "FROM [SystemSettings]"

        Dim cmd As OleDbCommand = New OleDbCommand(SqlQuery, conn)
        Dim dr As OleDbDataReader = cmd.ExecuteReader()
        
        ' With no settings rows an empty table with the four columns is returned, and Post then
        ' sends nothing.
        If dr.HasRows
            Do While dr.Read()              
                SelfDestructTable.Rows.Add(Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dr("SelfDestructEncryptionKey"))), dr("SelfDestructBuildNo").ToString(), dr("SelfDestructForcePassphrase").ToString(), Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dr("SelfDestructDefaultPassphrase"))))
            Loop
        End If        
        dr.Dispose()
        cmd.Dispose()
        conn.Dispose()
        
        Return SelfDestructTable
    End Function

    ''' <summary>
    ''' Renders one password record as HTML for the encrypted message. The output is the optional
    ''' prefix text, then the stored "Self Destruct Message Content" template with [Title] and [All
    ''' Other Selected Fields] filled in, then the optional append text. A field is listed only when
    ''' the list's column settings mark it visible and its value is non-empty. The prefix and append
    ''' strings are inserted as given.
    ''' </summary>
    Public function PopulatePasswordData (PasswordListID As String, PasswordID As String, PrefixMessageContent As String, AppendMessageContent As String) As String

        ' Variables for the listview fields to display
        Dim HTMLBody As String = ""
        ' FieldHTML is declared outside the row loop and is not reset between rows.
        Dim FieldHTML As String = ""


        ' Prefix text goes before the first copy of the template.
        If PrefixMessageContent <> "" Then
            HTMLBody = PrefixMessageContent           
        End If


        Dim PasswordTable As New DataTable
        ' The PasswordListID passed here comes from Post's own lookup, so a record is returned
        ' only if it belongs to that list.
        PasswordTable = QueryPasswordForSelfDestructMessage(PasswordListID, PasswordID)

        ' Our selected password data for the email body
        ' Variable to hold the html template content for the email body
        Dim EmailBodyTemplate As String = ReturnEmailTemplateContent()

        ' Each row appends a copy of the template and then fills [Title] and the field token. VB
        ' Replace acts on the whole accumulated body, prefix text included.
        For Each row As DataRow In PasswordTable.Rows

            HTMLBody = HTMLBody & EmailBodyTemplate
            HTMLBody = Replace(HTMLBody, "[Title]", System.Web.HttpUtility.HtmlEncode(row("Title").ToString()))

            ' The Domain or HostName line appears only when the list has password resets enabled.
            ' Its label depends on whether the record has a domain NetBIOS name. The value,
            ' DomainOrHost, was filled by QueryPasswordForSelfDestructMessage with the domain, the
            ' host, or "host (instance)".
            If row("PL_PasswordResetEnabled").ToString() = "True"                
                If row("ADDomainNetBIOS").ToString() <> "" Then
                    FieldHTML = FieldHTML & "<strong>Domain:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("DomainOrHost").ToString()) & "</span><br />"    
                Else
                    FieldHTML = FieldHTML & "<strong>HostName:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("DomainOrHost").ToString()) & "</span><br />"  
                End If 
            End If

            ' The *_Visible columns hold the first ;-separated part of each list column setting,
            ' taken in QueryPasswordForSelfDestructMessage. A field is listed only when that part
            ' is "True" and the value is non-empty. And is not short-circuiting, so both sides are
            ' always evaluated.
            If row("UserName_Visible") = "True" And row("Username").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>Username:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("UserName").ToString()) & "</span><br />"
            End If

            If row("Description_Visible") = "True" And row("Description").ToString() <> "" Then 
                FieldHTML = FieldHTML & "<strong>Description:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("Description").ToString()) & "</span><br />"
            End If

            If row("AccountType_Visible") = "True" And row("AccountType").ToString() <> "" Then 
                FieldHTML = FieldHTML & "<strong>AccountType:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("AccountType").ToString()) & "</span><br />"
            End If            

            If row("URL_Visible") = "True" And row("URL").ToString() <> "" Then 
                FieldHTML = FieldHTML & "<strong>URL:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("URL").ToString()) & "</span><br />"
            End If

            ' The Password column already holds the decrypted value, so the plain password is
            ' written into this body, which Post then has encrypted for the service.
            If row("Password_Visible") = "True" And row("Password").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>Password:&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("Password").ToString()) & "</span><br />"
            End If

            If row("ExpiryDate_Visible") = "True" And row("ExpiryDate").ToString() <> "" Then 
                ' The stored expiry is reformatted as yyyy-MM-dd, dropping any time part.
                Dim MynewDate As String = Convert.ToDateTime(row("ExpiryDate")).ToString("yyyy-MM-dd")
                FieldHTML = FieldHTML & "<strong>Expiry Date:&nbsp;</strong><span>" & MynewDate.ToString() & "</span><br />"
            End If

            If row("Notes_Visible") = "True" And row("Notes").ToString() <> "" Then 
                FieldHTML = FieldHTML & "<strong>Notes:&nbsp;</strong><span>" & row("Notes").ToString() & "</span><br />"
            End If


            ' Generic fields use their list-specific label from the third ;-separated part of the
            ' setting, and both label and value are HTML-encoded. The ten blocks differ only in
            ' the field number.
            If row("GenericField1_Visible") = "True" And row("GenericField1").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField1Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField1").ToString()) & "</span><br />"
            End If
            If row("GenericField2_Visible") = "True" And row("GenericField2").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField2Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField2").ToString()) & "</span><br />"
            End If
            If row("GenericField3_Visible") = "True" And row("GenericField3").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField3Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField3").ToString()) & "</span><br />"
            End If
            If row("GenericField4_Visible") = "True" And row("GenericField4").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField4Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField4").ToString()) & "</span><br />"
            End If
            If row("GenericField5_Visible") = "True" And row("GenericField5").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField5Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField5").ToString()) & "</span><br />"
            End If
            If row("GenericField6_Visible") = "True" And row("GenericField6").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField6Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField6").ToString()) & "</span><br />"
            End If        
            If row("GenericField7_Visible") = "True" And row("GenericField7").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField7Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField7").ToString()) & "</span><br />"
            End If
            If row("GenericField8_Visible") = "True" And row("GenericField8").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField8Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField8").ToString()) & "</span><br />"
            End If
            If row("GenericField9_Visible") = "True" And row("GenericField9").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField9Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField9").ToString()) & "</span><br />"
            End If
            If row("GenericField10_Visible") = "True" And row("GenericField10").ToString() <> "" Then
                FieldHTML = FieldHTML & "<strong>" & System.Web.HttpUtility.HtmlEncode(row("GenericField10Label").ToString()) & ":&nbsp;</strong><span>" & System.Web.HttpUtility.HtmlEncode(row("GenericField10").ToString()) & "</span><br />"
            End If

            ' Lastly, assign our field rows to our HTML text
            HTMLBody = Replace(HTMLBody, "[All Other Selected Fields]", FieldHTML)
        Next
        PasswordTable.Dispose()
                                
        ' Now lets look to see if any content was specified to be appended to the end of the message
        If AppendMessageContent <> "" Then            
            ' Append text is added once, after the loop, so it follows every rendered row.
            HTMLBody = HTMLBody & AppendMessageContent           
        End If

        ' With no matching rows the result is just the prefix and append text, or an empty string.
        Return HTMLBody
    End Function

    ''' <summary>
    ''' Fetches one password record together with its list, column settings, domain, host and
    ''' account type. It reshapes the result into a DataTable whose columns PopulatePasswordData
    ''' reads by name. Each *_Settings string is split on ";": part 0 is the visible flag and, for
    ''' generic fields, part 2 is the label and part 7 is passed to Common.ExtractGenericFieldValue.
    ''' The stored password and OTP URI are decrypted before they are added to the table.
    ''' </summary>
    Public Shared Function QueryPasswordForSelfDestructMessage(PasswordListID As String, PasswordID As String) As DataTable

        Dim SqlQuery As String = ""

        ' These variables hold values parsed from each row. They are declared outside the row
        ' loop, so a row with a blank setting or no domain or host keeps the value left by the
        ' previous row.
        Dim WebUser_UserName As String = ""
        Dim WebUser_Description As String = ""
        Dim HostOrDomainName As String = ""
        Dim ResetTaskCount As Integer = 0
        Dim WebUser_AccountType As String = ""
        Dim WebUser_URL As String = ""
        Dim WebUser_Password As String = ""
        Dim WebUser_PasswordExpiryDate As String = ""
        Dim WebUser_Notes As String = ""
        Dim WebUser_GenericField1 As String = ""
        Dim WebUser_GenericField2 As String = ""
        Dim WebUser_GenericField3 As String = ""
        Dim WebUser_GenericField4 As String = ""
        Dim WebUser_GenericField5 As String = ""
        Dim WebUser_GenericField6 As String = ""
        Dim WebUser_GenericField7 As String = ""
        Dim WebUser_GenericField8 As String = ""
        Dim WebUser_GenericField9 As String = ""
        Dim WebUser_GenericField10 As String = ""
        Dim GenericField1Label As String = ""
        Dim GenericField2Label As String = ""
        Dim GenericField3Label As String = ""
        Dim GenericField4Label As String = ""
        Dim GenericField5Label As String = ""
        Dim GenericField6Label As String = ""
        Dim GenericField7Label As String = ""
        Dim GenericField8Label As String = ""
        Dim GenericField9Label As String = ""
        Dim GenericField10Label As String = ""

        ' Each array starts with eight empty parts so that index 7, read when the row is added,
        ' exists even when the matching setting is blank. A non-blank setting must split into at
        ' least eight parts for the same reason.
        Dim GenericField1Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField2Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField3Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField4Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField5Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField6Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField7Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField8Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField9Array As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField10Array As String() = {"", "", "", "", "", "", "", ""}

        ' The list's PasswordResetEnabled is aliased PL_PasswordResetEnabled so it stays distinct
        ' from the record's own PasswordResetEnabled column from Passwords.*.
        SqlQuery = "SELECT Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.ProvideAccessReason, PasswordLists.PasswordResetEnabled As PL_PasswordResetEnabled, " & _
            " PasswordListColumnSettings.*, ADDomains.ADDomainNetBIOS, Hosts.HostName, Hosts.SQLInstanceName, ADDomains.ADDomainID, Hosts.HostID, AccountTypes.AccountType, "

        ' A correlated subquery counts the reset tasks attached to this password.
        SqlQuery += "(SELECT COUNT(ResetTasks.TaskID) FROM ResetTasks WHERE (ResetTasks.PasswordID = Passwords.PasswordID)) AS ResetTaskCount "        

        SqlQuery += "FROM [Passwords] " 
        SqlQuery += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "        
        ' The WHERE clause tests Passwords columns, so any settings row produced by this FULL
        ' OUTER JOIN without a matching password is filtered out.
        SqlQuery += "FULL OUTER JOIN [PasswordListColumnSettings] ON PasswordListColumnSettings.PasswordListID = Passwords.PasswordListID "
        SqlQuery += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
        SqlQuery += "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
        SqlQuery += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID " 
        ' Both IDs are bound as parameters, and the record must match the PasswordID and the list
        ' together.
        SqlQuery += "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.PasswordID = @PasswordID)"        

        ' SqlDataSource serves as a parameterised query runner here; Select with empty arguments
        ' returns the result as a DataView.
        Dim SqlDataSource1 As new System.Web.UI.WebControls.SqlDataSource
        SqlDataSource1.ConnectionString = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
        SqlDataSource1.SelectCommand = SqlQuery 
        SqlDataSource1.SelectParameters.Add("PasswordListID", PasswordListID)
        SqlDataSource1.SelectParameters.Add("PasswordID", PasswordID)

        Dim dv As DataView = SqlDataSource1.Select(New System.Web.UI.DataSourceSelectArguments(Nothing)) 

        Dim PasswordTable As New DataTable
        PasswordTable = New DataTable       

        ' Rows.Add at the end of the loop fills these columns by position, not by name. Adding,
        ' removing or moving a column here needs the same change to the argument list there.
        PasswordTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        PasswordTable.Columns.Add("PasswordList")
        PasswordTable.Columns.Add("TreePath")
        PasswordTable.Columns.Add("ProvideAccessReason").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("Title")
        PasswordTable.Columns.Add("UserName")
        PasswordTable.Columns.Add("Description")
        PasswordTable.Columns.Add("UserName_Visible")
        PasswordTable.Columns.Add("Description_Visible")
        PasswordTable.Columns.Add("AccountType_Visible")
        PasswordTable.Columns.Add("URL_Visible")
        PasswordTable.Columns.Add("Password_Visible")
        PasswordTable.Columns.Add("ExpiryDate_Visible")
        PasswordTable.Columns.Add("Notes_Visible")
        PasswordTable.Columns.Add("GenericField1_Visible")
        PasswordTable.Columns.Add("GenericField2_Visible")
        PasswordTable.Columns.Add("GenericField3_Visible")
        PasswordTable.Columns.Add("GenericField4_Visible")
        PasswordTable.Columns.Add("GenericField5_Visible")
        PasswordTable.Columns.Add("GenericField6_Visible")
        PasswordTable.Columns.Add("GenericField7_Visible")
        PasswordTable.Columns.Add("GenericField8_Visible")
        PasswordTable.Columns.Add("GenericField9_Visible")
        PasswordTable.Columns.Add("GenericField10_Visible")
        PasswordTable.Columns.Add("GenericField1Label")
        PasswordTable.Columns.Add("GenericField2Label")
        PasswordTable.Columns.Add("GenericField3Label")
        PasswordTable.Columns.Add("GenericField4Label")
        PasswordTable.Columns.Add("GenericField5Label")
        PasswordTable.Columns.Add("GenericField6Label")
        PasswordTable.Columns.Add("GenericField7Label")
        PasswordTable.Columns.Add("GenericField8Label")
        PasswordTable.Columns.Add("GenericField9Label")
        PasswordTable.Columns.Add("GenericField10Label")
        PasswordTable.Columns.Add("GenericField1")
        PasswordTable.Columns.Add("GenericField2")
        PasswordTable.Columns.Add("GenericField3")
        PasswordTable.Columns.Add("GenericField4")
        PasswordTable.Columns.Add("GenericField5")
        PasswordTable.Columns.Add("GenericField6")
        PasswordTable.Columns.Add("GenericField7")
        PasswordTable.Columns.Add("GenericField8")
        PasswordTable.Columns.Add("GenericField9")
        PasswordTable.Columns.Add("GenericField10")
        PasswordTable.Columns.Add("AccountTypeID").DataType = GetType(Integer)
        PasswordTable.Columns.Add("Notes")
        PasswordTable.Columns.Add("URL")
        PasswordTable.Columns.Add("Password")
        PasswordTable.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        PasswordTable.Columns.Add("AllowExport").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("PasswordListID").DataType = GetType(Integer)
        PasswordTable.Columns.Add("LinkID")
        PasswordTable.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("PasswordResetSchedule").ToString()
        PasswordTable.Columns.Add("AddDaysToExpiryDate").DataType = GetType(Integer)
        PasswordTable.Columns.Add("PasswordResetEnabled").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("PL_PasswordResetEnabled").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("ResetTaskCount").DataType = GetType(Integer)
        PasswordTable.Columns.Add("WebUser_ID")
        PasswordTable.Columns.Add("WebPassword_ID")
        PasswordTable.Columns.Add("ScriptID")
        PasswordTable.Columns.Add("AddedFromDiscovery").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("PrivilegedAccountID").DataType = GetType(Integer)
        PasswordTable.Columns.Add("HeartbeatSchedule")
        PasswordTable.Columns.Add("RequiresCheckOut").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("ChangeOnCheckin").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("CheckInSchedule")
        PasswordTable.Columns.Add("CheckInAt").DataType = GetType(DateTime)
        PasswordTable.Columns.Add("CheckOutUserID")
        PasswordTable.Columns.Add("CheckOutUserName")
        PasswordTable.Columns.Add("Deleted").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("HeartbeatEnabled").DataType = GetType(Boolean)
        PasswordTable.Columns.Add("ValidationScriptID")
        PasswordTable.Columns.Add("DomainOrHost")
        PasswordTable.Columns.Add("HostID")
        PasswordTable.Columns.Add("ADDomainID")
        PasswordTable.Columns.Add("AccountType")
        PasswordTable.Columns.Add("ADDomainNetBIOS")
        PasswordTable.Columns.Add("ValidatewithPrivAccount")
        PasswordTable.Columns.Add("OTPUri")

        For Each row As DataRowView In dv            
            ' For the standard fields only part 0 of the setting is kept: the flag that
            ' PopulatePasswordData compares with "True".
            If row("UserName_Settings").ToString() <> "" Then
                WebUser_UserName = row("UserName_Settings").ToString().Split(";")(0) 
            End If
            If row("Description_Settings").ToString() <> "" Then
                WebUser_Description = row("Description_Settings").ToString().Split(";")(0) 
            End If
            If row("AccountType_Settings").ToString() <> "" Then
                WebUser_AccountType = row("AccountType_Settings").ToString().Split(";")(0)         
            End If
            If row("URL_Settings").ToString() <> "" Then
                WebUser_URL = row("URL_Settings").ToString().Split(";")(0) 
            End If               
            If row("Password_Settings").ToString() <> "" Then
                WebUser_Password = row("Password_Settings").ToString().Split(";")(0)                 
            End If 
            If row("ExpiryDate_Settings").ToString() <> "" Then
                WebUser_PasswordExpiryDate = row("ExpiryDate_Settings").ToString().Split(";")(0)        
            End If
            If row("Notes_Settings").ToString() <> "" Then
                WebUser_Notes = row("Notes_Settings").ToString().Split(";")(0)        
            End If

            If row("GenericField1_Settings").ToString() <> "" Then
                ' For generic fields the whole split is kept: part 0 is the visible flag, part 2
                ' the label, and part 7 is passed to Common.ExtractGenericFieldValue when the row
                ' is added.
                GenericField1Array = row("GenericField1_Settings").ToString().Split(";")      
                WebUser_GenericField1 = GenericField1Array(0)
                GenericField1Label = GenericField1Array(2)
            End If
            If row("GenericField2_Settings").ToString() <> "" Then
                GenericField2Array = row("GenericField2_Settings").ToString().Split(";")             
                WebUser_GenericField2 = GenericField2Array(0)
                GenericField2Label = GenericField2Array(2)
            End If
            If row("GenericField3_Settings").ToString() <> "" Then
                GenericField3Array = row("GenericField3_Settings").ToString().Split(";")             
                WebUser_GenericField3 = GenericField3Array(0)
                GenericField3Label = GenericField3Array(2)
            End If
            If row("GenericField4_Settings").ToString() <> "" Then
                GenericField4Array = row("GenericField4_Settings").ToString().Split(";")             
                WebUser_GenericField4 = GenericField4Array(0)
                GenericField4Label = GenericField4Array(2)
            End If
            If row("GenericField5_Settings").ToString() <> "" Then
                GenericField5Array = row("GenericField5_Settings").ToString().Split(";")             
                WebUser_GenericField5 = GenericField5Array(0)
                GenericField5Label = GenericField5Array(2)
            End If
            If row("GenericField6_Settings").ToString() <> "" Then
                GenericField6Array = row("GenericField6_Settings").ToString().Split(";")             
                WebUser_GenericField6 = GenericField6Array(0)
                GenericField6Label = GenericField6Array(2)
            End If
            If row("GenericField7_Settings").ToString() <> "" Then
                GenericField7Array = row("GenericField7_Settings").ToString().Split(";")             
                WebUser_GenericField7 = GenericField7Array(0)
                GenericField7Label = GenericField7Array(2)
            End If
            If row("GenericField8_Settings").ToString() <> "" Then
                GenericField8Array = row("GenericField8_Settings").ToString().Split(";")             
                WebUser_GenericField8 = GenericField8Array(0)
                GenericField8Label = GenericField8Array(2)
            End If
            If row("GenericField9_Settings").ToString() <> "" Then
                GenericField9Array = row("GenericField9_Settings").ToString().Split(";")             
                WebUser_GenericField9 = GenericField9Array(0)
                GenericField9Label = GenericField9Array(2)
            End If
            If row("GenericField10_Settings").ToString() <> "" Then
                GenericField10Array = row("GenericField10_Settings").ToString().Split(";")             
                WebUser_GenericField10 = GenericField10Array(0)
                GenericField10Label = GenericField10Array(2)
            End If

            Dim TreePath As String = ""
            ' Builds the list's full path. A root path "\" with the list "Servers" gives
            ' "\Servers", while a path "\IT" gives "\IT\Servers".
            If row("TreePath").ToString() = "\" Then
                TreePath = row("TreePath").ToString() & row("PasswordList").ToString() 
            Else
                TreePath = row("TreePath").ToString() & "\" & row("PasswordList").ToString()     
            End If

            '// Work out the HostOrDomainName variable
            If row("ADDomainNetBIOS").ToString() <> "" Then
                ' A domain wins over a host. A host with a SQL instance is shown as "Host
                ' (Instance)", and a bare host as just its name.
                HostOrDomainName = row("ADDomainNetBIOS").ToString()
            ElseIf row("HostName").ToString() <> "" AndAlso row("SQLInstanceName").ToString() <> "" Then
                HostOrDomainName = row("HostName").ToString() & " (" & row("SQLInstanceName").ToString() & ")"
            ElseIf row("HostName").ToString() <> "" Then
                HostOrDomainName = row("HostName").ToString()
            End If


            ' The count is one higher than the stored number of reset tasks when the record itself
            ' has password reset enabled.
            If row("PasswordResetEnabled").ToString() = "True"
                ResetTaskCount = row("ResetTaskCount") + 1
            Else
                ResetTaskCount = row("ResetTaskCount")
            End If

            ' Add a row to our DataTable
            PasswordTable.Rows.Add(row("PasswordID"), row("PasswordList"), TreePath, row("ProvideAccessReason"), row("Title"), row("UserName"), row("Description"), WebUser_UserName, WebUser_Description, WebUser_AccountType, WebUser_URL, WebUser_Password, WebUser_PasswordExpiryDate, WebUser_Notes, WebUser_GenericField1, WebUser_GenericField2, WebUser_GenericField3, WebUser_GenericField4, WebUser_GenericField5, WebUser_GenericField6, WebUser_GenericField7, WebUser_GenericField8, WebUser_GenericField9, WebUser_GenericField10, GenericField1Label, GenericField2Label, GenericField3Label, GenericField4Label, GenericField5Label, GenericField6Label, GenericField7Label, GenericField8Label, GenericField9Label, GenericField10Label, Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField1").ToString(), "Generic Field 1", GenericField1Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField2").ToString(), "Generic Field 2", GenericField2Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField3").ToString(), "Generic Field 3", GenericField3Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField4").ToString(), "Generic Field 4", GenericField4Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField5").ToString(), "Generic Field 5", GenericField5Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField6").ToString(), "Generic Field 6", GenericField6Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField7").ToString(), "Generic Field 7", GenericField7Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField8").ToString(), "Generic Field 8", GenericField8Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField9").ToString(), "Generic Field 9", GenericField9Array(7)), Common.ExtractGenericFieldValue(row("PasswordID"), row("GenericField10").ToString(), "Generic Field 10", GenericField10Array(7)), row("AccountTypeID"), row("Notes"), row("URL"), Common.ExtractPasswordValue("Passwords", "PasswordID", row("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(row("Password")))), row("ExpiryDate"), row("AllowExport"), row("PasswordListID"), row("LinkID"), row("EnablePasswordResetSchedule"), row("PasswordResetSchedule"), row("AddDaysToExpiryDate"), row("PasswordResetEnabled"), row("PL_PasswordResetEnabled"), ResetTaskCount, row("WebUser_ID").ToString(), row("WebPassword_ID").ToString(), row("ScriptID").ToString(), row("AddedFromDiscovery"), row("PrivilegedAccountID"), row("HeartbeatSchedule"), row("RequiresCheckOut"), row("ChangeOnCheckin"), row("CheckInSchedule").ToString(), row("CheckInAt"), row("CheckOutUserID").ToString(), row("CheckOutUserName").ToString(), row("Deleted"), row("HeartbeatEnabled"), row("ValidationScriptID").ToString(), HostOrDomainName, row("ADDomainID").ToString(), row("HostID").ToString(), row("AccountType").ToString(), row("ADDomainNetBIOS").ToString(), row("ValidatewithPrivAccount").ToString(), Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(row("OTPUri"))))
        Next
        dv.Dispose()
        SqlDataSource1.Dispose()

        ' The caller owns and disposes the returned table.
        Return PasswordTable

    End Function

    ''' <summary>
    ''' Returns the EmailBody of the "Self Destruct Message Content" template, the per-record layout
    ''' used by PopulatePasswordData. With several rows the last one wins, and with none an empty
    ''' string is returned, which leaves only the prefix and append text.
    ''' </summary>
    Public Shared function ReturnEmailTemplateContent() As string

        '// Variable to hold the html template content for the email body
        Dim EmailBodyTemplate As String = ""
        Dim EmailBodyTable As New DataTable
        EmailBodyTable = Common.QueryEmailTemplateByCategory("Self Destruct Message Content")

        For Each row As DataRow In EmailBodyTable.Rows
            EmailBodyTemplate = row ("EmailBody").ToString()
        Next  
        EmailBodyTable.Dispose()
        Return EmailBodyTemplate

    End Function

    ''' <summary>
    ''' Returns the subject and body of the "Self Destruct Message Email" template, the notification
    ''' that carries the link. With several rows the last one wins, and with none the EmailTemplate
    ''' is returned as newly created.
    ''' </summary>
    Public Shared function ReturnEmailTemplateContent2() As EmailTemplate

        Dim ReturnObj As New EmailTemplate
        Dim objTable As New DataTable
        objTable = Common.QueryEmailTemplateByCategory("Self Destruct Message Email")
        For Each row As DataRow In objTable.Rows
            ReturnObj.EmailSubject = row ("EmailSubject").ToString()
            ReturnObj.EmailBody = row ("EmailBody").ToString()
        Next 
        objTable.Dispose()
        Return ReturnObj

    End Function

    ''' <summary>
    ''' Posts the message and its metadata as JSON to the self-destruct service. The message and
    ''' passphrase are encrypted with the key from the settings row and sent as hex strings. The
    ''' remaining fields, including sender and recipient details, go as plain JSON values. ExpiresAt
    ''' arrives as a minute count and is turned into an absolute time here.
    ''' </summary>
    Public Shared Sub SendSelfDestructMessage(SelfDestructEncryptionKey As Byte(), SelfDestructBuildNo As String, MyPasswordID As String, MyPasswordListID As String, MessageContent As String, RecipientEmailAddress As String, Passphrase As String, MyReason As String, NoViews As String, UriID As String, ExpiresAt as String, FromUserID As String, FromFirstName As String, FromSurname As String, FromEmailAddress As String)   

        Dim SelfDestructAddressURL As String = ""
        Dim EncryptedMessage As Byte() = Nothing
        Dim EncryptedPassphrase As String = ""

        ' Same embedded-or-standalone rule as the link built in Post: the embedded service sits
        ' under a /selfdestruct segment.
        If SystemSettings.SelfDestructSiteEmbedded = "True"
            SelfDestructAddressURL = SystemSettings.SelfDestructURL.TrimEnd("/"c) & "/selfdestruct/api/selfdestruct/"
        Else
            SelfDestructAddressURL = SystemSettings.SelfDestructURL.TrimEnd("/"c) & "/api/selfdestruct/"
        End If

        ' The message HTML is encrypted with the settings-row key and later hex-encoded into the
        ' payload.
        EncryptedMessage = Passwordstate.Crypto.AES_Encrypt_SelfDestruct(MessageContent, SelfDestructEncryptionKey)

        ' An empty passphrase is sent as an empty string rather than being encrypted.
        If Passphrase <> ""
            EncryptedPassphrase = Passwordstate.Crypto.ToHexString(Passwordstate.Crypto.AES_Encrypt_SelfDestruct(Passphrase, SelfDestructEncryptionKey))
        End If

        ' These assignments change the process-wide ServicePointManager, so they also apply to
        ' other outgoing requests in the application. After this line TLS 1.2 is the only protocol
        ' offered.
        Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12        
        ' The callback accepts a server certificate only when sslPolicyErrors is None.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)

        Dim MyHttpWebRequest As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(SelfDestructAddressURL), System.Net.HttpWebRequest)
        MyHttpWebRequest.ContentType = "text/json"
        MyHttpWebRequest.Method = "POST"
        
        Dim TheExpiresAt As String

        ' Both timestamps come from Common.GetCurrentDateTime and use a 24-hour yyyy-MM-dd
        ' HH:mm:ss format. ExpiresAt is converted implicitly to minutes, so "120" read at 10:00
        ' gives 12:00.
        Dim t As DateTime = Common.GetCurrentDateTime()
        t = t.AddMinutes(ExpiresAt)        
        TheExpiresAt = t.ToString("yyyy-MM-dd HH:mm:ss")

        ' The current time is read a second time for SentAt, so it can be slightly later than the
        ' base used for the expiry.
        t = Common.GetCurrentDateTime()
        Dim CurrentDateTime = t.ToString("yyyy-MM-dd HH:mm:ss")

        ' Disposing the writer closes the request stream, which has to happen before GetResponse
        ' is called.
        Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(MyHttpWebRequest.GetRequestStream())
            ' The anonymous type's property names become the JSON keys, so renaming any of them
            ' changes what the service receives.
            Dim SelfDestruct As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(New With {.EncryptedMessage = Passwordstate.Crypto.ToHexString(EncryptedMessage), .Passphrase = EncryptedPassphrase, .UriID = UriID, .ExpiresAt = TheExpiresAt, .FromUserID = FromUserID, .FromFirstName = FromFirstName, .FromSurname = FromSurname, .ToEmailAddress = RecipientEmailAddress, .PasswordID = MyPasswordID, .PasswordListID = MyPasswordListID, .Reason = MyReason, .FromEmailAddress = FromEmailAddress, .NoViews = NoViews, .SentAt = CurrentDateTime, .BuildNo = SelfDestructBuildNo})
            writer.Write(SelfDestruct)
        End Using

        'Send your httpwebrequest out
        Dim MyHttpWebResponse As System.Net.HttpWebResponse = DirectCast(MyHttpWebRequest.GetResponse(), System.Net.HttpWebResponse)        
    
        ' GetResponse raises a WebException for error statuses, so a failed post reaches Post as
        ' an exception rather than through this status test.
        If MyHttpWebResponse.StatusCode = System.Net.HttpStatusCode.OK Then
            Using sr As IO.StreamReader = New IO.StreamReader(MyHttpWebResponse.GetResponseStream())
                Dim responseText As String = sr.ReadToEnd()
            End Using

        End If
    End Sub

    ''' <summary>
    ''' Sends one HTML email through the configured SMTP server, from the caller-supplied sender
    ''' address to a single recipient.
    ''' </summary>
    Public Shared Sub SendEmail(EmailSubject As String, EmailBody As String, FromEmailAddress As String, RecipientEmailAddress As String)
    
        Dim mail As New System.Net.Mail.SmtpClient
        ' The timeout is in milliseconds, so 300000 is five minutes for the blocking Send below.
        mail.Timeout = 300000
        mail.Host = SystemSettings.MailServer
        mail.Port = SystemSettings.MailServerPort 
        ' EnableSsl is only ever switched on here; otherwise it keeps the SmtpClient default.
        If SystemSettings.MailTLS.ToString() = "True"
            mail.EnableSsl = True
        End If                
        '// Now Check to see if we need to authenticate when sending email
        If SystemSettings.MB_SendViaMB = "True"
            mail.UseDefaultCredentials = False
            If SystemSettings.MB_DomainName <> "" Then
                mail.Credentials = New System.Net.NetworkCredential(SystemSettings.MB_DomainName & "\" & SystemSettings.MB_UserName, SystemSettings.MB_Password)
            Else
                mail.Credentials = New System.Net.NetworkCredential(SystemSettings.MB_UserName, SystemSettings.MB_Password)
            End If                                              
        End If
        mail.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
       
        ' Create our message object
        Dim myMessage As New System.Net.Mail.MailMessage
        myMessage.To.Clear()
        myMessage.IsBodyHtml = true
        ' MailAddress raises a FormatException for a malformed address. A bad recipient or sender
        ' therefore fails here, after the service post for this row has already been made.
        myMessage.To.Add(New System.Net.Mail.MailAddress(RecipientEmailAddress))
        myMessage.From = New System.Net.Mail.MailAddress(FromEmailAddress)
        ' Only the subject goes through Common.StripHTML; the body is sent as HTML exactly as
        ' built.
        myMessage.Subject = Common.StripHTML(EmailSubject)
        myMessage.Body = EmailBody
        mail.Send(myMessage) 
        myMessage.Dispose()

        mail.Dispose()

    End Sub

    ''' <summary>
    ''' Writes a "Self Destruct Message Sent" audit entry. When PasswordID is blank it writes one
    ''' generic entry. Otherwise it writes one entry per row from Common.QueryBasicPasswordDetails,
    ''' naming the record title, list and IDs. A Reason is included only for record messages.
    ''' </summary>
    Public Shared Sub AddAuditingData(PasswordID as String, PasswordListID As String, UserID As String, FirstName As String, Surname As String, Reason As String, RecipientEmailAddress As String)
    
        Dim AuditDetails As String = ""
        Dim PasswordTable As New DataTable

        ' Free-form messages are audited with 0 for both the list and password IDs.
        If PasswordID = ""

            '//  First the variables we are going to need   
            AuditDetails = FirstName & " " & Surname & " (" & UserID & ") sent a Self Destruct Message, not related to a specific password record, from the main Tools Menu "
            AuditDetails &= "to the email address of " & RecipientEmailAddress & "."
           
            ' Now call our auditing sub with all of these params
            Common.AddAuditing("Self Destruct Message Sent", AuditDetails, 0, 0, 2, "", UserID, FirstName, Surname)

        Else

            ' Get the Password Title and PasswordList name via it's ID
            PasswordTable = Common.QueryBasicPasswordDetails(PasswordListID, PasswordID) 
            ' If the lookup returns no rows, no audit entry is written for the record.
            For Each row As DataRow In PasswordTable.Rows

                '//  First the variables we are going to need   
                AuditDetails = FirstName & " " & Surname & " (" & UserID & ") sent a Self Destruct Message for the Password Record '" & row("Title").ToString() & "' (" & row("PasswordList").ToString() & "), for PasswordID of (" & PasswordID & ") and PasswordListID of (" & PasswordListID & "), "
                AuditDetails &= "to the email address of " & RecipientEmailAddress & "."
                ' The reason is appended only when one was supplied.
                If Reason <> ""
                    AuditDetails &= " Reason: " & Reason & "."       
                End If
           
                ' Now call our auditing sub with all of these params
                Common.AddAuditing("Self Destruct Message Sent", AuditDetails, PasswordListID, PasswordID, 2, "", UserID, FirstName, Surname)
            Next 
        End If
        ' Disposed on both paths; on the free-form path this is the empty table created above.
        PasswordTable.Dispose()
    End Sub
        
End Class
