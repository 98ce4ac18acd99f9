' Stand-in for the System.Data.OleDb classes MineVia calls, with the Jet provider
' (Microsoft.Jet.OLEDB.4.0) behind them: Mono's OleDb is not implemented and Jet is Windows-only.
' Compiled into MineVia, so these types win over System.Data's. The work is handed to SQLite
' through Mono.Data.Sqlite: the Data Source of the connection string is read as a path on this
' machine, each "?" is bound by position, and readers are read whole at once, so that none holds
' anything open on the shared connection.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public ConnectionString As String
        Friend sqlite As SqliteConnection

        Public Sub Open()
            Dim source As String = ConnectionString.Substring(ConnectionString.IndexOf("Data Source=") + "Data Source=".Length)
            sqlite = New SqliteConnection("Data Source=" & source.Split(";"c)(0).Trim().Replace("\", "/"))
            sqlite.Open()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend values As New List(Of Object)

        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            values.Add(value)
        End Sub

        Public Sub Clear()
            values.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Public CommandText As String
        Public Connection As OleDbConnection
        Public ReadOnly Parameters As New OleDbParameterCollection

        ''' <summary>Runs the command on SQLite with the parameters bound by position.</summary>
        Private Function Execute(Of T)(ByVal run As Func(Of SqliteCommand, T)) As T
            SyncLock Connection
                Using command As New SqliteCommand(CommandText, Connection.sqlite)
                    For Each value As Object In Parameters.values
                        command.Parameters.Add(New SqliteParameter With {.Value = value})
                    Next
                    Return run(command)
                End Using
            End SyncLock
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Execute(Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar() As Object
            Return Execute(Function(c) c.ExecuteScalar())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return Execute(Function(c)
                               Dim result As New OleDbDataReader
                               Using reader As SqliteDataReader = c.ExecuteReader()
                                   While reader.Read()
                                       Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                                       For i As Integer = 0 To reader.FieldCount - 1
                                           row(reader.GetName(i)) = reader.GetValue(i)
                                       Next
                                       result.rows.Add(row)
                                   End While
                               End Using
                               Return result
                           End Function)
        End Function
    End Class

    Public Class OleDbDataReader
        Friend rows As New List(Of Dictionary(Of String, Object))
        Private current As Integer = -1

        Public ReadOnly Property HasRows As Boolean
            Get
                Return rows.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            current += 1
            Return current < rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return rows(current)(name)
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class
End Namespace
