''' <summary>
''' Each test gets its own Access sample database, built from seed.sql under the name that
''' ClsAccessDB opens in the program's folder, and Dispose deletes it again. The tests call
''' ClsYoyaku's three deletion steps directly against that file. They check the counts each step
''' returns, the rows left behind and the tab-separated log. They also cover two failures: a row
''' that one step counts but never deletes, and an Access file that is missing.
''' </summary>
Public Class AccessEditionTests
    Implements IDisposable

    ' ClsAccessDB opens Sp_dbv50.mdb in the program's folder.
    Private ReadOnly mdb As String = IO.Path.Combine(Application.StartupPath, "Sp_dbv50.mdb")

    Public Sub New()
        SampleDb.Make(mdb, "seed.sql")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(mdb)
    End Sub

    <Fact>
    Public Sub Run_DeletesTheFoundReservationsAndLogsThem()
        ' The three steps in FrmMain's order.
        Dim yoyaku As New ClsYoyaku
        ' The array is filled left to right, so the steps run in this order and each one sees the
        ' rows that the previous steps deleted.
        Dim results = {yoyaku.YoyakuUpDate("Sp_dbv50.mdb"), yoyaku.YoyakuJyosekiDel("Sp_dbv50.mdb"), yoyaku.YoyakuSeitoDel("Sp_dbv50.mdb")}

        ' Four of the seven seed reservations are deleted (2 + 1 + 1), which leaves the three rows
        ' checked below.
        Assert.Equal({2, 1, 1}, results.Select(Function(k) k.TaisyoCnt))
        Assert.Equal({2, 1, 1}, results.Select(Function(k) k.KekkaCnt))
        Assert.Equal({"成功", "成功", "成功"}, results.Select(Function(k) k.strKekka))
        Assert.Equal({"予約の本が受入台帳にないデータ", "除籍になっているデータ", "予約の生徒番号が名簿に無いデータ"}, results.Select(Function(k) k.DelDetail))
        Assert.Equal({"1|1001", "2|1002", "4|1003"}, SampleDb.Reservations(mdb))

        ' The test expects the log path of the third step to hold the entries written by all three
        ' steps, not only its own.
        Dim log = IO.File.ReadAllText(results(2).LogExists)
        Assert.Contains("2024/04/15" & vbTab & "9" & vbTab & "1001", log)
        Assert.Contains("A0003" & vbTab & "こころ" & vbTab & "3", log)
        Assert.Contains("2024/04/18" & vbTab & "2" & vbTab & "1999", log)
    End Sub

    <Fact>
    Public Sub Step_WhoseDeletedCountDiffersFromTheCounted_Fails()
        ' A reservation with a null ID is counted by the first check and never deleted.
        SampleDb.Execute(mdb, "INSERT INTO [Ｔ＿予約] VALUES ('2024/04/20', NULL, 1001)")

        Dim kekka = New ClsYoyaku().YoyakuUpDate("Sp_dbv50.mdb")

        Assert.Equal(3, kekka.TaisyoCnt)
        Assert.Equal(2, kekka.KekkaCnt)
        Assert.Equal("失敗", kekka.strKekka)
        ' On a failed step the test expects LogExists to be empty rather than pointing at a log.
        Assert.Equal("", kekka.LogExists)
    End Sub

    <Fact>
    Public Sub MissingAccessFile_ShowsTheErrorAndLeavesTheStepUnfinished()
        ' Dispose deletes the file again afterwards, and File.Delete does not throw when the file
        ' is already gone.
        IO.File.Delete(mdb)

        Using dialogs As New Dialogs
            Dim kekka = New ClsYoyaku().YoyakuUpDate("Sp_dbv50.mdb")

            ' Dialogs closes the box with OK. The text ends with the class and method where the
            ' open failed, and the step returns before filling in any result or count.
            Assert.EndsWith("ClsAccessDB:Open", dialogs.Texts.Single())
            Assert.Equal("", kekka.strKekka)
            Assert.Equal(0, kekka.TaisyoCnt)
        End Using
    End Sub

End Class
