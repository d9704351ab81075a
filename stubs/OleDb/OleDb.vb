' Stand-in for System.Data.OleDb as WriteUserlog uses it: a connection and a command with positional ? parameters, handed on to SQLite like the ADODB stand-in.
Imports System.Collections.Generic
Imports System.Data
Imports Mono.Data.Sqlite

Namespace OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String = ""
        Friend Db As SqliteConnection

        Public Sub Open()
            Db = ADODB.AccessSql.OpenDb(ConnectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Db Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Close()
            ' Close on a connection that is not open throws here because Db is Nothing, whereas
            ' OleDbConnection.Close on a closed connection does nothing.
            Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend Values As New List(Of Object)

        ''' <summary>The name is not used: OleDb binds parameters by position.</summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Sql As String
        Private ReadOnly Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Sql = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ADODB.AccessSql.CreateCommand(Connection.Db, Sql, Parameters.Values.ConvertAll(AddressOf ADODB.AccessSql.DbValue))
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
