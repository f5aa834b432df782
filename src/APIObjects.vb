' Plain data classes that hold password lists, web sites, chart points, dependencies, discovery
' OUs, folder requests and hosts as public auto-properties, with no behaviour beyond default
' values. Most identifiers are Strings, even where they look numeric, so callers pass and compare
' them as text. Only FolderPost and Host set defaults: one in a constructor, the other in property
' initializers.
Imports PasswordstateAPI.BusinessRules
Imports Newtonsoft.Json
Imports System.Web.Http
Imports PasswordstateAPI.BusinessEntities


Public Class BEPasswordList

    Public Property PasswordListID As String
    Public Property PasswordList As String
    Public Property Description As String
    Public Property TreePath As String

End Class

''' <summary>
''' Along with its own identifiers, the class repeats the list identifier, list name and tree path
''' that BEPasswordList holds.
''' </summary>
Public Class BEWebSite

    Public Property PasswordID As String
    Public Property Title As String
    Public Property UserName As String
    Public Property Description As String
    Public Property URL As String
    Public Property PasswordListID As String
    Public Property PasswordList As String
    Public Property TreePath As String
    Public Property WebUser_ID As String
    Public Property WebPassword_ID As String

    Public Property FaviconUrl As String

End Class

Public Class ChartUsersVsEnrolled

    ''' <summary>
    ''' The same row carries both a DateTime and separate month and year strings, so nothing here
    ''' keeps the three consistent.
    ''' </summary>
    Public Property LastDateMonth As DateTime
    Public Property MonthValue As String
    Public Property YearValue As String
    Public Property Value As Integer
    Public Property QueryType As String

End Class

Public Class ChartValueByDay

    Public Property StatDate As DateTime
    Public Property Value As Integer
    Public Property QueryType As String

End Class

Public Class Dependency

    Public Property TaskID As String
    Public Property DependencyType As String
    Public Property DependencyName As String
    Public Property HostName As String
    Public Property PasswordID As String
    Public Property ScriptID As String

End Class

''' <summary>
''' Unlike Dependency, it carries an APIKey and has no TaskID.
''' </summary>
Public Class DependencyPost

    Public Property PasswordID As String
    Public Property DependencyType As String
    Public Property DependencyName As String
    Public Property ScriptID As String
    Public Property HostName As String
    Public Property APIKey As String

End Class

Public Class DiscoveryOU

    ''' <summary>
    ''' OUID is an Integer, while DiscoveryJobID, which links the OU to its job, is a String.
    ''' </summary>
    Public Property OUID As Integer
    Public Property ADOU As String
    Public Property DiscoveryJobID As String
    Public Property RecurseChildOUs As Boolean

End Class

Public Class FolderPost

    Public Property FolderName As String
    Public Property Description As String
    Public Property CopyPermissionsFromPasswordListID As String
    Public Property CopyPermissionsFromTemplateID As String
    Public Property NestUnderFolderID As String

    ''' <summary>
    ''' Only NestUnderFolderID gets a default; every other String property of a new FolderPost stays
    ''' Nothing until it is assigned.
    ''' </summary>
    Public Sub New()
        NestUnderFolderID = "0"
    End Sub

    Public Property APIKey As String
    Public Property PropagatePermissions As Boolean
    Public Property SiteID As String
    Public Property Guide As String

End Class

Public Class Host

    ''' <summary>
    ''' HostID is an Integer, but SiteID and DiscoveryJobID in the same class are Strings.
    ''' </summary>
    Public Property HostID As Integer
    Public Property HostName As String
    Public Property HostType As String
    Public Property OperatingSystem As String

    ' Database Related Properties
    Public Property DatabaseServerType As String
    Public Property SQLInstanceName As String
    Public Property DatabasePortNumber As String
    Public Property RemoteConnectionType As String
    Public Property RemoteConnectionPortNumber As String
    Public Property RemoteConnectionParameters As String
    Public Property Tag As String
    Public Property Title As String

    Public Property SiteID As String
    Public Property SiteLocation As String

    ' Network Related Properties
    Public Property InternalIP As String
    Public Property ExternalIP As String
    Public Property MACAddress As String

    ' Privileged Session Management Properties
    Public Property SessionRecording As Boolean = False

    ''' <summary>
    ''' Auto-property initializers run on construction, so a new Host reads VirtualMachine True and
    ''' SessionRecording False until they are set.
    ''' </summary>
    Public Property VirtualMachine As Boolean = True
    Public Property VirtualMachineType As String

    Public Property Notes As String

    Public Property DiscoveryJobID As String

End Class
