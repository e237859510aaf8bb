' Stand-in for System.Data.OleDb, which Mono does not implement: the calls ReturnReason makes, run on PostgreSQL through Npgsql.
Namespace OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As NpgsqlConnection

        ' Npgsql takes no provider, so the leading "Provider=...;" goes.
        Public Sub New(connectionString As String)
            Connection = New NpgsqlConnection(connectionString.Substring(connectionString.IndexOf(";") + 1))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Command As NpgsqlCommand
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New(sql As String, connection As OleDbConnection)
            ' Square brackets are stripped everywhere, string literals included, whereas the real
            ' OleDbCommand passes its text to the provider unchanged.
            Command = New NpgsqlCommand(sql.Replace("[", "").Replace("]", ""), connection.Connection)
        End Sub

        ' Each ? takes the next added value, sent untyped so PostgreSQL infers its type.
        Public Function ExecuteReader() As OleDbDataReader
            Dim parts = Command.CommandText.Split("?"c)
            Command.CommandText = parts(0)
            For i = 1 To parts.Length - 1
                Command.CommandText &= "@p" & i & parts(i)
                ' Every value is sent as text, whereas the real OleDbCommand sends each parameter
                ' with its own type.
                Command.Parameters.Add(New NpgsqlParameter("p" & i, NpgsqlDbType.Unknown) With {.Value = Convert.ToString(Parameters(i - 1))})
            Next
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Sub AddWithValue(name As String, value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As NpgsqlDataReader
        Public ReadOnly HasRows As Boolean

        Friend Sub New(reader As NpgsqlDataReader)
            Me.Reader = reader
            HasRows = reader.HasRows
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class
End Namespace
