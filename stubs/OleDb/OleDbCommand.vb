' Stand-in for the OleDb provider's OleDbCommand (see OleDbConnection.vb): runs the program's
' Access SQL on the connection's SQLite file as written, but for Access's "delete * FROM", which
' SQLite spells "delete FROM".
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandText As String = ""

        Friend Function ToSqlite() As SqliteCommand
            Dim sql As String = Text.RegularExpressions.Regex.Replace(CommandText, "\bdelete\s+\*\s+from\b", "delete FROM", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return New SqliteCommand(sql, Connection.Sqlite)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
