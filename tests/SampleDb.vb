Imports Mono.Data.Sqlite

''' <summary>
''' Makes and reads the SQLite sample databases of the stand-ins from the seeds in stubs/.
''' </summary>
Public Module SampleDb

    Public Sub Make(ByVal path As String, ByVal seed As String)
        IO.File.Delete(path)
        Execute(path, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, seed)))
    End Sub

    Public Sub Execute(ByVal path As String, ByVal sql As String)
        Using cn As New SqliteConnection("Data Source=" & path)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The reservations left, each as "ID|生徒番号", in file order.</summary>
    Public Function Reservations(ByVal path As String) As List(Of String)
        Dim rows As New List(Of String)
        Using cn As New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
            cn.Open()
            Using cmd As New SqliteCommand("SELECT [ID], [生徒番号] FROM [Ｔ＿予約]", cn), dr = cmd.ExecuteReader()
                While dr.Read()
                    rows.Add(dr(0).ToString() & "|" & dr(1).ToString())
                End While
            End Using
        End Using
        Return rows
    End Function

End Module
