' Stand-in for the OleDb provider's OleDbConnection and its Jet engine (Mono does not implement
' System.Data.OleDb). The .vbproj compiles the stubs/OleDb files into the program only when it is
' not built on Windows. The Data Source of the Jet connection string names a SQLite file, which
' Mono.Data.Sqlite opens; as with Jet, a missing file is not created but fails.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        Friend Sqlite As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then
                    Return ConnectionState.Closed
                End If
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Dim jet As New Common.DbConnectionStringBuilder()
            jet.ConnectionString = ConnectionString
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = CStr(jet("Data Source"))
            builder.FailIfMissing = True
            Sqlite = New SqliteConnection(builder.ConnectionString)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then
                Sqlite.Close()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
