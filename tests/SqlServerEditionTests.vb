Imports System.Data.SqlClient

Public Class SqlServerEditionTests

    Private Const MainDb As String = "mssql/SCHOOLPRO/Sp_dbv60sql.mdf"
    ''' <summary>
    ''' Each test instance writes its own backup file, so sets from other tests never mix into the
    ''' headers read below.
    ''' </summary>
    Private ReadOnly backupFile As String = "Test_" & Guid.NewGuid().ToString("N") & ".Bak"

    Public Sub New()
        SampleDb.MakeSqlServer()
    End Sub

    <Fact>
    Public Sub Ver6Run_BacksUpBothDatabasesThenDeletesTheFoundReservations()
        ' As FrmMain joins them: both backups into one file, then the three steps.
        Dim backUp As New ClsDBBackUp
        Assert.True(backUp.DB_BKUP("Sp_dbv60sql", backupFile))
        Assert.True(backUp.DB_BKUP("未返却図書60sql", backupFile))
        Dim yoyaku As New ClsYoyaku
        Dim results = {yoyaku.YoyakuUpDate("Sp_dbv60sql"), yoyaku.YoyakuJyosekiDel("Sp_dbv60sql"), yoyaku.YoyakuSeitoDel("Sp_dbv60sql")}

        ' The counts match the Access edition because both load the same seed.sql.
        Assert.Equal({2, 1, 1}, results.Select(Function(k) k.TaisyoCnt))
        Assert.Equal({2, 1, 1}, results.Select(Function(k) k.KekkaCnt))
        Assert.Equal({"成功", "成功", "成功"}, results.Select(Function(k) k.strKekka))
        Assert.Equal({"1|1001", "2|1002", "4|1003"}, SampleDb.Reservations(MainDb))
        Assert.Contains("2024/04/18" & vbTab & "2" & vbTab & "1999", IO.File.ReadAllText(results(2).LogExists))

        ' The backup file in C:\Backup holds the two databases as sets 1 and 2.
        Using cn As New SqlConnection(New ClsDB().GetServerConnection("Sp_dbv60sql"))
            cn.Open()
            Dim cmd As New SqlCommand("RESTORE HEADERONLY FROM DISK = @BackUpFile", cn)
            cmd.Parameters.AddWithValue("@BackUpFile", IO.Path.Combine("C:\Backup", backupFile))
            Dim sets As New DataTable
            Call New SqlDataAdapter(cmd).Fill(sets)
            Assert.Equal({"Sp_dbv60sql", "未返却図書60sql"}, sets.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("DatabaseName"))))
        End Using
    End Sub

    <Fact>
    Public Sub FailedBackup_StopsTheRunBeforeAnythingIsDeleted()
        ' Without this file the second backup fails. The run must then stop after that single
        ' message, before any step runs.
        IO.File.Delete("mssql/SCHOOLPRO/未返却図書60sql.mdf")

        Using dialogs As New Dialogs, frm As New FrmMain
            frm.Show()
            frm.CmdStart.PerformClick()

            Assert.Equal(1, dialogs.Texts.Count)
            Assert.StartsWith("未返却図書60sqlのバックアップに失敗しました。", dialogs.Texts(0))
        End Using
        ' All seven seed reservations are still there, so no step deleted anything.
        Assert.Equal(7, SampleDb.Reservations(MainDb).Count)
    End Sub

    <Fact>
    Public Sub StepWithAnSqlError_FailsAndWritesTheErrorLog()
        ' Without the student table the third step's query fails with an SQL error that names the
        ' table.
        SampleDb.Execute(MainDb, "DROP TABLE [Ｔ＿生徒]")

        Using dialogs As New Dialogs
            Dim kekka = New ClsYoyaku().YoyakuSeitoDel("Sp_dbv60sql")

            Assert.Equal("失敗", kekka.strKekka)
            Assert.Equal("", kekka.LogExists)
            Assert.Contains("Ｔ＿生徒", dialogs.Texts.Single())
            ' The error is shown in a box and written to the error log, while LogExists stays
            ' empty.
            Assert.Contains("Ｔ＿生徒", IO.File.ReadAllText(kekka.ErrLogExists))
        End Using
    End Sub

End Class
