Imports System
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net

Public Class RemoteDesktopManager
    ''' <summary>
    ''' Returns which store the caller's key belongs to by decrypting every stored key and comparing
    ''' the part after the "¿" separator with APIKey. A match on any password list gives "Password
    ''' List". Otherwise the system settings key decides between "System Settings" and "Invalid
    ''' Key". If neither query returns rows, APIKeyType keeps whatever default RDMAPIKeyType gives
    ''' it.
    ''' </summary>
    Public Shared Function QueryAPIKeyType(ByVal APIKey As String) As RDMAPIKeyType
        Dim _SQL As String = ""
        Dim bResponse As RDMAPIKeyType = New RDMAPIKeyType

        Using _SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            _SQLConnection.Open()

            _SQL = "SELECT PasswordListID, APIKey FROM [PasswordLists] WHERE (APIKey IS NOT NULL) AND (APIKey <> '')"

            Dim command As SqlCommand = New SqlCommand(_SQL, _SQLConnection)
            Dim dataReader As SqlDataReader = command.ExecuteReader

            If dataReader.HasRows Then
                While dataReader.Read()
                    ' Each stored value is decrypted and split on "¿", and only the second segment
                    ' is compared. The loop does not stop at a match, but nothing resets the value
                    ' once "Password List" has been set.
                    If Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader("APIKey"))).Split("¿")(1) = APIKey Then
                        bResponse.APIKeyType = "Password List"
                    End If
                End While
            End If

            dataReader.Dispose()

            ' The system settings lookup runs only when no password list key matched. It uses a
            ' second connection opened while the first is still inside its Using block.
            If bResponse.APIKeyType <> "Password List" Then
                ' Need to check the API Key against the 'System Settings' > 'APIKey' value, just in case a native API Key was used as the JWT APIKey when logging on
                Using _SQLConnection2 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                    _SQLConnection2.Open()

                    _SQL = "SELECT APIKey FROM [SystemSettings]"

                    Dim command2 As SqlCommand = New SqlCommand(_SQL, _SQLConnection2)
                    Dim dataReader2 As SqlDataReader = command2.ExecuteReader

                    If dataReader2.HasRows Then
                        ' Each row overwrites APIKeyType, so with several rows the last one read
                        ' decides the result.
                        While dataReader2.Read()
                            Dim tmpAPIKey As String = Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader2("APIKey")))
                            ' An empty decrypted value is treated as a mismatch rather than split,
                            ' so it never reaches the segment index.
                            If tmpAPIKey.ToString <> "" Then
                                If tmpAPIKey.Split("¿")(1) = APIKey Then
                                    bResponse.APIKeyType = "System Settings"
                                Else
                                    bResponse.APIKeyType = "Invalid Key"
                                End If
                            Else
                                bResponse.APIKeyType = "Invalid Key"
                            End If
                        End While
                    End If

                    dataReader2.Dispose()
                End Using
            End If
        End Using

        Return bResponse
    End Function

    ''' <summary>
    ''' Resolves the key to a password list in the same way as QueryAPIKeyType. It then validates
    ''' the key and returns either that single list or every non-folder, non-private list. The
    ''' second case is what happens when no list key matched and _PasswordListID stays empty.
    ''' </summary>
    Public Shared Function QueryPasswordLists(ByVal APIKey As String) As IEnumerable(Of RDMPasswordList)
        Dim _SQL As String = ""
        Dim _PasswordListID As String = ""
        Dim _Path As String = ""
        Dim bResponse As List(Of RDMPasswordList) = New List(Of RDMPasswordList)()

        Using _SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            _SQLConnection.Open()

            _SQL = "SELECT PasswordListID, APIKey FROM [PasswordLists] WHERE (APIKey IS NOT NULL) AND (APIKey <> '')"

            Dim command As SqlCommand = New SqlCommand(_SQL, _SQLConnection)
            Dim dataReader As SqlDataReader = command.ExecuteReader

            If dataReader.HasRows Then
                ' When more than one list holds a matching key, the last row read wins because the
                ' ID is overwritten on every match.
                While dataReader.Read()
                    If Passwordstate.Crypto.AES_Decrypt(Common.CheckNullByte(dataReader("APIKey"))).Split("¿")(1) = APIKey Then
                        _PasswordListID = dataReader("PasswordListID")
                    End If
                End While
            End If

            dataReader.Dispose()
        End Using

        ' An empty _PasswordListID is passed through to ValidateAPIKey unchanged. The branch below
        ' only picks which message to report, naming the list when one was found and the system
        ' settings key otherwise.
        If Common.ValidateAPIKey(_PasswordListID, APIKey) = False Then
            If _PasswordListID <> "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", _PasswordListID), True)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key as specified in the 'System Settings' section of Passwordstate. Please check the API Key value has been specified, and is correct."), True)
            End If
        End If

        ' This query opens a fresh connection because the first one was closed when its Using
        ' block ended.
        Using _SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            _SQLConnection.Open()

            _SQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.TreePath, AccountTypes.CustomImage "
            _SQL += "FROM [PasswordLists] "
            ' The LEFT OUTER JOIN keeps lists whose image has no AccountTypes row. CustomImage
            ' then comes back as DBNull and is skipped below.
            _SQL += "LEFT OUTER JOIN [AccountTypes] ON AccountTypes.ImageFileName = PasswordLists.ImageFileName "
            ' Folders are always excluded. The list filter is then either the single matched ID,
            ' bound as a parameter, or all non-private lists.
            _SQL += "WHERE (PasswordLists.Folder <> 1) "
            If _PasswordListID <> "" Then
                _SQL += "AND (PasswordLists.PasswordListID = @PasswordListID) "
            Else
                _SQL += "AND (PasswordLists.PrivatePasswordList = 0) "
            End If
            _SQL += "ORDER BY PasswordLists.TreePath, PasswordLists.PasswordList"

            Dim command As SqlCommand = New SqlCommand(_SQL, _SQLConnection)

            If _PasswordListID <> "" Then
                command.Parameters.AddWithValue("@PasswordListID", _PasswordListID)
            End If

            Dim dataReader As SqlDataReader = command.ExecuteReader

            If dataReader.HasRows Then
                While dataReader.Read()

                    Dim _bResponse As RDMPasswordList = New RDMPasswordList

                    _bResponse.PasswordListID = dataReader("PasswordListID")
                    _bResponse.PasswordList = dataReader("PasswordList").ToString
                    _bResponse.Description = dataReader("Description").ToString
                    _bResponse.ImageFileName = dataReader("ImageFileName").ToString

                    ' This avoids a doubled backslash at the root. TreePath "\" with list
                    ' "Servers" gives "\Servers", while "\IT" with "Servers" gives "\IT\Servers".
                    If dataReader("TreePath").ToString = "\" Then
                        _Path = dataReader("TreePath").ToString & dataReader("PasswordList")
                    Else
                        _Path = dataReader("TreePath").ToString & "\" & dataReader("PasswordList")
                    End If
                    _bResponse.TreePath = _Path

                    If Not dataReader("CustomImage") Is DBNull.Value Then
                        _bResponse.CustomImage = dataReader("CustomImage")
                    End If

                    bResponse.Add(_bResponse)

                End While
            Else
                ' An empty result is reported as NotFound, and bResponse is still returned empty
                ' after this call.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("There were no Shared Password Lists to retrieve."), True)
            End If

            dataReader.Dispose()
        End Using

        Return bResponse
    End Function

    ''' <summary>
    ''' Validates the key against the given list before reading any password rows. The bOK flag
    ''' guards the query, so a failed check returns an empty list if ShowHttpResponseMessage
    ''' returns. Only the ID, title, username and description of non-deleted passwords are returned.
    ''' </summary>
    Public Shared Function QueryPasswords(ByVal PasswordListID As Integer, ByVal APIKey As String) As IEnumerable(Of RDMPassword)
        Dim _SQL As String = ""
        Dim bResponse As List(Of RDMPassword) = New List(Of RDMPassword)()

        Dim bOK As Boolean = True

        ' Validate APIKey first
        If IsNothing(APIKey) Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", PasswordListID), True)
            bOK = False
        Else
            ' Validate the APIKey first before continuing
            If Common.ValidateAPIKey(PasswordListID, APIKey) = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the API Key for PasswordListID '{0}'. Please check the PasswordListID and API Key values have been specified, and are correct.", PasswordListID), True)
                bOK = False
            End If
        End If

        If bOK = True Then
            Using _SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                _SQLConnection.Open()

                ' DISTINCT and the LEFT OUTER JOIN keep passwords without a domain. For those rows
                ' ADDomainNetBIOS is DBNull, which ToString turns into "" and the prefix step
                ' below skips.
                _SQL = "SELECT DISTINCT Passwords.PasswordID, Passwords.Username, Passwords.Title, Passwords.Description, ADDomains.ADDomainNetBIOS "
                _SQL += "FROM [Passwords] "
                _SQL += "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                _SQL += "WHERE (Passwords.PasswordListID = @PasswordListID) AND (Passwords.Deleted = 0) "
                _SQL += "ORDER BY Passwords.Title"

                Dim command As SqlCommand = New SqlCommand(_SQL, _SQLConnection)
                command.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                Dim dataReader As SqlDataReader = command.ExecuteReader

                If dataReader.HasRows Then
                    While dataReader.Read()

                        Dim _bResponse As RDMPassword = New RDMPassword

                        Dim tmpUsername As String = dataReader("UserName").ToString

                        ' Format the UserName in line with how UserName's are being entered into the password record
                        If dataReader("ADDomainNetBIOS").ToString <> "" AndAlso (Not tmpUsername.Contains("@") And Not tmpUsername.ToString.Contains("\")) Then
                            tmpUsername = dataReader("ADDomainNetBIOS").ToString & "\" & tmpUsername
                        End If

                        _bResponse.PasswordID = dataReader("PasswordID")
                        _bResponse.Title = dataReader("Title").ToString
                        _bResponse.UserName = tmpUsername
                        _bResponse.Description = dataReader("Description").ToString

                        bResponse.Add(_bResponse)
                    End While
                Else
                    ' No matching rows reports NotFound with the requested list ID, and the empty
                    ' list is still returned afterwards.
                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("No Passwords found in the Password Lists for PasswordListID of '{0}'.", PasswordListID), True)
                End If

                dataReader.Dispose()
            End Using
        End If

        Return bResponse
    End Function
End Class
