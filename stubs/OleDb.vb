' Stand-in for the OleDb client classes, compiled in off Windows only: Mono does not implement
' OleDb and the Access database engine is a Windows part. It hands on to SQLite: a connection
' opens the file that its Data Source names and refuses a missing one; a command runs its SQL
' there. SQLite has no database password: User Id and Database Password are not checked.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder
            builder.ConnectionString = connectionString
            connection = New SqliteConnection("Data Source=" + CStr(builder("Data Source")) + ";FailIfMissing=True")
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return connection.State
            End Get
        End Property

        Public Sub Open()
            connection.Open()
        End Sub

        Public Sub Close()
            connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly commandText As String

        Public Property Connection As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.commandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteScalar() As Object
            Using command As New SqliteCommand(commandText, Connection.connection)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
