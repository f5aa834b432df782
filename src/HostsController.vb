' Provides a Web API controller for host records. Post creates a host, Delete removes one by name,
' and GetHosts searches them. Post and Delete share a gate of checks: anonymous-API, maintenance,
' query-string key, passive-node, IP-range and Hosts API key. GetHosts runs the same gate except
' the query-string and passive-node checks. Post defaults the request, rejects duplicates through
' QueryHostExists, inserts through AddHost and reads the new row back with QueryHostByID. AddHost
' links the host under matching folders from QueryFoldersForHostInclusion and audits the insert.
' Delete resolves the name with QueryHostByName and hands the ID to DeleteHost. Each helper opens
' its own connection from the same named connection string: SqlClient for reads and OLE DB for
' writes.
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Web.Http.Routing
Imports System.Web.Http.Filters
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Data.SqlTypes
Imports System.Web.Security


''' <summary>
''' Post, Delete and GetHosts read the HTTP request. The Shared helpers work only from their
''' arguments, configuration and system settings, and never touch Request.
''' </summary>
Public Class HostsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Creates a host from the request body and answers 201 Created. The response carries the row
    ''' as stored, read back through QueryHostByID, so it shows database-side results such as the
    ''' space-stripped name and the defaulted port.
    ''' </summary>
    Public Function Post(ByVal MyHost As HostPost, Optional APIKey As String = "") As HttpResponseMessage

        Dim ReturnedHostID As Integer = 0
        Dim SQLInstanceName As String = ""
        ' SiteID "0" is the fallback site. AddHost stores no NextAgentSchedule for it, and the
        ' query methods report it as "Internal".
        Dim SiteID As String = "0"

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        ' This refuses only a key bound to the APIKey argument, which Web API binds from the query
        ' string for a simple string parameter. A key sent in the header or the body is unaffected
        ' by this setting.
        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If


        ' On a passive node, nothing is validated or written. The Else branch reports 403 and
        ' returns Nothing.
        If Common.PassiveNode = False Then

            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
            End If

            ' The key is chosen in order of precedence: the query argument first, then the APIKey
            ' header, then the APIKey field of the posted body. A header that is present wins over
            ' the body even when the header is empty.
            Dim TempAPIKey As String = ""
                If APIKey <> "" Then
                    TempAPIKey = APIKey
                Else
                    If Request.Headers.Contains("APIKey") Then
                        TempAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
                    Else
                        TempAPIKey = MyHost.APIKey
                    End If
                End If

            ' An empty key is refused before any comparison. Omitting the key therefore never
            ' counts as a match, whatever HostsAPIKey holds.
            If TempAPIKey = "" Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the Hosts API Key on the Systems Setting screen has been specified, and is correct."), True)
            End If

            ' HostsAPIKey is compared with the supplied key as whole strings. A key that differs
            ' only by surrounding spaces is refused.
            If SystemSettings.HostsAPIKey.ToString <> TempAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the Hosts API Key on the Systems Setting screen has been specified, and is correct."), True)
            End If

            ' Only Nothing counts as missing in these four checks. An empty HostName or HostType
            ' passes, and an empty RemoteConnectionPortNumber is filled in below by
            ' DefaultedPortNumber.
            If IsNothing(MyHost.HostName) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The HostName field is mandatory and must have a value specified."), True)
            End If

            If IsNothing(MyHost.HostType) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The HostType field is mandatory and must have a value specified."), True)
            End If

            If IsNothing(MyHost.OperatingSystem) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The OperatingSystem is mandatory and must have a value specified."), True)
            End If

            If IsNothing(MyHost.RemoteConnectionPortNumber) Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The RemoteConnectionPortNumber is mandatory and must have a value specified."), True)
            End If


            ' SiteID and SQLInstanceName are settled here so that QueryHostExists compares against
            ' the values AddHost will store. AddHost writes an empty instance name as NULL, and
            ' QueryHostExists reads NULL back as "" through ISNULL.
            If IsNothing(MyHost.SiteID) Then
                SiteID = "0"
            Else
                SiteID = MyHost.SiteID
            End If

            If IsNothing(MyHost.SQLInstanceName) Then
                SQLInstanceName = ""
            Else
                SQLInstanceName = MyHost.SQLInstanceName
            End If


            MyHost.RemoteConnectionPortNumber = DefaultedPortNumber(MyHost.HostType, MyHost.RemoteConnectionPortNumber)

            ' The duplicate check runs after port defaulting. An empty-port request is therefore
            ' compared against, for example, port 3389 for a Windows host rather than against an
            ' empty port.
            If QueryHostExists(MyHost.HostName, MyHost.RemoteConnectionPortNumber, SiteID, SQLInstanceName) = True Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, String.Format("The Host Name '" & MyHost.HostName & "' already exists in the database - possibly set as Unmanaged."), True)
            End If

            Dim MyReason As String = ""
            ' The optional Reason header is used only in the audit message that AddHost writes.
            If Request.Headers.Contains("Reason") Then MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()


            ' AddHost returns the new identity value, which QueryHostByID then uses to fetch the
            ' stored row.
            ReturnedHostID = AddHost(MyHost.HostName, MyHost.HostType, MyHost.OperatingSystem, MyHost.DatabaseServerType, SQLInstanceName, MyHost.DatabasePortNumber, MyHost.RemoteConnectionType, MyHost.RemoteConnectionPortNumber, MyHost.RemoteConnectionParameters, MyHost.Tag, SiteID, _
                                     MyHost.InternalIP, MyHost.ExternalIP, MyHost.MACAddress, MyHost.VirtualMachine, MyHost.VirtualMachineType, MyHost.Notes, MyHost.Title, MyReason, CInt(MyHost.SessionRecording))

            'Get the newly created Host record and return back to the caller...
            Dim MyHostList As New List(Of Host)
            ' HostID is the identity key, so at most one row comes back. When the row is absent,
            ' QueryHostByID itself reports 404 before MyHostList(0) is reached.
            MyHostList = QueryHostByID(ReturnedHostID)

            'Return a single record back to the caller
            Dim response = Request.CreateResponse(Of Host)(HttpStatusCode.Created, MyHostList(0))

            Return response
        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Returns True when a non-folder host in the same site, with the same SQL instance and port,
    ''' either has this exact name or has a dotted name whose first label equals it. Example: stored
    ''' "web01.corp.local" plus "." gives CHARINDEX 6, so SUBSTRING takes 5 characters, "web01", and
    ''' posting "web01" counts as a duplicate. The reverse case does not match: posting
    ''' "web01.corp.local" against a stored "web01". Appending "." lets names without a dot map to
    ''' themselves.
    ''' </summary>
    Public Shared Function QueryHostExists(ByVal HostName As String, ByVal RemoteConnectionPortNumber As String, ByVal SiteID As String, ByVal SQLInstanceName As String) As Boolean
        Dim SQL As String = ""
        Dim ReturnValue As Boolean = False

        Using conn As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            Dim myCommand As New SqlCommand

            SQL = "SELECT HostName "
            SQL += "FROM [Hosts] "
            SQL += "WHERE (Folder = 0) AND (SiteID = @SiteID) AND (ISNULL(SQLInstanceName, '') = @SQLInstanceName) AND ((HostName = @HostName) OR ((SUBSTRING(HostName,1,(CHARINDEX('.', HostName + '.')-1)) = @HostName))) AND (RemoteConnectionPortNumber = @RemoteConnectionPortNumber)"

            Dim myCommand2 As SqlCommand = New SqlCommand(SQL, conn)
            myCommand2.Parameters.AddWithValue("@SiteID", SiteID)
            myCommand2.Parameters.AddWithValue("@SQLInstanceName", SQLInstanceName)
            myCommand2.Parameters.AddWithValue("@HostName", HostName)
            myCommand2.Parameters.AddWithValue("@RemoteConnectionPortNumber", RemoteConnectionPortNumber)
            Dim dr As SqlDataReader = myCommand2.ExecuteReader()

            If dr.HasRows = True Then
                ReturnValue = True
            End If

        End Using

        Return ReturnValue
    End Function


    ' An empty port takes the usual default for the host type: 22 for SSH-type hosts and 3389
    ' for Windows. Post applies it before its duplicate check, so the check and the insert use
    ' the same port.
    Private Shared Function DefaultedPortNumber(ByVal HostType As String, ByVal RemoteConnectionPortNumber As String) As String
        ' A non-empty port is returned unchanged. So is an empty port whose HostType is not one of
        ' the five listed, for example "Firewall", which means an empty port can still reach the
        ' insert.
        If RemoteConnectionPortNumber = "" Then

            Select Case HostType
                Case "Linux" : RemoteConnectionPortNumber = "22"
                Case "Router" : RemoteConnectionPortNumber = "22"
                Case "Switch" : RemoteConnectionPortNumber = "22"
                Case "Unix" : RemoteConnectionPortNumber = "22"
                Case "Windows" : RemoteConnectionPortNumber = "3389"
            End Select

        End If

        Return RemoteConnectionPortNumber
    End Function

    ''' <summary>
    ''' Inserts one managed host and returns its identity. OLE DB binds "?" markers by position, not
    ''' by the names given to AddWithValue. Every parameter below must therefore be added in exactly
    ''' the order of the column list, and adding or moving a column means moving its parameter too.
    ''' </summary>
    Public Shared Function AddHost(ByVal HostName As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal DatabaseServerType As String, ByVal SQLInstanceName As String, ByVal DatabasePortNumber As String, ByVal RemoteConnectionType As String,
                                   ByVal RemoteConnectionPortNumber As String, ByVal RemoteConnectionParameters As String, ByVal Tag As String, ByVal SiteID As String, ByVal InternalIP As String, ByVal ExternalIP As String, ByVal MACAddress As String,
                                   ByVal VirtualMachine As Boolean, ByVal VirtualMachineType As String, ByVal Notes As String, ByVal Title As String, ByVal MyReason As String, ByVal SessionRecording As Integer) As Integer

        Dim SQL As String = ""
        Dim GeneratedHostID As Integer = 0
        Dim MyHeartbeatHour As Integer = 0
        Dim MyHeartbeatMinute As Integer = 0

        ' GenerateRandomHeartbeatTime is expected to return an "hour:minute" string. Each part is
        ' converted implicitly to Integer on assignment, so a value such as "14:30" gives hour 14
        ' and minute 30.
        Dim MyArray() As String, MyTime As String = Common.GenerateRandomHeartbeatTime(OperatingSystem)
        MyArray = MyTime.Split(":")
        MyHeartbeatHour = MyArray(0)
        MyHeartbeatMinute = MyArray(1)

        ' Any casing of the five known types is rewritten to its canonical spelling, for example
        ' "postgresql" becomes "PostgreSQL". Any other non-empty value reports 403. This happens
        ' before the insert, so a bad type is refused only after Post's duplicate check has
        ' passed. An empty type skips all of this and is stored as an empty string, not NULL.
        If DatabaseServerType <> "" Then

            If DatabaseServerType.ToLower = "mariadb" Then DatabaseServerType = "MariaDB"
            If DatabaseServerType.ToLower = "mysql" Then DatabaseServerType = "MySQL"
            If DatabaseServerType.ToLower = "oracle" Then DatabaseServerType = "Oracle"
            If DatabaseServerType.ToLower = "postgresql" Then DatabaseServerType = "PostgreSQL"
            If DatabaseServerType.ToLower = "sql server" Then DatabaseServerType = "SQL Server"

            If DatabaseServerType = "MariaDB" Or DatabaseServerType = "MySQL" Or DatabaseServerType = "Oracle" Or DatabaseServerType = "PostgreSQL" Or DatabaseServerType = "SQL Server" Then
                'OK value, continue on
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Incorrect value detected for DatabaseServerType. Please use one of the following - MariaDB, MySQL, Oracle, PostgreSQL, SQL Server."), True)
            End If

        End If

        ' The SqlClient connection string is reused for OLE DB by putting the SQL Server Native
        ' Client 11 provider in front of it.
        Dim conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        ' SET NOCOUNT ON suppresses the insert's row-count message. ExecuteScalar then sees the
        ' SELECT @@IDENTITY result as the first value of the batch.
        SQL = "SET NOCOUNT ON "
        SQL += "INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, SQLInstanceName, DatabasePortNumber, RemoteConnectionType, RemoteConnectionPortNumber, RemoteConnectionParameters, Unmanaged, Tag, HeartbeatHour, HeartbeatMinute, SiteID, NextAgentSchedule, InternalIP, ExternalIP, MACAddress, VirtualMachine, VirtualMachineType, Notes, Title, DatabaseServerType, SessionRecording) "
        SQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        SQL += "SELECT @@IDENTITY "
        SQL += "SET NOCOUNT OFF"

        Dim MyCommand As New OleDbCommand(SQL, conn)
        ' Spaces are removed only from the stored name. For example, "web 01" is stored as
        ' "web01". Folder matching and the audit message further down still use HostName exactly
        ' as passed in.
        MyCommand.Parameters.AddWithValue("HostName", HostName.Replace(" ", ""))
        MyCommand.Parameters.AddWithValue("HostType", HostType)
        MyCommand.Parameters.AddWithValue("OperatingSystem", OperatingSystem)

        ' Empty SQLInstanceName, DatabasePortNumber and RemoteConnectionParameters values are
        ' stored as NULL. Tag, Notes, Title and the IP fields go in as given.
        If SQLInstanceName = "" Then
            MyCommand.Parameters.AddWithValue("SQLInstanceName", DBNull.Value)
        Else
            MyCommand.Parameters.AddWithValue("SQLInstanceName", SQLInstanceName)
        End If

        If DatabasePortNumber = "" Then
            MyCommand.Parameters.AddWithValue("DatabasePortNumber", DBNull.Value)
        Else
            MyCommand.Parameters.AddWithValue("DatabasePortNumber", DatabasePortNumber)
        End If

        ' An empty connection type is chosen from the host type: SSH for Linux, Router, Switch and
        ' Unix, and RDP for Windows. Any other type leaves it empty. A supplied value in any
        ' casing is normalised, for example "vnc" becomes "VNC". Values outside the five known
        ' ones are stored unchanged, with no error.
        If RemoteConnectionType = "" Then

            Select Case HostType
                Case "Linux" : RemoteConnectionType = "SSH"
                Case "Router" : RemoteConnectionType = "SSH"
                Case "Switch" : RemoteConnectionType = "SSH"
                Case "Unix" : RemoteConnectionType = "SSH"
                Case "Windows" : RemoteConnectionType = "RDP"
            End Select

        Else

            If RemoteConnectionType.ToLower = "rdp" Then RemoteConnectionType = "RDP"
            If RemoteConnectionType.ToLower = "ssh" Then RemoteConnectionType = "SSH"
            If RemoteConnectionType.ToLower = "teamviewer" Then RemoteConnectionType = "Teamviewer"
            If RemoteConnectionType.ToLower = "telnet" Then RemoteConnectionType = "Telnet"
            If RemoteConnectionType.ToLower = "vnc" Then RemoteConnectionType = "VNC"

        End If

        MyCommand.Parameters.AddWithValue("RemoteConnectionType", RemoteConnectionType)

        ' For a request from Post this is a no-op, because the port there is already defaulted.
        ' Callers of this Public method that pass an empty port get the same defaulting rule.
        RemoteConnectionPortNumber = DefaultedPortNumber(HostType, RemoteConnectionPortNumber)

        MyCommand.Parameters.AddWithValue("RemoteConnectionPortNumber", RemoteConnectionPortNumber)

        If RemoteConnectionParameters = "" Then
            MyCommand.Parameters.AddWithValue("RemoteConnectionParameters", DBNull.Value)
        Else
            MyCommand.Parameters.AddWithValue("RemoteConnectionParameters", RemoteConnectionParameters)
        End If

        ' Every host added here is stored as managed.
        MyCommand.Parameters.AddWithValue("Unmanaged", False)
        MyCommand.Parameters.AddWithValue("Tag", Tag)
        MyCommand.Parameters.AddWithValue("HeartbeatHour", MyHeartbeatHour)
        MyCommand.Parameters.AddWithValue("HeartbeatMinute", MyHeartbeatMinute)
        MyCommand.Parameters.AddWithValue("SiteID", SiteID)

        Dim MyDate As DateTime = New DateTime()
        ' The schedule is the heartbeat time of day, today or, when it has passed, tomorrow. For
        ' example, at 10:00 with heartbeat 14:30 it becomes 14:30 today.
        MyDate = Common.GetCurrentDateTime.Date.AddHours(MyHeartbeatHour).AddMinutes(MyHeartbeatMinute)
        If MyDate < Common.GetCurrentDateTime Then
            MyDate = MyDate.AddHours(24)
        End If

        ' Only hosts at a site other than "0" get the computed NextAgentSchedule. Site "0" stores
        ' NULL, even though the time was still calculated.
        If SiteID <> "0" Then
            MyCommand.Parameters.AddWithValue("NextAgentSchedule", MyDate)
        Else
            MyCommand.Parameters.AddWithValue("NextAgentSchedule", DBNull.Value)
        End If

        MyCommand.Parameters.AddWithValue("InternalIP", InternalIP)
        MyCommand.Parameters.AddWithValue("ExternalIP", ExternalIP)
        MyCommand.Parameters.AddWithValue("MACAddress", MACAddress)
        MyCommand.Parameters.AddWithValue("VirtualMachine", VirtualMachine)

        ' A type is stored only when VirtualMachine is True. Known names are normalised in any
        ' casing, for example "hyperv" becomes "HyperV". An empty type takes
        ' SystemSettings.VirtualMachineType. For a non-VM host, the type is stored as NULL
        ' whatever was sent.
        If VirtualMachine = True Then

            If VirtualMachineType <> "" Then

                If VirtualMachineType.ToLower = "amazon" Then VirtualMachineType = "Amazon"
                If VirtualMachineType.ToLower = "azure" Then VirtualMachineType = "Azure"
                If VirtualMachineType.ToLower = "google" Then VirtualMachineType = "Google"
                If VirtualMachineType.ToLower = "hyperv" Then VirtualMachineType = "HyperV"
                If VirtualMachineType.ToLower = "virtualbox" Then VirtualMachineType = "Virtualbox"
                If VirtualMachineType.ToLower = "vmware" Then VirtualMachineType = "VMware"
                If VirtualMachineType.ToLower = "xen" Then VirtualMachineType = "Xen"

                MyCommand.Parameters.AddWithValue("VirtualMachineType", VirtualMachineType)
            Else
                MyCommand.Parameters.AddWithValue("VirtualMachineType", SystemSettings.VirtualMachineType)
            End If
        Else
            MyCommand.Parameters.AddWithValue("VirtualMachineType", DBNull.Value)
        End If

        MyCommand.Parameters.AddWithValue("Notes", Notes)
        MyCommand.Parameters.AddWithValue("Title", Title)
        MyCommand.Parameters.AddWithValue("DatabaseServerType", DatabaseServerType)
        MyCommand.Parameters.AddWithValue("SessionRecording", SessionRecording)

        ' @@IDENTITY arrives as a decimal and is converted through CLng into the Integer
        ' GeneratedHostID. Finally disposes the command and connection even when the insert
        ' throws. The exception then leaves the method, so no folder links or audit entry are
        ' written for a failed insert.
        Try
            conn.Open()
            GeneratedHostID = CLng(MyCommand.ExecuteScalar())
            conn.Close()
        Finally
            MyCommand.Dispose()
            conn.Dispose()
        End Try


        ' Each folder whose filters accept the new host gets one HostsTreeViewState row, with the
        ' host as HostID and the folder as ParentHostID. A host can therefore appear under several
        ' folders, or under none.
        Dim dt2 As New DataTable
        dt2 = QueryFoldersForHostInclusion(HostName, Tag, HostType, OperatingSystem, DatabaseServerType, SiteID, Title)

        For Each dr As DataRow In dt2.Rows
            AddHostTreeViewStateRecord(GeneratedHostID, CType(dr("HostID"), Integer))
        Next
        dt2.Dispose()


        ' The audit entry records the new ID as a string. The reason is appended only when the
        ' Reason header was supplied.
        Dim MyMessage As String = "The Web API (WebAPI) added a new Host called '" & HostName & "' of Type '" & HostType & "' and Operating System of '" & OperatingSystem & "'."
        If MyReason <> "" Then MyMessage += " Reason = " & MyReason & "."
        Common.AddHostAuditing("Host Added", MyMessage, 0, 0, CStr(GeneratedHostID), 2, "WebAPI", "Web API", "Account")

        Return GeneratedHostID
    End Function


    ''' <summary>
    ''' Returns a one-column table of the HostIDs of folder rows (Folder = 1 and HostsFilter = 1)
    ''' whose filters accept a host with the given attributes. SQL applies the host type, operating
    ''' system, database type and site filters. The name and tag lists are semicolon-separated, so
    ''' they are checked in code after the rows are read.
    ''' </summary>
    Public Shared Function QueryFoldersForHostInclusion(ByVal HostName As String, ByVal Tag As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal DatabaseServerType As String, ByVal SiteID As String, ByVal Title As String) As DataTable
        Dim SQL As String = ""
        Dim dt As New DataTable
        dt.Columns.Add("HostID").DataType = GetType(Integer)

        Using conn As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            Dim myCommand As New SqlCommand

            SQL = "SELECT Hosts.HostID, Hosts.HostNameMatch, Hosts.TagMatch "
            SQL += "FROM [Hosts] "
            ' A folder with an empty HostType, or with "All Host Types", accepts every host type.
            ' Otherwise the folder's type must equal the host's exactly.
            SQL += "WHERE (Folder = 1) AND (HostsFilter = 1) AND (HostType = '' OR HostType = @HostType OR HostType = 'All Host Types') "

            ' A comma list is split into numbered parameters: @OperatingSystem, @OperatingSystem1,
            ' @OperatingSystem2, and so on. For "Windows,Linux" the clause becomes
            ' (OperatingSystem = '' OR OperatingSystem LIKE @OperatingSystem OR OperatingSystem
            ' LIKE @OperatingSystem1), with the values "%Windows%" and "%Linux%". Pieces are not
            ' trimmed, so "Windows, Linux" searches for " Linux". The parameter block further down
            ' must produce the same names and count.
            If OperatingSystem <> "" Then
                Dim strArray() As String = OperatingSystem.Split(",")
                Dim c As Integer = 0
                If strArray.Count = 1 Then
                    SQL += " AND (OperatingSystem = '' OR OperatingSystem LIKE @OperatingSystem)"
                Else
                    SQL += " AND (OperatingSystem = '' OR "

                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            SQL += "OperatingSystem LIKE @OperatingSystem"
                        Else
                            SQL += " OR OperatingSystem LIKE @OperatingSystem" & c.ToString
                        End If
                    Next

                    SQL += ")"
                End If
            End If

            ' The database type is filtered with the same comma splitting, but there is no
            ' empty-folder wildcard here. A host with a type matches only folders whose type
            ' contains one of the pieces. A host without a type matches only folders whose type is
            ' empty or NULL.
            If DatabaseServerType <> "" Then
                Dim strArray() As String = DatabaseServerType.Split(",")
                Dim c As Integer = 0
                If strArray.Count = 1 Then
                    SQL += " AND (DatabaseServerType LIKE @DatabaseServerType)"
                Else
                    SQL += " AND ("

                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            SQL += "DatabaseServerType LIKE @DatabaseServerType"
                        Else
                            SQL += " OR DatabaseServerType LIKE @DatabaseServerType" & c.ToString
                        End If
                    Next

                    SQL += ")"
                End If
            Else
                SQL += " AND (DatabaseServerType = '' OR DatabaseServerType IS NULL)"
            End If

            ' An empty SiteID skips the site filter. AddHost always supplies at least "0", so a
            ' new host is matched only against folders of its own site.
            If SiteID <> "" Then SQL += " AND (Hosts.SiteID = @SiteID) "
            SQL += "ORDER BY HostName"

            myCommand = New SqlCommand(SQL, conn)
            ' Parameters are added after the SQL text is complete. SqlClient binds them by name,
            ' so only their names, not their order, have to agree with the markers built above.
            myCommand.Parameters.AddWithValue("@HostType", HostType)

            If OperatingSystem <> "" Then
                Dim strArray() As String = OperatingSystem.Split(",")
                Dim c As Integer = 0
                If strArray.Count = 1 Then
                    myCommand.Parameters.AddWithValue("@OperatingSystem", "%" & strArray(c) & "%")
                Else
                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            myCommand.Parameters.AddWithValue("@OperatingSystem", "%" & strArray(c) & "%")
                        Else
                            myCommand.Parameters.AddWithValue("@OperatingSystem" & c.ToString, "%" & strArray(c) & "%")
                        End If
                    Next
                End If
            End If

            If DatabaseServerType <> "" Then
                Dim strArray() As String = DatabaseServerType.Split(",")
                Dim c As Integer = 0
                If strArray.Count = 1 Then
                    myCommand.Parameters.AddWithValue("@DatabaseServerType", "%" & strArray(c) & "%")
                Else
                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            myCommand.Parameters.AddWithValue("@DatabaseServerType", "%" & strArray(c) & "%")
                        Else
                            myCommand.Parameters.AddWithValue("@DatabaseServerType" & c.ToString, "%" & strArray(c) & "%")
                        End If
                    Next
                End If
            End If

            If SiteID <> "" Then myCommand.Parameters.AddWithValue("@SiteID", SiteID)

            Dim myData As SqlDataReader = myCommand.ExecuteReader()

            If (myData.HasRows) Then

                While myData.Read()

                    Dim HostNameFound As Boolean = False
                    Dim TagFound As Boolean = False

                    ' HostNameMatch and TagMatch are semicolon lists of substrings. HostNameMatch
                    ' hits if the host name or the Title contains any entry. TagMatch hits if the
                    ' Tag contains any entry. A trailing ";" yields an empty entry, and
                    ' Contains("") is always true, so every host then matches. A Nothing Title is
                    ' skipped, and a Nothing Tag raises an exception here when the folder's list is non-empty.
                    Dim HostNameMatch As String = myData("HostNameMatch").ToString()
                    If HostNameMatch <> "" Then
                        Dim MatchArray() As String = HostNameMatch.Split(";")
                        Dim i As Integer = 0
                        For i = 0 To MatchArray.Count - 1
                            If HostName.Contains(MatchArray(i)) Or (Title IsNot Nothing AndAlso Title.Contains(MatchArray(i))) Then HostNameFound = True
                        Next
                    End If

                    Dim TagMatch As String = myData("TagMatch").ToString()
                    If TagMatch <> "" Then
                        Dim MatchArray() As String = TagMatch.Split(";")
                        Dim i As Integer = 0
                        For i = 0 To MatchArray.Count - 1
                            If Tag.Contains(MatchArray(i)) Then TagFound = True
                        Next
                    End If

                    ' A folder with neither list accepts every host that passed the SQL filters.
                    ' With both lists, the host must hit both. With only one list, that list alone
                    ' decides. Example: HostNameMatch "web;db" with an empty TagMatch accepts host
                    ' "web01". Adding TagMatch "prod" for a host tagged "test" rejects it.
                    If HostNameMatch = "" And TagMatch = "" Then
                        dt.Rows.Add(New Object() {myData("HostID")})
                    Else
                        If (HostNameMatch <> "" And TagMatch <> "") AndAlso (HostNameFound And TagFound) Then
                            dt.Rows.Add(New Object() {myData("HostID")})
                        End If

                        If HostNameMatch <> "" And TagMatch = "" Then
                            If HostNameFound Then dt.Rows.Add(New Object() {myData("HostID")})
                        End If

                        If HostNameMatch = "" And TagMatch <> "" Then
                            If TagFound Then dt.Rows.Add(New Object() {myData("HostID")})
                        End If
                    End If

                End While
            End If
        End Using

        Return dt
    End Function


    ''' <summary>
    ''' Writes one link placing HostID under folder ParentHostID. AddHost calls it once per matching
    ''' folder. DeleteHost later passes HostsTreeViewState and the host ID to
    ''' Common.CommonDeleteRoutine.
    ''' </summary>
    Public Shared Sub AddHostTreeViewStateRecord(ByVal HostID As Integer, ByVal ParentHostID As Integer)
        Dim SQL As String = ""
        Dim conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        SQL = "INSERT INTO [HostsTreeViewState] (HostID, ParentHostID) "
        SQL += "VALUES (?, ?)"
        Dim MyCommand As New OleDbCommand(SQL, conn)
        MyCommand.Parameters.AddWithValue("HostID", HostID)
        MyCommand.Parameters.AddWithValue("ParentHostID", ParentHostID)
        Try
            conn.Open()
            MyCommand.ExecuteNonQuery()
            conn.Close()
        Finally
            MyCommand.Dispose()
            conn.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Reads one non-folder host together with the site name joined from SiteLocations. host.HostID
    ''' is set from the argument, not from the row. Site "0" is always reported as "Internal". Any
    ''' other site shows the joined name, or an empty string when no SiteLocations row matches,
    ''' since DBNull.ToString gives "".
    ''' </summary>
    Public Shared Function QueryHostByID(ByVal id As Integer) As IEnumerable(Of Host)
        Dim SQL As String = ""
        Dim HostList As New List(Of Host)()

        Using conn As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            SQL = "SELECT Hosts.*, SiteLocations.SiteLocation "
            SQL += "FROM [Hosts] "
            SQL += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
            SQL += "WHERE (Hosts.Folder = 0) AND (HostID = @HostID)"

            Dim myCommand As SqlCommand = New SqlCommand(SQL, conn)
            myCommand.Parameters.AddWithValue("@HostID", id)
            Dim myData As SqlDataReader = myCommand.ExecuteReader()

            If (myData.HasRows) Then

                While myData.Read()

                    Dim host As Host = New Host()
                    host.HostID = id
                    host.HostName = myData("HostName").ToString()
                    host.HostType = myData("HostType").ToString()
                    host.OperatingSystem = myData("OperatingSystem").ToString()
                    host.DatabaseServerType = myData("DatabaseServerType").ToString()
                    host.SQLInstanceName = myData("SQLInstanceName").ToString()
                    host.DatabasePortNumber = myData("DatabasePortNumber").ToString()
                    host.RemoteConnectionType = myData("RemoteConnectionType").ToString()
                    host.RemoteConnectionPortNumber = myData("RemoteConnectionPortNumber").ToString()
                    host.RemoteConnectionParameters = myData("RemoteConnectionParameters").ToString()
                    host.Tag = myData("Tag").ToString()
                    host.SiteID = myData("SiteID").ToString()

                    Dim MySiteLocation As String = "Internal"
                    If myData("SiteID").ToString <> "0" Then MySiteLocation = myData("SiteLocation").ToString()
                    host.SiteLocation = MySiteLocation

                    host.InternalIP = myData("InternalIP").ToString()
                    host.ExternalIP = myData("ExternalIP").ToString()
                    host.MACAddress = myData("MACAddress").ToString()
                    host.SessionRecording = myData("SessionRecording").ToString()
                    host.VirtualMachine = myData("VirtualMachine").ToString()
                    host.VirtualMachineType = myData("VirtualMachineType").ToString()
                    host.Notes = myData("Notes").ToString()

                    HostList.Add(host)
                End While
            Else
                ' An ID with no non-folder host row, including an ID that belongs to a folder,
                ' reports 404 here.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("HostID '{0}' Not Found in the Database.", id), True)
            End If
            myData.Dispose()
        End Using

        Return HostList
    End Function


    ''' <summary>
    ''' Returns, as a string, the HostID of the non-folder host whose name is exactly HostName. When
    ''' several rows match, the last one read wins. When none match, 404 is reported and HostID is
    ''' still "".
    ''' </summary>
    Public Shared Function QueryHostByName(ByVal HostName As String) As String
        Dim SQL As String = ""
        Dim HostID As String = ""

        Using conn As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            SQL = "SELECT HostID "
            SQL += "FROM [Hosts] "
            SQL += "WHERE (Hosts.Folder = 0) AND (HostName = @HostName)"

            Dim myCommand As SqlCommand = New SqlCommand(SQL, conn)
            myCommand.Parameters.AddWithValue("@HostName", HostName)
            Dim myData As SqlDataReader = myCommand.ExecuteReader()

            If (myData.HasRows) Then

                While myData.Read()
                    HostID = myData("HostID").ToString()
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("HostName '{0}' Not Found in the Database.", HostName), True)
            End If
            myData.Dispose()
        End Using

        Return HostID
    End Function


    ''' <summary>
    ''' Deletes a host identified by name. Despite its name, id is a host name: QueryHostByName
    ''' turns it into the key, and the name itself is used in the audit text. Success answers 204 No
    ''' Content.
    ''' </summary>
    Public Function Delete(ByVal id As String, Optional APIKey As String = "") As HttpResponseMessage

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead."), True)
        End If

        If Common.PassiveNode = False Then

            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
            End If

            Dim MyAPIKey As String = ""
            If APIKey <> "" Then
                MyAPIKey = APIKey
            Else
                ' Without a query-string key, the APIKey header is required. There is no fallback
                ' to a body value as in Post.
                If Request.Headers.Contains("APIKey") = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the System Wide Hosts API Key value has been specified, and is correct."), True)
                MyAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
            End If

            If SystemSettings.HostsAPIKey.ToString <> MyAPIKey Then Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the System Wide Hosts API Key value is correct."), True)

            Dim MyReason As String = ""
            If Request.Headers.Contains("Reason") Then MyReason = Request.Headers.GetValues("Reason").FirstOrDefault()

            DeleteHost(QueryHostByName(id), id, MyReason)

            ' Return a 204
            Dim response = New HttpResponseMessage(HttpStatusCode.NoContent)
            Return response
        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Updates or additions to data are not allowed on the High Availability instance of Passwordstate."), True)
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' The steps run in dependency order. Passwords pointing at the host are detached by setting
    ''' HostID to 0, not deleted. The related tables, including Auditing, are then handed to
    ''' Common.CommonDeleteRoutine by HostID. Users whose last navigation node was this host are
    ''' reset to 0. The Hosts row is handled last. The "Host Deleted" entry is added after the
    ''' Auditing step, so that step does not cover it.
    ''' </summary>
    Public Shared Sub DeleteHost(ByVal HostID As String, ByVal HostName As String, ByVal MyReason As String)
        Dim SQL As String = ""

        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            SQL = "UPDATE [Passwords] SET HostID = 0 "
            SQL += "WHERE (HostID = ?)"
            Dim MyCommand As New OleDbCommand(SQL, conn)
            MyCommand.Parameters.AddWithValue("HostID", HostID)
            conn.Open()
            MyCommand.ExecuteNonQuery()
            conn.Close()
            MyCommand.Dispose()
        End Using

        Common.CommonDeleteRoutine("ResetTasks", "HostID", HostID)
        Common.CommonDeleteRoutine("ResetTasksQueue", "HostID", HostID)
        Common.CommonDeleteRoutine("HostsTreeViewState", "HostID", HostID)
        Common.CommonDeleteRoutine("ExternalLinks", "HostID", HostID)
        Common.CommonDeleteRoutine("HostDocuments", "HostID", HostID)
        Common.CommonDeleteRoutine("Auditing", "HostID", HostID)

        Using conn As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            ' Both UPDATE statements have a single "?" marker, bound positionally from the one
            ' parameter added to each command.
            SQL = "UPDATE [UserAccounts] SET LastHostsNavTreeNode = 0 WHERE (LastHostsNavTreeNode = ?)"
            Dim MyCommand As New OleDbCommand(SQL, conn)
            MyCommand.Parameters.AddWithValue("LastHostsNavTreeNode", HostID)
            conn.Open()
            MyCommand.ExecuteNonQuery()
            conn.Close()
            MyCommand.Dispose()
        End Using
        Common.CommonDeleteRoutine("Hosts", "HostID", HostID)

        Dim MyMessage As String = "The Web API (WebAPI) deleted the Host called '" & HostName & "'."
        If MyReason <> "" Then MyMessage += " Reason = " & MyReason & "."
        Common.AddHostAuditing("Host Deleted", MyMessage, 0, 0, HostID, 2, "WebAPI", "Web API", "Account")
    End Sub


    ''' <summary>
    ''' Searches non-folder hosts. Every filter is optional, and an empty value means no filter. The
    ''' Unmanaged clause accepts both 0 and 1, so managed and unmanaged hosts are both returned.
    ''' Results are ordered by host name.
    ''' </summary>
    Public Function GetHosts(Optional ByVal HostName As String = "", Optional ByVal HostType As String = "", Optional OperatingSystem As String = "", Optional DatabaseServerType As String = "", Optional APIKey As String = "", Optional ByVal SiteID As String = "", Optional ByVal SiteLocation As String = "") As IEnumerable(Of Host)
        Dim sql As String = ""
        Dim HostList As New List(Of Host)()

        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information."), True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, String.Format("IP Address was not authorized to access the API (Allowed IP Ranges feature)."), True)
        End If

        Dim MyAPIKey As String = ""
        If APIKey <> "" Then
            MyAPIKey = APIKey
        Else
            If Request.Headers.Contains("APIKey") = False Then Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the System Wide Hosts API Key value has been specified, and is correct."), True)
            MyAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        If SystemSettings.HostsAPIKey.ToString <> MyAPIKey Then Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, String.Format("An error has occurred trying to validate the Hosts API Key. Please check if the System Wide Hosts API Key value is correct."), True)

        Using conn As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            conn.Open()

            Dim myCommand As New SqlCommand

            sql = "SELECT Hosts.*, SiteLocations.SiteLocation "
            sql += "FROM [Hosts] "
            sql += "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = Hosts.SiteID "
            sql += "WHERE (Hosts.Folder = 0) AND ((Hosts.Unmanaged = 0) OR (Hosts.Unmanaged = 1)) "

            ' HostName is a substring search across both the name and the tag, so "web" finds
            ' "web01" and any host tagged "webservers". HostType and OperatingSystem must match
            ' exactly.
            If HostName <> "" Then sql += " AND (Hosts.HostName LIKE @HostName OR Hosts.Tag LIKE @HostName) "
            If HostType <> "" Then sql += " AND (Hosts.HostType = @HostType) "
            If OperatingSystem <> "" Then sql += " AND (Hosts.OperatingSystem = @OperatingSystem)"

            ' This uses the same numbered-parameter scheme for comma lists as
            ' QueryFoldersForHostInclusion, with the single-value branch written second. In that
            ' branch c is still 0, so strArray(c) is the only piece.
            If DatabaseServerType <> "" Then
                Dim strArray() As String = DatabaseServerType.Split(",")
                Dim c As Integer = 0
                If Not strArray.Count = 1 Then

                    sql += " AND ("

                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            sql += "DatabaseServerType LIKE @DatabaseServerType"
                        Else
                            sql += " OR DatabaseServerType LIKE @DatabaseServerType" & c.ToString
                        End If
                    Next

                    sql += ")"
                Else
                    sql += " AND (DatabaseServerType LIKE @DatabaseServerType)"
                End If
            End If

            If SiteID <> "" Then sql += " AND (Hosts.SiteID = @SiteID) "
            ' "Internal" selects rows where the join found no SiteLocations row and needs no
            ' parameter. Any other value is a substring match on the site name.
            If SiteLocation <> "" Then
                If SiteLocation <> "Internal" Then
                    sql += " AND (SiteLocations.SiteLocation LIKE @SiteLocation) "
                Else
                    sql += " AND (SiteLocations.SiteLocation IS NULL) "
                End If
            End If
            sql += "ORDER BY Hosts.HostName"

            myCommand = New SqlCommand(sql, conn)
            If HostName <> "" Then myCommand.Parameters.AddWithValue("@HostName", "%" & HostName & "%")
            If HostType <> "" Then myCommand.Parameters.AddWithValue("@HostType", HostType)
            If OperatingSystem <> "" Then myCommand.Parameters.AddWithValue("@OperatingSystem", OperatingSystem)

            If DatabaseServerType <> "" Then
                Dim strArray() As String = DatabaseServerType.Split(",")
                Dim c As Integer = 0
                If Not strArray.Count = 1 Then
                    For c = 0 To strArray.Count - 1
                        If c = 0 Then
                            myCommand.Parameters.AddWithValue("@DatabaseServerType", "%" & strArray(c) & "%")
                        Else
                            myCommand.Parameters.AddWithValue("@DatabaseServerType" & c.ToString, "%" & strArray(c) & "%")
                        End If
                    Next
                Else
                    myCommand.Parameters.AddWithValue("@DatabaseServerType", "%" & strArray(c) & "%")
                End If
            End If

            If SiteID <> "" Then myCommand.Parameters.AddWithValue("@SiteID", SiteID)
            If SiteLocation <> "" Then
                If SiteLocation <> "Internal" Then
                    myCommand.Parameters.AddWithValue("@SiteLocation", "%" & SiteLocation & "%")
                End If
            End If

            ' Zero matches pass 404 to Common.ShowHttpResponseMessage with False as the last
            ' argument, unlike every other call in this class, which uses True.
            Dim myData As SqlDataReader = myCommand.ExecuteReader()

            If (myData.HasRows) Then

                While myData.Read()

                    Dim host As Host = New Host()
                    host.HostID = myData("HostID").ToString()
                    host.HostName = myData("HostName").ToString()
                    host.HostType = myData("HostType").ToString()
                    host.OperatingSystem = myData("OperatingSystem").ToString()
                    host.DatabaseServerType = myData("DatabaseServerType").ToString()
                    host.SQLInstanceName = myData("SQLInstanceName").ToString()
                    host.DatabasePortNumber = myData("DatabasePortNumber").ToString()
                    host.RemoteConnectionType = myData("RemoteConnectionType").ToString()
                    host.RemoteConnectionPortNumber = myData("RemoteConnectionPortNumber").ToString()
                    host.RemoteConnectionParameters = myData("RemoteConnectionParameters").ToString()
                    host.Tag = myData("Tag").ToString()
                    host.Title = myData("Title").ToString()
                    host.SiteID = myData("SiteID").ToString()

                    ' This follows the same "Internal" rule for site "0" as QueryHostByID. Unlike
                    ' QueryHostByID, Title is also filled here.
                    Dim MySiteLocation As String = "Internal"
                    If myData("SiteID").ToString <> "0" Then MySiteLocation = myData("SiteLocation").ToString()
                    host.SiteLocation = MySiteLocation

                    host.InternalIP = myData("InternalIP").ToString()
                    host.ExternalIP = myData("ExternalIP").ToString()
                    host.MACAddress = myData("MACAddress").ToString()
                    host.SessionRecording = myData("SessionRecording").ToString()
                    host.VirtualMachine = myData("VirtualMachine").ToString()
                    host.VirtualMachineType = myData("VirtualMachineType").ToString()
                    host.Notes = myData("Notes").ToString()

                    HostList.Add(host)
                End While
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("You search for Host records return zero results."), False)
            End If

            myData.Close()
            myCommand.Dispose()

        End Using

        Return HostList
    End Function


End Class
