' Stand-in for the OleDb provider's OleDbDataAdapter (see OleDbConnection.vb): fills a DataTable
' from the SQLite query of its command.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly selectCommand As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.selectCommand = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using adapter As New SqliteDataAdapter(selectCommand.ToSqlite())
                Return adapter.Fill(dataTable)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
