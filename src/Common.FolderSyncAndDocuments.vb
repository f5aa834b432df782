' Keeps the PasswordListsACL entries of a password list or folder in step with permissions
' gathered from the lists nested below it, builds the folder path above a list, and fetches single
' documents for the API. ReturnHighestPermissionsNestedPasswordLists walks the tree downward and
' reduces every ACL entry it finds to one row per user or security group, keeping the highest
' level as ranked by AccessPermissionGreater. Its table carries the Permissions, UserID and
' SecurityGroupID columns that SynchronizeFolderAccessPermissions and
' RemoveErroneousFolderPermissions read. SynchronizeFolderAccessPermissions inserts entries the
' list lacks, UpdateFolderSyncPermissions rewrites the entry of one principal, and
' RemoveErroneousFolderPermissions deletes entries whose principal is absent from the given table.
' The three document queries share one shape: read a row by DocumentID, check the caller's IP
' against the owning list's encrypted allowed ranges, and return the content still encrypted.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports PasswordstateAPI.Passwordstate
Imports System.Web
Imports System.Web.Optimization
Imports System.Net.Mail
Imports System.ServiceModel.OperationContext
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.DirectoryServices
Imports System.DirectoryServices.Protocols
Imports System.Net.NetworkInformation
Imports System.Reflection.AssemblyName
Imports System.ServiceModel.Security
Imports System.Data.OleDb
Imports System.Configuration


Partial Public Class Common
    Inherits ApiController

    ''' <summary>
    ''' Builds the backslash path of the folders above a password list, from the top down, such as
    ''' "\Root\Infra". The recursive query climbs from the list to the top of the tree, and the
    ''' loops below chain names starting at the list's parent. The list's own name is never part of
    ''' the result, and a list whose parent is not among the returned rows, or an ID with no
    ''' TreeViewState row, gives "\".
    ''' </summary>
    Public Shared Function QueryPasswordListPath(PasswordListID As Integer) As String
        Dim cteQuery As String = ""
        Dim rowCount As Integer = 0
        Dim countBack As Integer = 0
        Dim parentListID As Integer = 0
        Dim listPath As String = ""

        Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        PasswordstateConnection.Open()

        cteQuery = ";"
        ' The anchor selects the requested list, and each recursive step joins the current row's
        ' ParentListID to the next TreeViewState row, so the result holds the list and every
        ' ancestor. MAXRECURSION 0 lifts SQL Server's default limit of 100 levels, so deep trees
        ' do not make the query fail.
        cteQuery &= "WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, ManualFolderPermissions) AS ( "
        cteQuery &= "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions FROM [TreeViewState] "
        cteQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID "
        cteQuery &= "WHERE (TreeViewState.PasswordListID = ?) "
        cteQuery &= "UNION ALL "
        cteQuery &= "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions FROM [TreeViewState] AS a "
        cteQuery &= "INNER JOIN [cteTreeViewState] AS T ON a.PasswordListID = T.ParentListID "
        cteQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID ) "
        cteQuery &= "SELECT DISTINCT PasswordListID, ParentListID, PasswordList FROM [cteTreeViewState]OPTION (MAXRECURSION 0);"

        Dim PasswordListPathList As New List(Of PasswordListPath)
        Using command As OleDbCommand = New OleDbCommand(cteQuery, PasswordstateConnection)
        ' OLE DB binds the ? markers by position and ignores this name; this value fills the
        ' single marker in the anchor.
        command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
        Using reader As OleDbDataReader = command.ExecuteReader()

        If reader.HasRows Then
            While reader.Read
                rowCount += 1
                Dim PasswordListPathOBJ As New PasswordstateAPI.PasswordListPath

                PasswordListPathOBJ.PasswordListID = reader("PasswordListID")
                PasswordListPathOBJ.PasswordList = reader("PasswordList")
                PasswordListPathOBJ.ParentListID = reader("ParentListID")
                PasswordListPathList.Add(PasswordListPathOBJ)

                ' The walk starts at the requested list's parent, not at the list itself, which is
                ' why the list's own name is left out of the path.
                If reader("PasswordListID") = PasswordListID Then
                    parentListID = reader("ParentListID")
                End If

            End While

            ' Each outer pass scans all rows, prepends the name of the row whose ID equals
            ' parentListID, and moves parentListID up one level. The chain has at most rowCount
            ' links, so rowCount passes always reach the top. Trace for list 7 with rows
            ' (7,3,"Web"), (3,5,"Infra") and (5,0,"Root"): parentListID starts at 3, giving
            ' "Infra\"; then 5, giving "Root\Infra\"; then 0 matches nothing, so any later passes
            ' change nothing.
            For countBack = 0 To rowCount - 1
                For Each item As PasswordListPath In PasswordListPathList
                    If item.PasswordListID = parentListID Then
                        listPath = item.PasswordList & "\" & listPath
                        parentListID = item.ParentListID
                    End If
                Next
            Next
        End If

        ' A leading separator is added, and an empty path becomes the bare root "\".
        If listPath = "" Then
            listPath = "\"
        Else
            listPath = "\" & listPath
        End If

        ' Removes the separator left by the last prepend, so "\Root\Infra\" becomes "\Root\Infra";
        ' the length check keeps a lone "\" as it is.
        If listPath.Length > 1 And Right(listPath, 1) = "\" Then
            listPath = Left(listPath, Len(listPath) - 1)
        End If

        reader.Dispose()
        command.Dispose()
        PasswordstateConnection.Dispose()
        End Using
        End Using
        End Using

        QueryPasswordListPath = listPath

    End Function

    ''' <summary>
    ''' Inserts into the list's ACL each row of PasswordListPermissionsDataTable that has no exact
    ''' match, meaning the same Permissions, SecurityGroupID and UserID strings, among the entries
    ''' already stored. Existing entries are never changed or deleted, so a principal stored with a
    ''' different level gets a further entry beside the old one. The table passed in is disposed at
    ''' the end.
    ''' </summary>
    Public Shared Sub SynchronizeFolderAccessPermissions(ByVal PasswordListID As Integer, PasswordListPermissionsDataTable As DataTable)
        Dim sqlQuery As String = ""
        ' Snapshot of the list's current ACL, filled below and used only for the existence checks.
        Dim hightestAccessDT As New DataTable
        hightestAccessDT.Columns.Add("PasswordListID")
        hightestAccessDT.Columns.Add("Permissions")
        hightestAccessDT.Columns.Add("SecurityGroupID")
        hightestAccessDT.Columns.Add("UserID")

        Using sqlConnection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection.Open()

            Dim PasswordListPermissions As New SqlClient.SqlCommand
            sqlQuery = "SELECT PasswordListID, Permissions, SecurityGroupID, UserID, MobileAccess "
            sqlQuery += "FROM [PasswordListsACL] "
            sqlQuery += "WHERE (PasswordListID = @PasswordListID)"
            PasswordListPermissions = New SqlClient.SqlCommand(sqlQuery, sqlConnection)
            PasswordListPermissions.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim PasswordListPermissionReader As SqlClient.SqlDataReader

            PasswordListPermissionReader = PasswordListPermissions.ExecuteReader
            If PasswordListPermissionReader.HasRows Then
                While PasswordListPermissionReader.Read
                    ' ToString turns null IDs into empty strings, the same form the input values
                    ' take after ToString, so PermissionsExistForFolder compares like with like.
                    hightestAccessDT.Rows.Add(PasswordListPermissionReader("PasswordListID"), PasswordListPermissionReader("Permissions").ToString, PasswordListPermissionReader("SecurityGroupID").ToString, PasswordListPermissionReader("UserID").ToString)
                End While
            End If
            PasswordListPermissions.Dispose()
        End Using

        For Each drPermissions As System.Data.DataRow In PasswordListPermissionsDataTable.Rows
            Dim Permission As String = drPermissions("Permissions").ToString()
            Dim SecurityGroupID As String = drPermissions("SecurityGroupID").ToString()
            Dim UserID As String = drPermissions("UserID").ToString()

            Dim permissionsExist As String = PermissionsExistForFolder(hightestAccessDT, drPermissions("Permissions").ToString, drPermissions("SecurityGroupID").ToString, drPermissions("UserID").ToString)
            ' PermissionsExistForFolder returns its Boolean as the string "True" or "False", hence
            ' the string comparison.
            If permissionsExist = "False" Then

                ' Each insert opens, uses and closes its own connection.
                Dim PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlQuery = "INSERT INTO [PasswordListsACL] (Permissions, MobileAccess, SecurityGroupID, UserID, PasswordListID, GUID) "
                sqlQuery += "VALUES (?, ?, ?, ?, ?, ?)"
                Dim command As OleDbCommand = New OleDbCommand(sqlQuery, PasswordstateConnection)
                command.Parameters.AddWithValue("Permissions", drPermissions("Permissions").ToString)
                command.Parameters.AddWithValue("MobileAccess", "True")
                ' An empty ID is written as NULL rather than as an empty string.
                If drPermissions("SecurityGroupID").ToString = "" Then
                    command.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
                Else
                    command.Parameters.AddWithValue("SecurityGroupID", drPermissions("SecurityGroupID").ToString)
                End If
                If drPermissions("UserID").ToString = "" Then
                    command.Parameters.AddWithValue("UserID", DBNull.Value)
                Else
                    ' User IDs are written lower-cased, and the GUID hash below is built from the
                    ' same lower-cased form.
                    command.Parameters.AddWithValue("UserID", LCase(drPermissions("UserID").ToString))
                End If
                command.Parameters.AddWithValue("PasswordListID", PasswordListID)
                ' GUID gets an HMAC of the identity, the list ID, the permission, "False" and "1",
                ' keyed on the user when one is set and on the group otherwise. For user "ab",
                ' list 12 and permission "M" the hashed text is "ab12MFalse1".
                If drPermissions("UserID").ToString = "" Then
                    command.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(drPermissions("SecurityGroupID").ToString & PasswordListID & drPermissions("Permissions").ToString & "False" & "1"))
                Else
                    command.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(drPermissions("UserID").ToString) & PasswordListID & drPermissions("Permissions").ToString & "False" & "1"))
                End If
                PasswordstateConnection.Open()
                command.ExecuteNonQuery()
                PasswordstateConnection.Close()
                command.Dispose()
                PasswordstateConnection.Dispose()
            End If
        Next
        hightestAccessDT.Dispose()
        PasswordListPermissionsDataTable.Dispose()
    End Sub

    ''' <summary>
    ''' Scans every row for one whose UserID, SecurityGroupID and Permissions equal the three
    ''' arguments exactly, case included. The Boolean is returned through VB's implicit conversion
    ''' as the string "True" or "False"; an empty table gives "False".
    ''' </summary>
    Public Shared Function PermissionsExistForFolder(FolderPermissionsDataTable As DataTable, Permissions As String, SecurityGroupID As String, UserID As String) As String
        Dim permissionsExist As Boolean = False

        For Each item As DataRow In FolderPermissionsDataTable.Rows
            ' The permissionsExist test only stops a second assignment; the loop still visits
            ' every row.
            If permissionsExist = False And item("UserID").ToString = UserID And item("SecurityGroupID").ToString = SecurityGroupID And item("Permissions").ToString = Permissions Then
                permissionsExist = True
            End If
        Next

        FolderPermissionsDataTable = Nothing
        PermissionsExistForFolder = permissionsExist

    End Function

    ''' <summary>
    ''' Returns one row per principal, a UserID and SecurityGroupID pair, found on the ACLs of
    ''' non-folder lists anywhere below PasswordListID, holding the highest permission among them.
    ''' Example: user x has "V" on one nested list and "M" on another, so the result has one row for
    ''' x with "M". ParentListID keeps the value from the first row read for that principal. With no
    ''' nested entries the table has its four columns and no rows.
    ''' </summary>
    Public Shared Function ReturnHighestPermissionsNestedPasswordLists(ByVal PasswordListID As Integer) As DataTable
        Dim sqlQuery As String = ""
        Dim permissionExists As Boolean = False
        Dim allPermissionsDT As New DataTable
        allPermissionsDT.Columns.Add("ParentListID")
        allPermissionsDT.Columns.Add("Permissions")
        allPermissionsDT.Columns.Add("UserID")
        allPermissionsDT.Columns.Add("SecurityGroupID")

        Dim hightestAccessDT As New DataTable
        hightestAccessDT.Columns.Add("ParentListID")
        hightestAccessDT.Columns.Add("Permissions")
        hightestAccessDT.Columns.Add("UserID")
        hightestAccessDT.Columns.Add("SecurityGroupID")

        Dim PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        PasswordstateConnection.Open()

        ' The anchor selects the direct children of the given list that have ACL rows, and
        ' recursion adds their children in turn. Because the ACL join sits inside the recursion, a
        ' list with no ACL entries yields no rows and the lists beneath it are not reached. Folder
        ' = 0 is applied only in the final select, so folders are walked through but their own
        ' entries are left out. DISTINCT includes PasswordListID, so equal entries from different
        ' lists remain separate rows.
        sqlQuery = ";"
        sqlQuery &= "WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, Permissions, UserID, SecurityGroupID) AS ( "
        sqlQuery &= "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID FROM [TreeViewState] "
        sqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID "
        sqlQuery &= "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = TreeViewState.PasswordListID "
        sqlQuery &= "WHERE (TreeViewState.ParentListID = ?) "
        sqlQuery &= "UNION ALL "
        sqlQuery &= "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID FROM [TreeViewState] AS a "
        sqlQuery &= "INNER JOIN [cteTreeViewState] AS T ON a.ParentListID = T.PasswordListID "
        sqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID "
        sqlQuery &= "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = a.PasswordListID ) "
        sqlQuery &= "SELECT DISTINCT PasswordListID, ParentListID, PasswordList, Folder, Permissions, UserID, SecurityGroupID FROM [cteTreeViewState] "
        sqlQuery &= "WHERE (Folder = 0) ORDER BY UserID, SecurityGroupID OPTION (MAXRECURSION 0);"

        Dim command As OleDbCommand = New OleDbCommand(sqlQuery, PasswordstateConnection)
        command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
        Dim reader As OleDbDataReader = command.ExecuteReader()

        While reader.Read
            allPermissionsDT.Rows.Add(reader("ParentListID"), reader("Permissions"), reader("UserID"), reader("SecurityGroupID"))
            allPermissionsDT.AcceptChanges()
        End While
        reader.Dispose()
        command.Dispose()
        PasswordstateConnection.Dispose()

        ' For each collected row the result is searched by UserID and SecurityGroupID as strings,
        ' with null read as an empty string. A match has its level raised when
        ' AccessPermissionGreater ranks the new one higher; with no match the row is appended.
        For Each drPermissions As System.Data.DataRow In allPermissionsDT.Rows

            For Each drAccessUsers As System.Data.DataRow In hightestAccessDT.Rows
                If drAccessUsers("UserID").ToString = drPermissions("UserID").ToString And drAccessUsers("SecurityGroupID").ToString = drPermissions("SecurityGroupID").ToString Then
                    If AccessPermissionGreater(drPermissions("Permissions"), drAccessUsers("Permissions")) Then
                        drAccessUsers("Permissions") = drPermissions("Permissions")
                    End If
                    permissionExists = True
                End If
            Next
            If permissionExists = False Then
                hightestAccessDT.Rows.Add(drPermissions("ParentListID"), drPermissions("Permissions"), drPermissions("UserID"), drPermissions("SecurityGroupID"))
            End If
            hightestAccessDT.AcceptChanges()
            ' Reset so the next collected row starts with no match found.
            permissionExists = False
        Next

        allPermissionsDT = Nothing
        ReturnHighestPermissionsNestedPasswordLists = hightestAccessDT

    End Function

    ''' <summary>
    ''' Rewrites the ACL entry, or entries, of one principal on PasswordListID. An empty UserID,
    ''' which includes DBNull since its ToString is empty, selects entries by SecurityGroupID; any
    ''' other value selects by UserID. UserID must not be Nothing, because ToString is called on it.
    ''' </summary>
    Public Shared Sub UpdateFolderSyncPermissions(ByVal Permissions As String, ByVal UserID As Object, ByVal SecurityGroupID As Object, ByVal PasswordListID As Integer, ByVal MobileAccess As Boolean)
        Dim sqlQuery As String = ""

        Using PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        ' The ? markers bind in the order the parameters are added below: the six SET values
        ' first, then the two WHERE values.
        sqlQuery = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, UserID = ?, SecurityGroupID = ?, PasswordListID = ?, GUID = ? "
        If UserID.ToString = "" Then
            sqlQuery &= "WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"
        Else
            sqlQuery &= "WHERE (PasswordListID = ?) AND (UserID = ?)"
        End If
        Using command As OleDbCommand = New OleDbCommand(sqlQuery, PasswordstateConnection)
        command.Parameters.AddWithValue("Permissions", Permissions)
        command.Parameters.AddWithValue("MobileAccess", MobileAccess)
        ' DBNull is passed through unchanged; any other user ID is stored lower-cased, the same
        ' form the inserts use.
        command.Parameters.AddWithValue("UserID", If(IsDBNull(UserID), UserID, LCase(UserID)))
        command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
        command.Parameters.AddWithValue("PasswordListID", PasswordListID)
        If UserID.ToString <> "" Then
            ' HMAC of the lower-cased user, or of the group, then the list ID, the permission,
            ' "False" and MobileAccess, which concatenates as "True" or "False". For group "g1",
            ' list 12, permission "A" and mobile access on, the hashed text is "g112AFalseTrue".
            command.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(LCase(UserID) & PasswordListID & Permissions & "False" & MobileAccess))
        Else
            command.Parameters.AddWithValue("GUID", Passwordstate.Crypto.GenerateHMACHash(SecurityGroupID & PasswordListID & Permissions & "False" & MobileAccess))
        End If
        ' The WHERE values follow: the list ID again, then the group or the user; the user ID here
        ' is passed as given, not lower-cased.
        command.Parameters.AddWithValue("PasswordListID", PasswordListID)
        If UserID.ToString = "" Then
            command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
        Else
            command.Parameters.AddWithValue("UserID", UserID)
        End If

        PasswordstateConnection.Open()
        command.ExecuteNonQuery()
        PasswordstateConnection.Close()
        End Using
        End Using

    End Sub

    ''' <summary>
    ''' Deletes every ACL entry of PasswordListID whose principal, a UserID and SecurityGroupID pair
    ''' compared as strings, has no row in highestPermissionsDataTable. Permission levels are not
    ''' compared, so an entry whose principal is listed stays even when its level differs. An empty
    ''' table deletes every entry of the list.
    ''' </summary>
    Public Shared Sub RemoveErroneousFolderPermissions(ByVal PasswordListID As Integer, ByVal highestPermissionsDataTable As DataTable)

        Dim sqlQuery As String = ""
        Dim permissionExists As Boolean = False

        Dim PasswordstateConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        PasswordstateConnection.Open()

        sqlQuery = "SELECT PasswordListACLID, Permissions, UserID, SecurityGroupID "
        sqlQuery &= "FROM [PasswordListsACL] "
        sqlQuery &= "WHERE (PasswordListID = ?)"
        Dim command As OleDbCommand = New OleDbCommand(sqlQuery, PasswordstateConnection)
        command.Parameters.AddWithValue("@PasswordListID", PasswordListID)
        Dim reader As OleDbDataReader = command.ExecuteReader()

        While reader.Read

            ' The whole table is scanned for each ACL row, so the cost grows with ACL rows times
            ' table rows.
            For Each dr As System.Data.DataRow In highestPermissionsDataTable.Rows
                If dr("UserID").ToString = reader("UserID").ToString And dr("SecurityGroupID").ToString = reader("SecurityGroupID").ToString Then
                    permissionExists = True
                End If
            Next

            If permissionExists = False Then
                ' A second connection is used because the first one is still busy with the open
                ' reader; the delete targets exactly one row by PasswordListACLID.
                Dim PasswordstateConnection2 As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                sqlQuery = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"
                Dim command2 As OleDbCommand = New OleDbCommand(sqlQuery, PasswordstateConnection2)
                command2.Parameters.AddWithValue("PasswordListACLID", reader("PasswordListACLID"))
                PasswordstateConnection2.Open()
                command2.ExecuteNonQuery()
                PasswordstateConnection2.Close()
                command2.Dispose()
                PasswordstateConnection2.Dispose()
            End If
            ' Reset so the next ACL row is judged on its own.
            permissionExists = False
        End While

        reader.Dispose()
        command.Dispose()
        PasswordstateConnection.Dispose()

    End Sub

    ''' <summary>
    ''' Ranks levels by their position in G, V, M, A, lowest to highest, and returns True only when
    ''' PermissionA ranks strictly higher. Example: "M" against "V" compares 2 with 1 and gives
    ''' True, and equal values give False. A value not in the array, such as a lower-case or empty
    ''' one, ranks -1, so any listed level beats it.
    ''' </summary>
    Public Shared Function AccessPermissionGreater(ByVal PermissionA As String, ByVal PermissionB As String) As Boolean
        Dim permissionGreater As Boolean = False
        Dim PermissionALevel As Integer = 0
        Dim PermissionBLevel As Integer = 0
        Dim PermissionArray() As String = {"G", "V", "M", "A"}

        PermissionALevel = Array.IndexOf(PermissionArray, PermissionA)
        PermissionBLevel = Array.IndexOf(PermissionArray, PermissionB)

        If PermissionALevel > PermissionBLevel Then
            permissionGreater = True
        End If

        AccessPermissionGreater = permissionGreater
    End Function


#Region "Query document methods"
    ''' <summary>
    ''' Returns the document attached to a password, with its content still encrypted (the caller
    ''' decrypts it). When the ID matches nothing, the table keeps its columns and has no rows.
    ''' </summary>
    Public Shared Function QueryPasswordDocument(ByVal id As String) As DataTable
        Dim sqlQuery As String
        Dim ipAllowed As Boolean = True
        Dim allowedIPRanges As String = ""
        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("DocumentID").DataType = GetType(System.Int32)
        dt.Columns.Add("DocumentName")
        dt.Columns.Add("DocumentDescription")
        ' Typed as Object so the column keeps the encrypted content bytes as they are.
        dt.Columns.Add("DocumentContent").DataType = GetType(System.Object)
        dt.Columns.Add("PasswordListID")
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("PasswordID")
        dt.Columns.Add("Title")

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            ' The joins reach the list that holds the password, which supplies APIAllowedIPRanges
            ' for the check below.
            sqlQuery = "SELECT PasswordDocuments.*, Passwords.PasswordListID, Passwords.Title, Passwords.PasswordID, PasswordLists.PasswordList, PasswordLists.APIAllowedIPRanges "
            sqlQuery &= "FROM [PasswordDocuments] "
            sqlQuery &= "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordDocuments.PasswordID "
            sqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            sqlQuery &= "WHERE (DocumentID = @DocumentID) "

            Dim command As SqlCommand = New SqlCommand(sqlQuery, connection)
            command.Parameters.AddWithValue("@DocumentID", id)
            Dim datareader As SqlDataReader = command.ExecuteReader()

            If datareader.HasRows Then

                While datareader.Read
                    ' The ranges are stored encrypted and go through CheckNullByte before
                    ' AES_Decrypt; an empty result means no restriction, so any caller IP passes.
                    allowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(datareader("APIAllowedIPRanges")))

                    If allowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(allowedIPRanges) Then
                            ipAllowed = True
                        Else
                            ipAllowed = False
                        End If
                    Else
                        ipAllowed = True
                    End If

                    ' The row below is added only if this call returns to this method.
                    If ipAllowed = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    ' The content is added as read from the database, still encrypted.
                    dt.Rows.Add(
                        datareader("DocumentID"),
                        datareader("DocumentName"),
                        datareader("DocumentDescription").ToString(),
                        datareader("DocumentContent"),
                        datareader("PasswordListID"),
                        datareader("PasswordList").ToString(),
                        datareader("PasswordID"),
                        datareader("Title").ToString())

                End While

            End If
            datareader.Dispose()
        End Using

        QueryPasswordDocument = dt

    End Function


    ''' <summary>
    ''' Same flow as QueryPasswordDocument, for documents attached directly to a password list: one
    ''' lookup by DocumentID in PasswordListDocuments, the IP check against that list's allowed
    ''' ranges, and the content left encrypted. No match gives the six columns and no rows.
    ''' </summary>
    Public Shared Function QueryPasswordListDocument(ByVal id As String) As DataTable
        Dim sqlQuery As String
        Dim ipAllowed As Boolean = True
        Dim allowedIPRanges As String = ""
        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("DocumentID").DataType = GetType(System.Int32)
        dt.Columns.Add("DocumentName")
        dt.Columns.Add("DocumentDescription")
        dt.Columns.Add("DocumentContent").DataType = GetType(System.Object)
        dt.Columns.Add("PasswordListID")
        dt.Columns.Add("PasswordList")

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            sqlQuery = "SELECT PasswordListDocuments.*, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.APIAllowedIPRanges "
            sqlQuery &= "FROM [PasswordListDocuments] "
            sqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListDocuments.PasswordListID "
            sqlQuery &= "WHERE (DocumentID = @DocumentID) "

            Dim command As SqlCommand = New SqlCommand(sqlQuery, connection)
            command.Parameters.AddWithValue("@DocumentID", id)
            Dim datareader As SqlDataReader = command.ExecuteReader()

            If datareader.HasRows Then

                While datareader.Read
                    allowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(datareader("APIAllowedIPRanges")))

                    If allowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(allowedIPRanges) Then
                            ipAllowed = True
                        Else
                            ipAllowed = False
                        End If
                    Else
                        ipAllowed = True
                    End If

                    If ipAllowed = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    dt.Rows.Add(
                        datareader("DocumentID"),
                        datareader("DocumentName"),
                        datareader("DocumentDescription").ToString(),
                        datareader("DocumentContent"),
                        datareader("PasswordListID"),
                        datareader("PasswordList").ToString())

                End While
            End If
            datareader.Dispose()
        End Using

        QueryPasswordListDocument = dt

    End Function

    ''' <summary>
    ''' Same as QueryPasswordListDocument, except that the document must belong to a list marked as
    ''' a folder.
    ''' </summary>
    Public Shared Function QueryFolderDocument(ByVal id As String) As DataTable
        Dim sqlQuery As String
        Dim ipAllowed As Boolean = True
        Dim allowedIPRanges As String = ""
        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("DocumentID").DataType = GetType(System.Int32)
        dt.Columns.Add("DocumentName")
        dt.Columns.Add("DocumentDescription")
        dt.Columns.Add("DocumentContent").DataType = GetType(System.Object)
        dt.Columns.Add("PasswordListID")
        dt.Columns.Add("PasswordList")

        Using connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            connection.Open()

            sqlQuery = "SELECT PasswordListDocuments.*, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.APIAllowedIPRanges "
            sqlQuery &= "FROM [PasswordListDocuments] "
            sqlQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListDocuments.PasswordListID "
            ' Folder = 1 means that a document whose list is not a folder yields an empty table,
            ' just as an unknown DocumentID does.
            sqlQuery &= "WHERE (DocumentID = @DocumentID) AND (PasswordLists.Folder = 1) "

            Dim command As SqlCommand = New SqlCommand(sqlQuery, connection)
            command.Parameters.AddWithValue("@DocumentID", id)
            Dim datareader As SqlDataReader = command.ExecuteReader()

            If datareader.HasRows Then

                While datareader.Read
                    allowedIPRanges = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(datareader("APIAllowedIPRanges")))

                    If allowedIPRanges <> "" Then
                        If AuthorizeIPAddressAttribute.IsIpAddressValidForPasswordList(allowedIPRanges) Then
                            ipAllowed = True
                        Else
                            ipAllowed = False
                        End If
                    Else
                        ipAllowed = True
                    End If

                    If ipAllowed = False Then
                        Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
                    End If

                    dt.Rows.Add(
                        datareader("DocumentID"),
                        datareader("DocumentName"),
                        datareader("DocumentDescription").ToString(),
                        datareader("DocumentContent"),
                        datareader("PasswordListID"),
                        datareader("PasswordList").ToString())

                End While
            End If
            datareader.Dispose()
        End Using

        QueryFolderDocument = dt

    End Function
#End Region


End Class
