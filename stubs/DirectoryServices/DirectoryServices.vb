' A stand-in for System.DirectoryServices' directory search (DirectoryEntry, DirectorySearcher, SearchResult),
' for running here. Mono's DirectorySearcher hands every attribute value as text decoded from UTF-8, which
' loses the bytes of a binary objectSid; this one searches over LDAP with Mono's Novell.Directory.Ldap and
' hands objectSid and objectGUID as bytes, as Active Directory's searcher does. Declared under the root
' namespace, it takes the place of System.DirectoryServices where code names DirectoryServices.X unqualified.
Imports Novell.Directory.Ldap

Namespace DirectoryServices
    Public Enum SearchScope
        Base
        OneLevel
        Subtree
    End Enum

    Public Class DirectoryEntry
        Implements IDisposable
        Public Path As String = ""
        Public Username As String
        Public Password As String
        Public AuthenticationType As System.DirectoryServices.AuthenticationTypes

        Public Sub New()
        End Sub

        Public Sub New(path As String, username As String, password As String, authenticationType As System.DirectoryServices.AuthenticationTypes)
            Me.Path = path : Me.Username = username : Me.Password = password : Me.AuthenticationType = authenticationType
        End Sub

        ' Holds nothing to release: the searcher keeps one connection per server.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Public ReadOnly Properties As New Dictionary(Of String, List(Of Object))(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class SearchResultCollection
        Inherits List(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DirectorySearcher
        Implements IDisposable
        Private Shared ReadOnly BinaryAttributes As String() = {"objectSid", "objectGUID"}
        Private Shared ReadOnly Connections As New Dictionary(Of String, LdapConnection)
        Public SearchRoot As DirectoryEntry
        Public Filter As String = "(objectClass=*)"
        Public PageSize As Integer
        Public SearchScope As SearchScope = SearchScope.Subtree
        Public ServerTimeLimit As TimeSpan = TimeSpan.FromSeconds(-1)

        Public Sub New(searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        ''' <summary>Searches below the path's DN (LDAP://host[:port][/DN]; none: the server's default base).</summary>
        Public Function FindAll() As SearchResultCollection
            Dim address As New Uri(SearchRoot.Path)
            Dim ssl = (SearchRoot.AuthenticationType And System.DirectoryServices.AuthenticationTypes.SecureSocketsLayer) <> 0
            Dim port = If(address.Port > 0, address.Port, If(ssl, 636, 389))
            Dim results As New SearchResultCollection
            ' Novell's reader thread can fail with ObjectDisposedException after a disconnect, which
            ' ends the whole process; so each server's connection stays open and is used again.
            SyncLock Connections
                Dim connection As LdapConnection = Nothing
                Dim key = address.Host & ":" & port & ":" & ssl
                If Not Connections.TryGetValue(key, connection) OrElse Not connection.Connected Then
                    connection = New LdapConnection() With {.SecureSocketLayer = ssl}
                    connection.Connect(address.Host, port)
                    Connections(key) = connection
                End If
                connection.Bind(SearchRoot.Username, SearchRoot.Password)
                Dim scope = {LdapConnection.SCOPE_BASE, LdapConnection.SCOPE_ONE, LdapConnection.SCOPE_SUB}(SearchScope)
                Dim entries = connection.Search(Uri.UnescapeDataString(address.AbsolutePath.TrimStart("/"c)), scope, Filter, Nothing, False)
                While entries.hasMore()
                    Dim result As New SearchResult()
                    For Each attribute As LdapAttribute In entries.next().getAttributeSet()
                        Dim values As New List(Of Object)
                        If BinaryAttributes.Contains(attribute.Name, StringComparer.OrdinalIgnoreCase) Then
                            For Each value In attribute.ByteValueArray
                                Dim bytes(value.Length - 1) As Byte
                                Buffer.BlockCopy(value, 0, bytes, 0, value.Length)
                                values.Add(bytes)
                            Next
                        Else
                            values.AddRange(attribute.StringValueArray)
                        End If
                        result.Properties(attribute.Name) = values
                    Next
                    results.Add(result)
                End While
            End SyncLock
            Return results
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
