Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.DirectoryServices.AccountManagement

''' <summary>
''' Returns the private key stored on one password record to a remote session launcher. Post checks
''' the three request fields and decodes the user ID, then reads that user's stored remote-session
''' API key, decrypts it and compares it with the supplied key. A second query fetches the password
''' only where the user has rights to it, either directly or through a security group, and either on
''' its list or on the password itself. It then scans the list's ten generic field settings for a
''' field typed "Private Key". The decoded user ID is shared by both queries, and the key check runs
''' before the password lookup.
''' </summary>
Public Class RemoteSessionKeyController
    Inherits System.Web.Http.ApiController

    ''Example Request Body JSON
    ''{"UserID":"<encrypted user id>",
    ''"PasswordID":"<password id>",
    ''"APIKey":"<remote session api key>"}

    ''Begin
    Function Post(ByVal MyRemoteSessionKey As RemoteSessionKeyPost) As HttpResponseMessage

        Dim strSQL As String = ""
        Dim strPrivateKey As String = ""
        ' Stays False unless a row's decrypted API key equals the supplied key.
        Dim blnSuccess As Boolean = False
        Dim strPasswordID As String = ""
        Dim strUserID As String = ""
        Dim strAPIKey As String = ""
        ' The list collects results, but only its first item is returned at the end.
        Dim MyPrivateKeys As New List(Of PrivateKey)
        ' This one PrivateKey instance receives the key read from the password row.
        Dim MyPrivateKey As New PrivateKey

        ' Each missing field is reported as Unauthorized with a message naming that field, and its
        ' local stays the empty string.
        If IsNothing(MyRemoteSessionKey.UserID) Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("UserID not specified for Remote Session Launcher."), True)
        Else
            ' The user ID arrives XOR-encoded with a fixed key; the decoded value is bound as
            ' @UserID in both queries and appears in the invalid-key message.
            strUserID = Passwordstate.Crypto.XORDecryption("9119", MyRemoteSessionKey.UserID)
        End If

        If IsNothing(MyRemoteSessionKey.PasswordID) Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("PasswordID not specified for Remote Session Launcher."), True)
        Else
            strPasswordID = MyRemoteSessionKey.PasswordID
        End If

        If IsNothing(MyRemoteSessionKey.APIKey) Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("APIKey not specified for Remote Session Launcher."), True)
        Else
            strAPIKey = MyRemoteSessionKey.APIKey
        End If

        ''Verify the APIKey
        Using MyConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' This connection is used only to read the user's stored API key, with the user ID
            ' bound as a parameter.
            MyConnection.Open()

            strSQL = "SELECT RemoteSessionAPIKey "
            strSQL = strSQL & "FROM [UserAccounts] "
            strSQL = strSQL & "WHERE (UserID = @UserID) "

            Dim myReader As SqlDataReader
            Dim myCommand As New SqlCommand(strSQL, MyConnection)
            myCommand.Parameters.AddWithValue("@UserID", strUserID)
            myReader = myCommand.ExecuteReader()
            If myReader.HasRows Then
                Do While myReader.Read()
                    ' The raw column is first passed through CheckNullByte, then decrypted with
                    ' AES_Decrypt. ExtractPasswordValue receives it along with the table, key
                    ' column and user ID, and its result must equal the supplied key with "=".
                    If Common.ExtractPasswordValue("UserAccounts", "UserID", strUserID, "RemoteSessionAPIKey", Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(myReader("RemoteSessionAPIKey")))) = strAPIKey Then
                        blnSuccess = True
                    End If
                Loop
            End If
            ' The reader is released before End Using closes the connection.
            myReader.Dispose()
        End Using

        If blnSuccess = False Then
            ' Reached when no row exists for the user or the stored key did not match; the message
            ' names the decoded user ID.
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("Remote Session Launcher API Key not valid for user '{0}'.", strUserID), True)
        End If
        ''End

        ''Pick up encrypted credentials for Remote Session Launcher
        Using MyConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            MyConnection.Open()

            Dim MyCommand As New SqlCommand(strSQL, MyConnection)

            ' Each settings array defaults to eight empty entries so indexes 2 and 7 exist when a
            ' list has no settings for that field. Stored settings must therefore split into at
            ' least eight parts.
            Dim strGenericField1_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField2_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField3_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField4_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField5_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField6_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField7_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField8_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField9_Settings() As String = {"", "", "", "", "", "", "", ""}
            Dim strGenericField10_Settings() As String = {"", "", "", "", "", "", "", ""}

            ' Joins each password to its list and to the list's column settings, so each of the
            ' ten generic fields comes back with both its settings string and its stored value.
            strSQL = "SELECT Passwords.PasswordID, PasswordListColumnSettings.GenericField1_Settings, PasswordListColumnSettings.GenericField2_Settings, PasswordListColumnSettings.GenericField3_Settings, PasswordListColumnSettings.GenericField4_Settings, PasswordListColumnSettings.GenericField5_Settings, PasswordListColumnSettings.GenericField6_Settings, PasswordListColumnSettings.GenericField7_Settings, "
            strSQL = strSQL & "PasswordListColumnSettings.GenericField8_Settings, PasswordListColumnSettings.GenericField9_Settings, PasswordListColumnSettings.GenericField10_Settings, "
            strSQL = strSQL & "Passwords.GenericField1, Passwords.GenericField2, Passwords.GenericField3, Passwords.GenericField4, Passwords.GenericField5, Passwords.GenericField6, Passwords.GenericField7, Passwords.GenericField8, Passwords.GenericField9, Passwords.GenericField10 "
            strSQL = strSQL & "FROM [Passwords] "
            strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQL = strSQL & "INNER JOIN [PasswordListColumnSettings] ON PasswordListColumnSettings.PasswordListID = Passwords.PasswordListID "
            strSQL = strSQL & "WHERE (PasswordID = @PasswordID) "
            ' only a password that the user may see, through the user's or a group's rights on its list or on the password itself
            strSQL = strSQL & "AND (Passwords.PasswordListID IN (SELECT PasswordListID FROM [PasswordListsACL] WHERE (UserID = @UserID) OR SecurityGroupID IN (SELECT SecurityGroupID FROM [SecurityGroupsMembership] WHERE (UserID = @UserID))) "
            ' The outer parentheses group the list ACL test and the password ACL test, so the
            ' PasswordID filter applies to either route of access.
            strSQL = strSQL & "OR Passwords.PasswordID IN (SELECT PasswordID FROM [PasswordsACL] WHERE (UserID = @UserID) OR SecurityGroupID IN (SELECT SecurityGroupID FROM [SecurityGroupsMembership] WHERE (UserID = @UserID)))) "

            Dim myReader As SqlDataReader
            Dim myPasswordCommand As New SqlCommand(strSQL, MyConnection)
            ' @UserID is referenced four times in the query but needs to be added only once.
            myPasswordCommand.Parameters.AddWithValue("@PasswordID", strPasswordID)
            myPasswordCommand.Parameters.AddWithValue("@UserID", strUserID)
            myReader = myPasswordCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()

                    ' Non-empty settings replace the default by splitting on ";"; CType of the
                    ' one-character string gives the separator array {";"}. For example
                    ' "a;b;Private Key;c;d;e;f;g" gives "Private Key" at index 2 and "g" at index
                    ' 7.
                    If Not myReader("GenericField1_Settings").ToString() = "" Then strGenericField1_Settings = myReader("GenericField1_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField2_Settings").ToString() = "" Then strGenericField2_Settings = myReader("GenericField2_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField3_Settings").ToString() = "" Then strGenericField3_Settings = myReader("GenericField3_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField4_Settings").ToString() = "" Then strGenericField4_Settings = myReader("GenericField4_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField5_Settings").ToString() = "" Then strGenericField5_Settings = myReader("GenericField5_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField6_Settings").ToString() = "" Then strGenericField6_Settings = myReader("GenericField6_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField7_Settings").ToString() = "" Then strGenericField7_Settings = myReader("GenericField7_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField8_Settings").ToString() = "" Then strGenericField8_Settings = myReader("GenericField8_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField9_Settings").ToString() = "" Then strGenericField9_Settings = myReader("GenericField9_Settings").ToString().Split(CType(";", Char()))
                    If Not myReader("GenericField10_Settings").ToString() = "" Then strGenericField10_Settings = myReader("GenericField10_Settings").ToString().Split(CType(";", Char()))

                    ' Fields are tested in order 1 to 10, so if fields 3 and 8 are both typed
                    ' "Private Key", the value from field 8 wins. Index 7 of the settings is
                    ' passed to ExtractGenericFieldValue with the password ID, the raw field value
                    ' and the field label.
                    If strGenericField1_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField1").ToString(), "Generic Field 1", strGenericField1_Settings(7))
                    If strGenericField2_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField2").ToString(), "Generic Field 2", strGenericField2_Settings(7))
                    If strGenericField3_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField3").ToString(), "Generic Field 3", strGenericField3_Settings(7))
                    If strGenericField4_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField4").ToString(), "Generic Field 4", strGenericField4_Settings(7))
                    If strGenericField5_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField5").ToString(), "Generic Field 5", strGenericField5_Settings(7))
                    If strGenericField6_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField6").ToString(), "Generic Field 6", strGenericField6_Settings(7))
                    If strGenericField7_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField7").ToString(), "Generic Field 7", strGenericField7_Settings(7))
                    If strGenericField8_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField8").ToString(), "Generic Field 8", strGenericField8_Settings(7))
                    If strGenericField9_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField9").ToString(), "Generic Field 9", strGenericField9_Settings(7))
                    If strGenericField10_Settings(2) = "Private Key" Then strPrivateKey = Common.ExtractGenericFieldValue(CStr(myReader("PasswordID")), myReader("GenericField10").ToString(), "Generic Field 10", strGenericField10_Settings(7))

                    ' If no field is typed "Private Key", Key keeps strPrivateKey's prior value,
                    ' which is "" on the first row.
                    MyPrivateKey.Key = strPrivateKey

                    MyPrivateKeys.Add(MyPrivateKey)
                Loop
            End If
            myReader.Dispose()

        End Using

        ''Return the Private Key
        If MyPrivateKeys.Count = 0 Then
            ' An empty list covers both a missing password and a password the user cannot see, and
            ' both get the same NotFound message.
            Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordID '{0}' not found.", strPasswordID), True)
        End If
        ' Only the first collected key is serialized into the 200 response.
        Return Request.CreateResponse(HttpStatusCode.OK, MyPrivateKeys.Item(0))

    End Function
    ''End

End Class
