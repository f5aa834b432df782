' Queues a password reset task for an account and writes an audit entry for it, alongside two
' small helpers that read or stamp the password tables. QueueNewResetTask first decides whether
' the account has enough target information to be reset. It then counts the existing ResetTasks
' rows for the password, loads the credentials of the privileged account that will perform the
' reset, and inserts one ResetTasksQueue row with its secrets encrypted through Crypto. Each
' method opens its own OleDb connection from the PasswordstateConnectionString setting, so the
' methods share no state beyond the database. UpdatePasswordLastUpdatedField stamps a password's
' LastUpdated column, and QueryAccessExpiresOnPasswordChange reports whether any access grant on a
' password is flagged to expire when the password changes.
Imports System.Configuration
Imports System.Data.OleDb

Imports PasswordstateAPI.Passwordstate


Partial Public Class Common
	Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Takes every account attribute as a separate argument and writes them positionally into one
    ''' queue row. An account judged unusable returns silently, with nothing queued and no audit
    ''' entry. Object-typed arguments may be Nothing or DBNull, while the string arguments are used
    ''' directly. PasswordID and PasswordListID must convert with CInt for the audit call at the
    ''' end.
    ''' </summary>
    Public Overloads Shared Sub QueueNewResetTask(ByVal PasswordID As String, ByVal Title As String, ByVal UserName As String, ByVal [Description] As String, ByVal ExpiryDate As Object, ByVal URL As String, ByVal [Password] As String, ByVal OldPassword As String, ByVal GenericField1 As Object, ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object, ByVal GenericField7 As Object, ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As String, ByVal AccountType As String, ByVal Notes As String, ByVal PasswordListID As String, ByVal PasswordList As String, ByVal TreePath As String, ByVal ADAccount As Boolean, ByVal ADDomainNetBIOS As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal ScheduledReset As Boolean, ByVal ScriptID As String, ByVal PrivilegedAccountID As String, ByVal HostID As String, ByVal HostName As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal SQLInstanceName As String, ByVal DatabasePortNumber As String, ByVal RemoteConnectionPortNumber As String, ByVal DelayPasswordResetTasks As String, ByVal SiteID As String, ByVal MyReason As String)

        Dim query As String = ""
        Dim PrivilegedAccountUserName As String = ""
        Dim PrivilegedAccountPassword As String = ""
        Dim KeyType As String = ""
        Dim PassPhrase As String = ""
        Dim PrivateKey As String = ""
        Dim Dependencies As Integer = 0
        ' Starts as True, so an account whose type reads active directory, in any letter case,
        ' skips every check below and is always queued.
        Dim ValidQueueTask As Boolean = True
        Dim EnablePassword As String = ""
        Dim PrivAccountReset As Boolean = False

        ' Office 365 and Azure Active Directory accounts need no host, and any other non-AD type
        ' needs a HostID other than "0" or blank. Example: AccountType "Linux" with HostID "0" is
        ' rejected here. AccountType "Linux" with HostID "12" passes this branch but still faces
        ' the script check below.
        If AccountType.ToString().ToLower() <> "active directory" Then

            If AccountType = "Office 365" Or AccountType = "Azure Active Directory" Then

                ValidQueueTask = True

            ElseIf HostID.ToString = "0" Or HostID.ToString = "" Then

                ValidQueueTask = False

            End If

            ' This check runs after the host branch, so Office 365 and Azure Active Directory
            ' accounts are rejected too when they have no script.
            If ScriptID.ToString = "0" Or ScriptID.ToString = "" Then
                ValidQueueTask = False
            End If

        End If


        ' Everything below, including the audit entry, runs only for an account that passed the
        ' checks above.
        If ValidQueueTask Then

            ' Get number of Dependencies first
            Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                PasswordstateConnection.Open()

                ' COUNT(*) without grouping returns exactly one row, so the loop leaves
                ' Dependencies equal to the number of reset tasks linked to this password. Three
                ' ResetTasks rows store 3, and none stores 0.
                query = "SELECT COUNT(*) AS Dependencies "
                query += "FROM [ResetTasks] "
                query += "WHERE (PasswordID = ?)"

                Dim PasswordstateCommand As New OleDbCommand(query, PasswordstateConnection)

                PasswordstateCommand.Parameters.AddWithValue("PasswordID", PasswordID)

                Dim PasswordstateDataReader As OleDbDataReader = PasswordstateCommand.ExecuteReader

                If PasswordstateDataReader.HasRows Then
                    
                    Do While PasswordstateDataReader.Read()

                        Dependencies = CInt(PasswordstateDataReader("Dependencies"))
                        
                    Loop
                    
                End If

                PasswordstateDataReader.Dispose()

            End Using


            ' Query account details against Privileged Account ID
            Dim PrivilegedAccountsData As New DataTable
            ' When several rows come back, the loop keeps the values of the last one. When none
            ' come back, every variable stays empty: the secrets are later passed as Nothing
            ' rather than encrypted, while UserName and KeyType are written as empty strings.
            PrivilegedAccountsData = QueryPrivilegedAccount(PrivilegedAccountID, "", True)

            Dim PasswordID2 As String = ""


            For Each row As DataRow In PrivilegedAccountsData.Rows

                PasswordID2 = row("PasswordID").ToString
                
                PrivilegedAccountUserName = row("UserName").ToString
                PrivilegedAccountPassword = row("Password").ToString

                KeyType = row("KeyType").ToString
                PassPhrase = row("PassPhrase").ToString
                PrivateKey = row("PrivateKey").ToString

                EnablePassword = row("EnablePassword").ToString
                
            Next
            
            PrivilegedAccountsData.Dispose()


            ' Flags a reset whose target password is the privileged account's own stored password,
            ' meaning the account that performs the reset is also the one being changed.
            If PasswordID2 = PasswordID Then
                PrivAccountReset = True
            Else
                PrivAccountReset = False
            End If


            ' The "Provider=SQLNCLI11;" prefix names the SQL Server Native Client OLE DB provider
            ' in front of the configured connection string. This connection is opened only after
            ' all parameters are built.
            Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                ' OleDb ignores parameter names and binds each "?" by position. The AddWithValue
                ' calls below must therefore follow this column list exactly, and adding or moving
                ' a column means putting its parameter in the same slot.
                query = "INSERT INTO [ResetTasksQueue] (QueuedAt, PasswordID, Title, UserName, Description, ExpiryDate, URL, Password, OldPassword, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, "
                query += "AccountTypeID, AccountType, Notes, PasswordListID, PasswordList, TreePath, ADAccount, ADDomainNetBIOS, FQDN, ADDomainLDAP, ScheduledReset, ScriptID, PrivilegedAccountUserName, PrivilegedAccountPassword, KeyType, PassPhrase, PrivateKey, HostID, HostName, HostType, OperatingSystem, SQLInstanceName, "
                query += "DatabasePortNumber, RemoteConnectionPortNumber, DelayPasswordResetTasks, Dependencies, SiteID, EnablePassword, PrivAccountReset) "
                query += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                Dim PasswordstateCommand As New OleDbCommand(query, PasswordstateConnection)

                ' Queue time comes from Common.GetCurrentDateTime rather than the database clock.
                PasswordstateCommand.Parameters.AddWithValue("QueuedAt", Common.GetCurrentDateTime())
                PasswordstateCommand.Parameters.AddWithValue("PasswordID", PasswordID)
                PasswordstateCommand.Parameters.AddWithValue("Title", Title)
                PasswordstateCommand.Parameters.AddWithValue("UserName", UserName)
                PasswordstateCommand.Parameters.AddWithValue("Description", [Description])

                ' ExpiryDate may be empty: Nothing or DBNull become a database null. Any other
                ' value must convert through CDate, or the call throws before any row is written.
                If ExpiryDate Is DBNull.Value Or ExpiryDate Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
                Else
                    PasswordstateCommand.Parameters.AddWithValue("ExpiryDate", CDate(ExpiryDate))
                End If

                PasswordstateCommand.Parameters.AddWithValue("URL", URL)
                ' Both passwords are prefixed with the password ID and the "¿" separator before
                ' encryption, which ties each ciphertext to this record. The encrypted byte array
                ' is passed as it is, whereas the generic fields below are stored as hex strings.
                PasswordstateCommand.Parameters.AddWithValue("Password", Crypto.AES_Encrypt(PasswordID + "¿" + [Password]))
                PasswordstateCommand.Parameters.AddWithValue("OldPassword", Crypto.AES_Encrypt(PasswordID + "¿" + OldPassword))

                ' Each generic field follows the same three-way rule: Nothing, DBNull or an empty
                ' string store null. Any other value is prefixed with the password ID and "¿",
                ' encrypted, and stored as text from Crypto.ToHexString. The same block repeats
                ' unchanged for fields 2 to 10.
                If GenericField1 Is DBNull.Value Or GenericField1 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField1", DBNull.Value)
                    
                ElseIf GenericField1.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField1", DBNull.Value)

                Else
                    ' CStr together with & turns a non-string field value, such as a number, into
                    ' text before it is encrypted.
                    Dim EncryptedGenericField1 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField1))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField1", Crypto.ToHexString(EncryptedGenericField1))
                End If

                If GenericField2 Is DBNull.Value Or GenericField2 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField2", DBNull.Value)
                    
                ElseIf GenericField2.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField2", DBNull.Value)

                Else
                    Dim EncryptedGenericField2 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField2))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField2", Crypto.ToHexString(EncryptedGenericField2))

                End If

                If GenericField3 Is DBNull.Value Or GenericField3 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField3", DBNull.Value)
                    
                ElseIf GenericField3.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField3", DBNull.Value)

                Else
                    Dim EncryptedGenericField3 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField3))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField3", Crypto.ToHexString(EncryptedGenericField3))

                End If

                If GenericField4 Is DBNull.Value Or GenericField4 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField4", DBNull.Value)
                    
                ElseIf GenericField4.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField4", DBNull.Value)

                Else
                    Dim EncryptedGenericField4 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField4))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField4", Crypto.ToHexString(EncryptedGenericField4))

                End If

                If GenericField5 Is DBNull.Value Or GenericField5 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField5", DBNull.Value)
                    
                ElseIf GenericField5.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField5", DBNull.Value)
                Else
                    Dim EncryptedGenericField5 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField5))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField5", Crypto.ToHexString(EncryptedGenericField5))

                End If

                If GenericField6 Is DBNull.Value Or GenericField6 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField6", DBNull.Value)
                    
                ElseIf GenericField6.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField6", DBNull.Value)

                Else
                    Dim EncryptedGenericField6 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField6))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField6", Crypto.ToHexString(EncryptedGenericField6))

                End If

                If GenericField7 Is DBNull.Value Or GenericField7 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField7", DBNull.Value)
                    
                ElseIf GenericField7.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField7", DBNull.Value)

                Else
                    Dim EncryptedGenericField7 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField7))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField7", Crypto.ToHexString(EncryptedGenericField7))

                End If

                If GenericField8 Is DBNull.Value Or GenericField8 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField8", DBNull.Value)
                    
                ElseIf GenericField8.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField8", DBNull.Value)

                Else
                    Dim EncryptedGenericField8 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField8))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField8", Crypto.ToHexString(EncryptedGenericField8))

                End If

                If GenericField9 Is DBNull.Value Or GenericField9 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField9", DBNull.Value)
                    
                ElseIf GenericField9.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField9", DBNull.Value)

                Else
                    Dim EncryptedGenericField9 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField9))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField9", Crypto.ToHexString(EncryptedGenericField9))

                End If

                If GenericField10 Is DBNull.Value Or GenericField10 Is Nothing Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField10", DBNull.Value)
                    
                ElseIf GenericField10.ToString = "" Then
                    PasswordstateCommand.Parameters.AddWithValue("GenericField10", DBNull.Value)

                Else
                    Dim EncryptedGenericField10 As Byte() = Crypto.AES_Encrypt(CStr(PasswordID + "¿" & GenericField10))
                    PasswordstateCommand.Parameters.AddWithValue("GenericField10", Crypto.ToHexString(EncryptedGenericField10))

                End If

                PasswordstateCommand.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
                PasswordstateCommand.Parameters.AddWithValue("AccountType", AccountType)
                PasswordstateCommand.Parameters.AddWithValue("Notes", Notes)
                PasswordstateCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
                PasswordstateCommand.Parameters.AddWithValue("PasswordList", PasswordList)
                PasswordstateCommand.Parameters.AddWithValue("TreePath", TreePath)
                PasswordstateCommand.Parameters.AddWithValue("ADAccount", ADAccount)
                PasswordstateCommand.Parameters.AddWithValue("ADDomainNetBIOS", ADDomainNetBIOS)
                PasswordstateCommand.Parameters.AddWithValue("FQDN", FQDN)
                PasswordstateCommand.Parameters.AddWithValue("ADDomainLDAP", ADDomainLDAP)
                PasswordstateCommand.Parameters.AddWithValue("ScheduledReset", ScheduledReset)

                ' AD accounts always store script "0". For other accounts, a blank ScriptID can
                ' only reach this point when AccountType reads active directory but ADAccount is
                ' false, because the checks above reject a blank script for every other type. That
                ' case is also stored as "0".
                If ADAccount Then
                    PasswordstateCommand.Parameters.AddWithValue("ScriptID", "0")
                Else
                    If ScriptID = "" Then
                        PasswordstateCommand.Parameters.AddWithValue("ScriptID", "0")
                    Else
                        PasswordstateCommand.Parameters.AddWithValue("ScriptID", ScriptID)
                    End If
                End If

                PasswordstateCommand.Parameters.AddWithValue("PrivilegedAccountUserName", PrivilegedAccountUserName)

                ' Privileged credentials are encrypted without the password-ID prefix used for the
                ' account's own secrets. An empty value passes Nothing instead of an encrypted
                ' empty string, and PassPhrase, PrivateKey and EnablePassword follow the same
                ' rule.
                If PrivilegedAccountPassword <> "" Then
                    PasswordstateCommand.Parameters.AddWithValue("PrivilegedAccountPassword", Crypto.AES_Encrypt(PrivilegedAccountPassword))
                Else
                    PasswordstateCommand.Parameters.AddWithValue("PrivilegedAccountPassword", Nothing)
                End If

                PasswordstateCommand.Parameters.AddWithValue("KeyType", KeyType)

                If PassPhrase <> "" Then
                    PasswordstateCommand.Parameters.AddWithValue("PassPhrase", Crypto.AES_Encrypt(PassPhrase))
                Else
                    PasswordstateCommand.Parameters.AddWithValue("PassPhrase", Nothing)
                End If

                If PrivateKey <> "" Then
                    PasswordstateCommand.Parameters.AddWithValue("PrivateKey", Crypto.AES_Encrypt(PrivateKey))
                Else
                    PasswordstateCommand.Parameters.AddWithValue("PrivateKey", Nothing)
                End If


                ' AD accounts store HostID "0" and Nothing for every host detail, whatever host
                ' arguments were passed in.
                If ADAccount Then
                    PasswordstateCommand.Parameters.AddWithValue("HostID", "0")
                    PasswordstateCommand.Parameters.AddWithValue("HostName", Nothing)
                    PasswordstateCommand.Parameters.AddWithValue("HostType", Nothing)
                    PasswordstateCommand.Parameters.AddWithValue("OperatingSystem", Nothing)
                    PasswordstateCommand.Parameters.AddWithValue("SQLInstanceName", Nothing)
                    PasswordstateCommand.Parameters.AddWithValue("DatabasePortNumber", Nothing)
                    PasswordstateCommand.Parameters.AddWithValue("RemoteConnectionPortNumber", Nothing)

                Else
                    PasswordstateCommand.Parameters.AddWithValue("HostID", HostID)
                    PasswordstateCommand.Parameters.AddWithValue("HostName", HostName)
                    PasswordstateCommand.Parameters.AddWithValue("HostType", HostType)
                    PasswordstateCommand.Parameters.AddWithValue("OperatingSystem", OperatingSystem)
                    PasswordstateCommand.Parameters.AddWithValue("SQLInstanceName", SQLInstanceName)


                    ' A blank database port is passed as Nothing, while a blank
                    ' RemoteConnectionPortNumber is written as the empty string.
                    If DatabasePortNumber <> "" Then
                        PasswordstateCommand.Parameters.AddWithValue("DatabasePortNumber", DatabasePortNumber)
                    Else
                        PasswordstateCommand.Parameters.AddWithValue("DatabasePortNumber", Nothing)
                    End If


                    PasswordstateCommand.Parameters.AddWithValue("RemoteConnectionPortNumber", RemoteConnectionPortNumber)

                End If

                PasswordstateCommand.Parameters.AddWithValue("DelayPasswordResetTasks", DelayPasswordResetTasks)
                ' Stores the count gathered before the insert, so the queued task records how many
                ' reset tasks existed for this password at queue time.
                PasswordstateCommand.Parameters.AddWithValue("Dependencies", Dependencies)
                PasswordstateCommand.Parameters.AddWithValue("SiteID", SiteID)

                If EnablePassword <> "" Then
                    PasswordstateCommand.Parameters.AddWithValue("EnablePassword", Crypto.AES_Encrypt(EnablePassword))
                Else
                    PasswordstateCommand.Parameters.AddWithValue("EnablePassword", Nothing)
                End If

                ' The last parameter, matching the final column PrivAccountReset in the list
                ' above.
                PasswordstateCommand.Parameters.AddWithValue("PrivAccountReset", PrivAccountReset)


                ' Any database error thrown by ExecuteNonQuery propagates out of the method, so no
                ' audit entry is written for a failed insert.
                PasswordstateConnection.Open()
                PasswordstateCommand.ExecuteNonQuery()
                PasswordstateCommand.Dispose()

            End Using


            ' Audit Log Entry
            Dim strAuditDescription As String = ""
            Dim strAuditDescriptionAccountDetails As String = ""
            Dim strFullPath As String = ""

            ' Avoids a doubled separator at the root. TreePath "\" with list "Finance" gives
            ' "\Finance", while TreePath "\IT" gives "\IT\Finance".
            If TreePath = "\" Then
                strFullPath = TreePath + PasswordList
            Else
                strFullPath = TreePath + "\" + PasswordList
            End If

            ' The bracket opened in this text is closed by the "), due to" text appended after the
            ' optional Description part, so the two pieces must stay together.
            strAuditDescription = "The Web API (WebAPI) updated the Password for account '" + Title + "' (Password List = " + strFullPath + ", UserName = " + UserName

            If [Description] <> "" Then
                strAuditDescriptionAccountDetails = strAuditDescriptionAccountDetails + ", Description = " + [Description]
            End If

            strAuditDescription = strAuditDescription + strAuditDescriptionAccountDetails + "), due to an Account Discovery Job. This resulted in a record being added to the queue to perform appropriate Password Reset tasks. "

            ' The empty middle branch adds no target sentence for Office 365 and Azure Active
            ' Directory accounts. Every other non-AD account names its host.
            If ADAccount Then
                strAuditDescription = strAuditDescription + "This account relates to an Active Directory account on the domain " + ADDomainNetBIOS + " (" + FQDN + ")."
            ElseIf AccountType = "Office 365" Or AccountType = "Azure Active Directory" Then
            Else
                strAuditDescription = strAuditDescription + "This account relates to the Host " + HostName + "."
            End If


            If MyReason <> "" Then
                strAuditDescription = strAuditDescription + " Reason = " + MyReason + "."
            End If

            ' CInt throws on a non-numeric PasswordListID or PasswordID only after the queue row
            ' has been committed. A bad ID therefore leaves a queued task without its audit entry.
            AddAuditing("Password Reset Added to Queue", strAuditDescription, CInt(PasswordListID), CInt(PasswordID), 2, HostID, "WebAPI", "Web API", "Account")


        End If

    End Sub

    ''' <summary>
    ''' Sets LastUpdated from the database server's clock through GETDATE(), unlike QueuedAt above,
    ''' which uses Common.GetCurrentDateTime. An unknown PasswordID updates no rows and raises no
    ''' error.
    ''' </summary>
    Public Overloads Shared Sub UpdatePasswordLastUpdatedField(ByVal PasswordID As String)

        Dim query As String = ""

        Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        query = "UPDATE [Passwords] SET LastUpdated = GETDATE() "
        query += "WHERE (PasswordID = ?)"

        Dim PasswordstateCommand As New OleDbCommand(query, PasswordstateConnection)

        PasswordstateCommand.Parameters.AddWithValue("PasswordID", PasswordID)

        PasswordstateConnection.Open()
        PasswordstateCommand.ExecuteNonQuery()
        PasswordstateConnection.Close()
        PasswordstateCommand.Dispose()
        PasswordstateConnection.Dispose()
        End Using

    End Sub
    
    ''' <summary>
    ''' Returns True when at least one ACL row for the password has AccessExpiresOnPasswordChange =
    ''' 1 and joins to an existing Passwords row. With no rows, or no flagged rows, it stays False.
    ''' </summary>
    Public Overloads Shared Function QueryAccessExpiresOnPasswordChange(ByVal PasswordID As String) As Boolean

        Dim query As String = ""
        Dim AccessExpiresOnPasswordChange As Boolean = False

        Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" + ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            PasswordstateConnection.Open()

            ' The selected columns are never read; only whether any row exists affects the result.
            query = "SELECT PasswordsACL.PasswordID, Passwords.Title "
            query += "FROM [PasswordsACL] "
            query += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
            query += "WHERE (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1)"

            Dim PasswordstateCommand As New OleDbCommand(query, PasswordstateConnection)

            PasswordstateCommand.Parameters.AddWithValue("PasswordID", PasswordID)

            Dim PasswordstateDataReader As OleDbDataReader = PasswordstateCommand.ExecuteReader

            ' The loop only sets the flag, so one matching row or many give the same answer.
            If PasswordstateDataReader.HasRows Then

                Do While PasswordstateDataReader.Read()

                    AccessExpiresOnPasswordChange = True

                Loop

            End If

            PasswordstateDataReader.Dispose()
            PasswordstateCommand.Dispose()
            PasswordstateConnection.Dispose()

        End Using

        Return AccessExpiresOnPasswordChange

    End Function

End Class
