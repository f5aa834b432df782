' A stand-in for System.Data.OleDb (provider SQLNCLI11), for running here: each call goes on to SqlClient.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As SqlConnection

        Public Sub New(connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            ' Only Provider is removed; any other keyword that OLE DB accepts and SqlClient does
            ' not makes the SqlConnection constructor throw.
            builder.Remove("Provider")
            Connection = New SqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly Command As New SqlCommand()

        Public Property CommandText As String
        Public Property Connection As OleDbConnection

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandTimeout As Integer
            Get
                Return Command.CommandTimeout
            End Get
            Set(value As Integer)
                Command.CommandTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Gives a SqlParameterCollection, where System.Data.OleDb gives an
        ''' OleDbParameterCollection, so Add here takes a SqlDbType rather than an OleDbType.
        ''' </summary>
        Public ReadOnly Property Parameters As SqlParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        ' Turns each ? placeholder (outside quotes, brackets and comments) into @p1, @p2, ... and
        ' names the parameters to match, in the order they were added.
        Private Function Prepared() As SqlCommand
            Dim sql As New StringBuilder()
            Dim n As Integer = 0
            Dim i As Integer = 0
            Dim text As String = CommandText
            Do While i < text.Length
                Dim c As Char = text(i)
                Dim closer As String = Nothing
                If c = "'"c Then
                    closer = "'"
                ElseIf c = "["c Then
                    closer = "]"
                ElseIf c = """"c Then
                    closer = """"
                ElseIf c = "-"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "-"c Then
                    closer = vbLf
                ElseIf c = "/"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "*"c Then
                    closer = "*/"
                End If
                If closer IsNot Nothing Then
                    Dim e As Integer = text.IndexOf(closer, i + 1)
                    e = If(e < 0, text.Length, e + closer.Length)
                    sql.Append(text, i, e - i)
                    i = e
                ElseIf c = "?"c Then
                    n += 1
                    sql.Append("@p" & n)
                    i += 1
                Else
                    sql.Append(c)
                    i += 1
                End If
            Loop
            For k As Integer = 0 To Command.Parameters.Count - 1
                ' When the text has no ? placeholder, the given names stay and SqlClient binds
                ' parameters by name, whereas OLE DB binds them by position only.
                If n > 0 Then Command.Parameters(k).ParameterName = "@p" & (k + 1)
                ' The OLE DB provider stores a parameter given as Nothing as NULL.
                If Command.Parameters(k).Value Is Nothing Then Command.Parameters(k).Value = DBNull.Value
            Next
            Command.CommandText = sql.ToString()
            Command.Connection = Connection.Connection
            Return Command
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepared().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly Reader As SqlDataReader

        Friend Sub New(reader As SqlDataReader)
            Me.Reader = reader
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Reader(ordinal)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
