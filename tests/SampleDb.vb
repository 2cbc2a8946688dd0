Imports Mono.Data.Sqlite

' The tests share the stand-in's databases and the open message boxes: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes and reads the SQLite sample databases of the stand-ins from the seeds in stubs/.
''' </summary>
Public Module SampleDb

    Public Sub Make(ByVal path As String, ByVal seed As String)
        IO.File.Delete(path)
        Execute(path, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, seed)))
    End Sub

    ''' <summary>
    ''' Fresh sample databases of the SQL Server stand-in, which runs in the tests' working folder.
    ''' </summary>
    Public Sub MakeSqlServer()
        For Each db In {"SCHOOLPRO/Sp_dbv60sql", "SQLEXPRESS/Sp_dbv50sql"}
            Make("mssql/" & db & ".mdf", "seed.sql")
        Next
        For Each db In {"SCHOOLPRO/未返却図書60sql", "SQLEXPRESS/未返却図書sql"}
            Make("mssql/" & db & ".mdf", "seed_mihenkyaku.sql")
        Next
    End Sub

    Public Sub Execute(ByVal path As String, ByVal sql As String)
        Using cn As New SqliteConnection("Data Source=" & path)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The rows of a query, each as its values joined with "|".</summary>
    Public Function Query(ByVal path As String, ByVal sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using cn As New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn), dr = cmd.ExecuteReader()
                While dr.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, dr.FieldCount).Select(Function(i) dr(i).ToString())))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The reservations left, each as "ID|生徒番号", in file order.</summary>
    Public Function Reservations(ByVal path As String) As List(Of String)
        Return Query(path, "SELECT [ID], [生徒番号] FROM [Ｔ＿予約]")
    End Function

End Module
