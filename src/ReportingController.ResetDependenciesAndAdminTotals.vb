' Runs three independent administrative reports against the configured password database through
' OLE DB, and each call opens its own connection. The optional SiteID is added as one positional
' "?" parameter. The reset report copies one row per password and reset task into a typed
' DataTable. The two admin-total reports take two passes. The first pass reads admin ('A') ACL
' entries and collapses them into one row per list or folder with summed member counts. The second
' pass appends items that have no 'A' entry with a total of "0", and the result is then handed to
' Common.SortDataTable by TreePath.
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class ReportingController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' Returns one row per reset-enabled password and reset task. Passwords are taken only from
    ''' non-folder, non-private lists whose own reset flag is on, and deleted passwords are left
    ''' out. An empty SiteID means all sites.
    ''' </summary>
    Public Shared Function QueryPasswordResetRecordsWithDependencies(ByVal SiteID As String) As System.Data.DataTable
        Dim strSQLQuery As String = ""
        Dim strDomainOrHost As String = ""
        Dim strPasswordListTree As String = ""
        Dim strSiteLocation As String = ""

        ' The column order here must match the value order in the Rows.Add call below, because
        ' rows are added positionally. Typed columns reject values that cannot convert, but they
        ' accept DBNull.
        Dim dtReturn As New DataTable
        dtReturn.Columns.Add("PasswordListID")
        dtReturn.Columns.Add("TreePath")
        dtReturn.Columns.Add("PasswordList")
        dtReturn.Columns.Add("PasswordID").DataType = GetType(System.Int32)
        dtReturn.Columns.Add("Title")
        dtReturn.Columns.Add("UserName")
        dtReturn.Columns.Add("Description")
        dtReturn.Columns.Add("AccountType")
        dtReturn.Columns.Add("DomainOrHost")
        dtReturn.Columns.Add("ResetEnabled").DataType = GetType(System.Boolean)
        dtReturn.Columns.Add("ResetStatus").DataType = GetType(System.Boolean)
        dtReturn.Columns.Add("LastUpdated").DataType = GetType(System.DateTime)
        dtReturn.Columns.Add("ExpiryDate").DataType = GetType(System.DateTime)
        dtReturn.Columns.Add("DependencyHost")
        dtReturn.Columns.Add("DependencyType")
        dtReturn.Columns.Add("DependencyName")
        dtReturn.Columns.Add("DependencyResetDate").DataType = GetType(System.DateTime)
        dtReturn.Columns.Add("DependencyResetStatus").DataType = GetType(System.Boolean)
        dtReturn.Columns.Add("SiteLocation")

        ' The provider prefix lets OLE DB reach SQL Server through the Native Client driver while
        ' the rest of the connection string comes from configuration.
        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            strSQLQuery = "SELECT DISTINCT Passwords.PasswordListID, PasswordLists.TreePath, PasswordLists.PasswordList, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.ScriptID, AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.HeartbeatPoll, Passwords.PasswordResetEnabled, "
            strSQLQuery &= "Passwords.HeartbeatStatus, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, "
            ' CombinedTreePath joins TreePath and the list name, then collapses the doubled
            ' backslash produced when TreePath is the root. For example, "\" + "\" + "Web" gives
            ' "\\Web", which becomes "\Web". The alias is used only for ordering.
            strSQLQuery &= "h.HostName AS DependencyHost, ResetTasks.DependencyType, ResetTasks.DependencyName, ResetTasks.LastResetDate AS DependencyResetDate, ResetTasks.ResetStatus AS DependencyResetStatus, PasswordLists.SiteID, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath "
            strSQLQuery &= "FROM [Passwords] "
            strSQLQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQLQuery &= "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "
            strSQLQuery &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            strSQLQuery &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            strSQLQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' Because this is a LEFT OUTER JOIN, a password with three reset tasks yields three
            ' rows, and a password with none yields one row whose dependency columns are NULL.
            strSQLQuery &= "LEFT OUTER JOIN [ResetTasks] ON ResetTasks.PasswordID = Passwords.PasswordID "
            strSQLQuery &= "LEFT OUTER JOIN [Hosts] h ON h.HostID = ResetTasks.HostID "
            strSQLQuery &= "WHERE (Passwords.Deleted = 0) AND (PasswordLists.Folder = 0) AND (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.PasswordResetEnabled = 1) "


            ' OLE DB binds "?" placeholders by position, not by name. This clause and the
            ' AddWithValue call below must therefore be added under the same condition, or the
            ' parameter count will not match the SQL.
            If Not SiteID = "" Then strSQLQuery &= "AND (PasswordLists.SiteID = ?) "

            ' The GROUP BY lists every non-computed selected column. Together with DISTINCT, this
            ' collapses rows that are exact duplicates across all of them.
            strSQLQuery &= "GROUP BY Passwords.PasswordListID, PasswordLists.TreePath, PasswordLists.PasswordList, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.ScriptID, AccountTypes.AccountType, AccountTypes.ImageFileName, Passwords.HeartbeatPoll, Passwords.PasswordResetEnabled, "
            strSQLQuery &= "Passwords.HeartbeatStatus, SiteLocations.SiteLocation, ADDomains.ADDomainNetBIOS, Hosts.HostName, ADDomains.ADDomainID, Hosts.HostID, Passwords.ResetStatus, Passwords.LastResetDate, Passwords.LastUpdated, Passwords.ExpiryDate, "
            strSQLQuery &= "h.HostName, ResetTasks.DependencyType, ResetTasks.DependencyName, ResetTasks.LastResetDate, ResetTasks.ResetStatus, PasswordLists.SiteID "
            strSQLQuery &= "ORDER BY CombinedTreePath ASC, Passwords.UserName"

            Dim Command1 As OleDbCommand = New OleDbCommand(strSQLQuery, conn)

            If Not SiteID = "" Then Command1.Parameters.AddWithValue("SiteID", SiteID)

            ' A timeout of zero lets the command wait indefinitely. The multi-join query can then
            ' run on large databases without timing out.
            Command1.CommandTimeout = 0
            Dim Data1 As OleDbDataReader = Command1.ExecuteReader()
            If Data1.HasRows Then
                While Data1.Read
                    ' The display value prefers the AD domain NetBIOS name and falls back to the
                    ' host name. If both are NULL or empty, ToString yields "" and the column
                    ' stays blank.
                    If Not Data1("ADDomainNetBIOS").ToString() = "" Then
                        strDomainOrHost = Data1("ADDomainNetBIOS").ToString()
                    ElseIf Not Data1("HostName").ToString() = "" Then
                        strDomainOrHost = Data1("HostName").ToString()
                    Else
                        strDomainOrHost = ""
                    End If

                    ' Site ID 0 is reported as "Internal". Any other site uses the joined
                    ' SiteLocation name, which is blank when no site row matched.
                    If Data1("SiteID").ToString() = "0" Then
                        strSiteLocation = "Internal"
                    Else
                        strSiteLocation = Data1("SiteLocation").ToString()
                    End If

                    ' This mirrors the SQL path join without a doubled separator. For example, "\"
                    ' with list "Web" gives "\Web", while "\Ops" with list "Web" gives "\Ops\Web".
                    If Data1("TreePath").ToString() = "\" Then
                        strPasswordListTree = Data1("TreePath").ToString() & Data1("PasswordList").ToString()
                    Else
                        strPasswordListTree = Data1("TreePath").ToString() & "\" & Data1("PasswordList").ToString()
                    End If

                    ' Text columns are converted with ToString, so NULLs become "". Date and
                    ' boolean columns receive the raw reader values, so a missing reset task
                    ' leaves DBNull in the dependency date and status.
                    dtReturn.Rows.Add(Data1("PasswordListID").ToString(), strPasswordListTree, Data1("PasswordList"), Data1("PasswordID"), Data1("Title").ToString(), Data1("UserName").ToString(), Data1("Description").ToString(), Data1("AccountType"), strDomainOrHost, Data1("PasswordResetEnabled"), Data1("ResetStatus"), Data1("LastUpdated"), Data1("ExpiryDate"), Data1("DependencyHost").ToString(), Data1("DependencyType").ToString(), Data1("DependencyName").ToString(), Data1("DependencyResetDate"), Data1("DependencyResetStatus"), strSiteLocation)
                End While
            End If
            ' The reader is disposed before the command and before the Using block closes the
            ' connection.
            Data1.Dispose()
            Command1.Dispose()
        End Using

        Return dtReturn
    End Function


    ''' <summary>
    ''' Returns one row per non-folder password list with its summed administrator count and
    ''' password count. Lists with no admin ACL entry are included with TotalAdministrators "0". An
    ''' empty SiteID means all sites.
    ''' </summary>
    Public Shared Function TotalAdminsPerPasswordList(ByVal SiteID As String) As DataTable
        Dim strSQLQuery As String = ""
        Dim strSiteLocation As String = ""
        Dim dtPasswordLists As New DataTable
        dtPasswordLists.Columns.Add("PasswordListID")
        dtPasswordLists.Columns.Add("TreePath")
        dtPasswordLists.Columns.Add("PasswordList")
        dtPasswordLists.Columns.Add("Description")
        dtPasswordLists.Columns.Add("FolderPropagatingPermissions").DataType = GetType(System.Boolean)
        dtPasswordLists.Columns.Add("TotalAdministrators")
        dtPasswordLists.Columns.Add("TotalPasswords")
        dtPasswordLists.Columns.Add("SiteLocation")

        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            ' Each row is one 'A' ACL entry. TotalAdministrators counts the membership rows of
            ' that entry's security group, so a list with several admin entries appears on several
            ' adjacent rows.
            strSQLQuery &= "SELECT (SELECT COUNT(SecurityGroupID) FROM [SecurityGroupsMembership] SGM WHERE PasswordListsACL.SecurityGroupID = SGM.SecurityGroupID) AS TotalAdministrators, "
            strSQLQuery &= "PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, PasswordLists.Folder, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, "
            ' TotalPasswords counts every Passwords row for the list, with no filter on the
            ' Deleted flag.
            strSQLQuery &= "(SELECT COUNT(PasswordID) FROM [Passwords] Pass WHERE (Pass.PasswordListID = PasswordLists.PasswordListID)) As TotalPasswords, PasswordLists.SiteID, PasswordLists.PropagatePermissions, SiteLocations.SiteLocation  "
            strSQLQuery &= "FROM [PasswordListsACL] "
            strSQLQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
            strSQLQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            strSQLQuery &= "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordLists.Folder = 0) "

            ' This is a positional OLE DB parameter; see the matching AddWithValue call, which
            ' must be added under the same condition.
            If Not SiteID = "" Then strSQLQuery &= "AND (PasswordLists.SiteID = ?) "

            ' Ordering by path and then by ID keeps all ACL rows for the same list adjacent, which
            ' the de-duplication loop below depends on.
            strSQLQuery &= "ORDER BY CombinedTreePath ASC, PasswordListID"


            Dim Command1 As OleDbCommand = New OleDbCommand(strSQLQuery, conn)
            If Not SiteID = "" Then Command1.Parameters.AddWithValue("SiteID", SiteID)
            Dim Data1 As OleDbDataReader = Command1.ExecuteReader()
            Dim intTotalAdmins As Integer = 0
            If Data1.HasRows Then
                While Data1.Read
                    If Data1("SiteID").ToString() = "0" Then
                        strSiteLocation = "Internal"
                    Else
                        strSiteLocation = Data1("SiteLocation").ToString()
                    End If

                    ' An entry whose group count is zero is counted as one administrator, so every
                    ' 'A' entry adds at least 1 to the list's total.
                    If Data1("TotalAdministrators").ToString() = "0" Then
                        intTotalAdmins = 1
                    Else
                        intTotalAdmins = Data1("TotalAdministrators")
                    End If

                    ' The TreePath column receives CombinedTreePath, so the later sort and the
                    ' output see the full path that includes the list name.
                    dtPasswordLists.Rows.Add(Data1("PasswordListID").ToString(), Data1("CombinedTreePath").ToString(), Data1("PasswordList").ToString(), Data1("Description"), Data1("PropagatePermissions"), intTotalAdmins, Data1("TotalPasswords").ToString(), strSiteLocation)
                End While
            End If
            Data1.Dispose()
            Command1.Dispose()
        End Using


        ' This table receives one row per list ID, and its TotalAdministrators value starts at "0"
        ' before being filled by summing.
        Dim dtPasswordListsGroupIDs As New DataTable
        dtPasswordListsGroupIDs.Columns.Add("PasswordListID")
        dtPasswordListsGroupIDs.Columns.Add("TreePath")
        dtPasswordListsGroupIDs.Columns.Add("PasswordList")
        dtPasswordListsGroupIDs.Columns.Add("Description")
        dtPasswordListsGroupIDs.Columns.Add("FolderPropagatingPermissions").DataType = GetType(System.Boolean)
        dtPasswordListsGroupIDs.Columns.Add("TotalAdministrators")
        dtPasswordListsGroupIDs.Columns.Add("TotalPasswords")
        dtPasswordListsGroupIDs.Columns.Add("SiteLocation")

        Dim intPreviousPasswordListID As Integer = 0

        ' Because rows for a list are consecutive, only the first row of each run is copied. For
        ' example, ACL rows for lists 5, 5 and 8 produce group rows for 5 and 8.
        For Each dr As Object In dtPasswordLists.Rows
            If Not dr("PasswordListID").ToString() = intPreviousPasswordListID Then
                dtPasswordListsGroupIDs.Rows.Add(dr("PasswordListID").ToString(), dr("TreePath").ToString(), dr("PasswordList").ToString(), dr("Description"), dr("FolderPropagatingPermissions"), "0", dr("TotalPasswords").ToString(), dr("SiteLocation"))
            End If
            ' The previous ID is updated on every row, so the next row's comparison is always
            ' against the row directly before it.
            intPreviousPasswordListID = dr("PasswordListID").ToString()
        Next

        ' For each ACL row, its count is added to the matching group row. For example, list 5 with
        ' entry counts 3 and 1 ends with 0 + 3 + 1 = 4. The nested scan costs rows times groups.
        For Each drMain As Object In dtPasswordLists.Rows
            For Each drGroup As Data.DataRow In dtPasswordListsGroupIDs.Rows
                If drMain("PasswordListID") = drGroup("PasswordListID") Then
                    Dim intTemp As Integer = 0
                    intTemp = CInt(drGroup("TotalAdministrators")) + CInt(drMain("TotalAdministrators"))
                    drGroup("TotalAdministrators") = intTemp
                End If
            Next
        Next


        ' Second query to get permissions assigned to folders that are not enabled in PasswordListsACL table
        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            ' This second pass finds lists that had no 'A' entry in the first query.
            ' TotalPermissions counts each list's 'A' ACL rows, and the code below keeps only
            ' lists where that count is zero.
            strSQLQuery = "SELECT (SELECT COUNT(PasswordListID) FROM [PasswordListsACL] PSSWD WHERE (PSSWD.PasswordListID = PasswordLists.PasswordListID) AND (PSSWD.Permissions = 'A')) As TotalPermissions, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, "
            strSQLQuery &= "PasswordLists.Folder, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, "
            strSQLQuery &= "(SELECT COUNT(PasswordID) FROM [Passwords] Pass WHERE (Pass.PasswordListID = PasswordLists.PasswordListID)) As TotalPasswords, PasswordLists.SiteID, PasswordLists.PropagatePermissions, SiteLocations.SiteLocation "
            strSQLQuery &= "FROM [PasswordLists] "
            strSQLQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' This filter also excludes private lists, whereas the first query does not filter on
            ' PrivatePasswordList.
            strSQLQuery &= "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) "

            If Not SiteID = "" Then strSQLQuery &= "AND (PasswordLists.SiteID = ?) "

            strSQLQuery &= "ORDER BY CombinedTreePath ASC, PasswordListID"

            Dim Command2 As OleDbCommand = New OleDbCommand(strSQLQuery, conn)
            ' A timeout of zero lets this command wait indefinitely; the first command in this
            ' method keeps the default timeout.
            Command2.CommandTimeout = 0
            If Not SiteID = "" Then Command2.Parameters.AddWithValue("SiteID", SiteID)
            Dim Data2 As OleDbDataReader = Command2.ExecuteReader()


            If Data2.HasRows Then
                While Data2.Read
                    If Data2("SiteID").ToString() = "0" Then
                        strSiteLocation = "Internal"
                    Else
                        strSiteLocation = Data2("SiteLocation").ToString()
                    End If

                    ' Lists with zero admin entries are appended after the grouped rows, so they
                    ' are unsorted until the final sort. They are written with the same column
                    ' order and a total of "0".
                    If Data2("TotalPermissions").ToString() = "0" Then
                        dtPasswordListsGroupIDs.Rows.Add(Data2("PasswordListID").ToString(), Data2("CombinedTreePath").ToString(), Data2("PasswordList").ToString(), Data2("Description"), Data2("PropagatePermissions"), "0", Data2("TotalPasswords").ToString(), strSiteLocation)
                    End If
                End While
            End If
            Data2.Dispose()
            Command2.Dispose()
        End Using

        Dim dtSortedTable As New DataTable

        ' The appended rows are out of order at this point, so the result is taken from
        ' Common.SortDataTable, called on the grouped table with TreePath and "ASC".
        Return Common.SortDataTable(dtPasswordListsGroupIDs, "TreePath", "ASC")
    End Function


    ''' <summary>
    ''' Builds the same report as TotalAdminsPerPasswordList for folder rows (Folder = 1), adding
    ''' the ManualFolderPermissions flag. An empty SiteID means all sites.
    ''' </summary>
    Public Shared Function TotalAdminsPerFolder(ByVal SiteID As String) As DataTable
        Dim strSQLQuery As String = ""
        Dim strSiteLocation As String = ""
        Dim dtPasswordLists As New DataTable
        dtPasswordLists.Columns.Add("FolderID")
        dtPasswordLists.Columns.Add("TreePath")
        dtPasswordLists.Columns.Add("FolderName")
        dtPasswordLists.Columns.Add("Description")
        dtPasswordLists.Columns.Add("ManualFolderPermissions").DataType = GetType(System.Boolean)
        dtPasswordLists.Columns.Add("PropagatingPermissions").DataType = GetType(System.Boolean)
        dtPasswordLists.Columns.Add("TotalAdministrators")
        dtPasswordLists.Columns.Add("SiteLocation")

        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            ' Each row is one 'A' ACL entry on a folder, and TotalAdministrators counts the
            ' membership rows of that entry's security group.
            strSQLQuery &= "SELECT (SELECT COUNT(SecurityGroupID) FROM [SecurityGroupsMembership] SGM WHERE PasswordListsACL.SecurityGroupID = SGM.SecurityGroupID) AS TotalAdministrators, "
            strSQLQuery &= "PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, PasswordLists.Folder, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, "
            strSQLQuery &= "PasswordLists.SiteID, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions, SiteLocations.SiteLocation  "
            strSQLQuery &= "FROM [PasswordListsACL] "
            strSQLQuery &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
            strSQLQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            strSQLQuery &= "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordLists.Folder = 1) "

            ' This is a positional OLE DB parameter, and its AddWithValue call below must be added
            ' under the same condition.
            If Not SiteID = "" Then strSQLQuery &= "AND (PasswordLists.SiteID = ?) "

            ' Path-then-ID ordering keeps each folder's ACL rows adjacent, which the
            ' de-duplication loop relies on.
            strSQLQuery &= "ORDER BY CombinedTreePath ASC, PasswordListID"


            Dim Command1 As OleDbCommand = New OleDbCommand(strSQLQuery, conn)
            Command1.CommandTimeout = 0
            If Not SiteID = "" Then Command1.Parameters.AddWithValue("SiteID", SiteID)
            Dim Data1 As OleDbDataReader = Command1.ExecuteReader()
            Dim intTotalAdmins As Integer = 0
            If Data1.HasRows Then
                While Data1.Read
                    If Data1("SiteID").ToString() = "0" Then
                        strSiteLocation = "Internal"
                    Else
                        strSiteLocation = Data1("SiteLocation").ToString()
                    End If

                    ' A zero group count is recorded as one administrator, so each 'A' entry
                    ' contributes at least 1.
                    If Data1("TotalAdministrators").ToString() = "0" Then
                        intTotalAdmins = 1
                    Else
                        intTotalAdmins = Data1("TotalAdministrators")
                    End If

                    ' FolderID holds the folder's PasswordListID, TreePath holds CombinedTreePath,
                    ' and FolderName holds the PasswordList name.
                    dtPasswordLists.Rows.Add(Data1("PasswordListID").ToString(), Data1("CombinedTreePath").ToString(), Data1("PasswordList").ToString(), Data1("Description"), Data1("ManualFolderPermissions"), Data1("PropagatePermissions"), intTotalAdmins, strSiteLocation)
                End While
            End If
            Data1.Dispose()
            Command1.Dispose()
        End Using


        ' One row per folder ID, with TotalAdministrators starting at "0" before summing.
        Dim dtPasswordListsGroupIDs As New DataTable
        dtPasswordListsGroupIDs.Columns.Add("FolderID")
        dtPasswordListsGroupIDs.Columns.Add("TreePath")
        dtPasswordListsGroupIDs.Columns.Add("FolderName")
        dtPasswordListsGroupIDs.Columns.Add("Description")
        dtPasswordListsGroupIDs.Columns.Add("ManualFolderPermissions").DataType = GetType(System.Boolean)
        dtPasswordListsGroupIDs.Columns.Add("PropagatingPermissions").DataType = GetType(System.Boolean)
        dtPasswordListsGroupIDs.Columns.Add("TotalAdministrators")
        dtPasswordListsGroupIDs.Columns.Add("SiteLocation")

        Dim intPreviousPasswordListID As Integer = 0

        ' Only the first of each run of consecutive rows with the same folder ID is copied. This
        ' relies on the ORDER BY in the query above.
        For Each dr As Object In dtPasswordLists.Rows
            If Not dr("FolderID").ToString() = intPreviousPasswordListID Then
                dtPasswordListsGroupIDs.Rows.Add(dr("FolderID").ToString(), dr("TreePath").ToString(), dr("FolderName").ToString(), dr("Description"), dr("ManualFolderPermissions"), dr("PropagatingPermissions"), "0", dr("SiteLocation"))
            End If
            intPreviousPasswordListID = dr("FolderID").ToString()
        Next

        ' Each ACL row's count is added into its folder's group row. For example, entry counts 2
        ' and 2 give a total of 4.
        For Each drMain As Object In dtPasswordLists.Rows
            For Each drGroup As Data.DataRow In dtPasswordListsGroupIDs.Rows
                If drMain("FolderID") = drGroup("FolderID") Then
                    Dim intTemp As Integer = 0
                    intTemp = CInt(drGroup("TotalAdministrators")) + CInt(drMain("TotalAdministrators"))
                    drGroup("TotalAdministrators") = intTemp
                End If
            Next
        Next


        ' Second query to get permissions assigned to folderes that are not enabled in PasswordListsACL table
        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()
            ' TotalPermissions counts each folder's 'A' ACL rows, so the code below appends only
            ' folders that the first query could not return.
            strSQLQuery = "SELECT (SELECT COUNT(PasswordListID) FROM [PasswordListsACL] PSSWD WHERE (PSSWD.PasswordListID = PasswordLists.PasswordListID) AND (PSSWD.Permissions = 'A')) As TotalPermissions, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, "
            strSQLQuery &= "PasswordLists.Folder, REPLACE(PasswordLists.TreePath + '\' + PasswordLists.PasswordList, '\\', '\') AS CombinedTreePath, "
            strSQLQuery &= "PasswordLists.SiteID, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions, SiteLocations.SiteLocation "
            strSQLQuery &= "FROM [PasswordLists] "
            strSQLQuery &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            ' This filter excludes private rows, whereas the first folder query does not filter on
            ' PrivatePasswordList.
            strSQLQuery &= "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 1) "

            If Not SiteID = "" Then strSQLQuery &= "AND (PasswordLists.SiteID = ?) "

            strSQLQuery &= "ORDER BY CombinedTreePath ASC, PasswordListID"


            Dim Command2 As OleDbCommand = New OleDbCommand(strSQLQuery, conn)
            Command2.CommandTimeout = 0
            If Not SiteID = "" Then Command2.Parameters.AddWithValue("SiteID", SiteID)
            Dim Data2 As OleDbDataReader = Command2.ExecuteReader()
            If Data2.HasRows Then
                While Data2.Read
                    If Data2("SiteID").ToString() = "0" Then
                        strSiteLocation = "Internal"
                    Else
                        strSiteLocation = Data2("SiteLocation").ToString()
                    End If

                    ' Folders without admin entries are appended with a total of "0", in the same
                    ' column order as the grouped rows.
                    If Data2("TotalPermissions").ToString() = "0" Then
                        dtPasswordListsGroupIDs.Rows.Add(Data2("PasswordListID").ToString(), Data2("CombinedTreePath").ToString(), Data2("PasswordList").ToString(), Data2("Description"), Data2("ManualFolderPermissions"), Data2("PropagatePermissions"), "0", strSiteLocation)
                    End If
                End While
            End If
            Data2.Dispose()
            Command2.Dispose()
        End Using

        Dim dtSortedTable As New DataTable

        ' The appended folders come after the grouped rows, so the result is taken from
        ' Common.SortDataTable, called with TreePath and "ASC".
        Return Common.SortDataTable(dtPasswordListsGroupIDs, "TreePath", "ASC")
    End Function

End Class
