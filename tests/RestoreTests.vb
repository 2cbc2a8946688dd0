Public Class RestoreTests

    Private Const MainDb As String = "mssql/SCHOOLPRO/Sp_dbv60sql.mdf"
    Private Const MihenkyakuDb As String = "mssql/SCHOOLPRO/未返却図書60sql.mdf"

    Public Sub New()
        SampleDb.MakeSqlServer()
        ' A reservation with a null ID is counted by the first check and never deleted: that step fails.
        SampleDb.Execute(MainDb, "INSERT INTO [Ｔ＿予約] VALUES ('2024/04/20', NULL, 1001)")
    End Sub

    ''' <summary>Runs a Ver6 run from FrmMain's start button; answer gets each message box's text.</summary>
    Private Function RunVer6(ByVal answer As Func(Of String, DialogResult)) As List(Of String)
        Using dialogs As New Dialogs(answer), frm As New FrmMain
            frm.Show()
            frm.CmdStart.PerformClick()
            ' PerformClick runs the whole run on the test thread, so the texts are complete when
            ' it returns. The list object is still readable after Dialogs is disposed.
            Return dialogs.Texts
        End Using
    End Function

    <Fact>
    Public Sub FailedRun_RestoresBothDatabasesFromTheBackup()
        Dim texts = RunVer6(Function(text)
                                ' A change to the unreturned-books database after its backup.
                                If text.Contains("バックアップから復元しますか") Then SampleDb.Execute(MihenkyakuDb, "DELETE FROM [Ｔ＿未返却図書]")
                                Return DialogResult.OK
                            End Function)

        Assert.Equal("予約不整合データ削除処理に失敗しました。", texts(0))
        Assert.StartsWith("データ復元が完了しました。", texts(2))
        ' Exactly three boxes appear: the failure message, the restore question and the restore
        ' result.
        Assert.Equal(3, texts.Count)
        ' The rows that the second and third steps deleted are back.
        Assert.Contains("3|1002", SampleDb.Reservations(MainDb))
        Assert.Contains("2|1999", SampleDb.Reservations(MainDb))
        Assert.Equal(2, SampleDb.Query(MihenkyakuDb, "SELECT * FROM [Ｔ＿未返却図書]").Count)
    End Sub

    <Fact>
    Public Sub FailedRun_Cancelled_TellsWhereTheBackupIs()
        Dim texts = RunVer6(Function(text) If(text.Contains("バックアップから復元しますか"), DialogResult.Cancel, DialogResult.OK))

        Assert.Contains("バックアップ保存先:C:\Backup" & vbCrLf & "バックアップファイル名:予約不整合データ削除処理前_SchoolProBkup_", texts(2))
        ' With Cancel nothing is restored, so the row deleted by the second step stays gone even
        ' though the first step failed.
        Assert.DoesNotContain("3|1002", SampleDb.Reservations(MainDb))
    End Sub

    <Fact>
    Public Sub FailedRun_WithTheBackupFileGone_RestoresNothing()
        Dim texts = RunVer6(Function(text)
                                If text.Contains("バックアップから復元しますか") Then
                                    ' Removing every file from the backup folder while the
                                    ' question is open leaves the restore with no file to read.
                                    For Each f In IO.Directory.GetFiles("C:\Backup")
                                        IO.File.Delete(f)
                                    Next
                                End If
                                Return DialogResult.OK
                            End Function)

        Assert.StartsWith("バックアップファイルが見つかりません。", texts(2))
        Assert.Equal(3, texts.Count)
        Assert.DoesNotContain("3|1002", SampleDb.Reservations(MainDb))
    End Sub

    <Fact>
    Public Sub Restore_RefusesABackupOfAnotherDatabase()
        ' A backup of the Ver5 SQL databases offered for the Ver6 ones.
        Dim file = "Test_" & Guid.NewGuid().ToString("N") & ".Bak"
        Dim backUp As New ClsDBBackUp
        ' The file is filled with backups of the Ver5 databases, not the Ver6 ones that the
        ' restore below is told to replace.
        Assert.True(backUp.DB_BKUP("Sp_dbv50sql", file))
        Assert.True(backUp.DB_BKUP("未返却図書sql", file))
        ' Deleting this row first gives a way to detect any restore: if the restore had gone
        ' through, the row would be back.
        SampleDb.Execute(MainDb, "DELETE FROM [Ｔ＿予約] WHERE [ID] = 3")

        Using dialogs As New Dialogs
            ' The mismatch is reported in exactly one box, Restore returns False, and the row
            ' stays deleted.
            Assert.False(New ClsRestore().Restore(IO.Path.Combine("C:\Backup", file), "Sp_dbv60sql", "未返却図書60sql"))
            Assert.Equal("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。", dialogs.Texts.Single())
        End Using
        Assert.DoesNotContain("3|1002", SampleDb.Reservations(MainDb))
    End Sub

    <Fact>
    Public Sub ProgressDialog_ShowsTheValueSetBeforeShow_AndDisposesAfterClose()
        Using prg As New ProgressBarControl
            ' A value set before Show must already be on the progress bar once the form is open.
            prg.ValuePercent = 40
            prg.Show()
            ' Single also proves that Show opened exactly one progress form.
            Dim frm = Application.OpenForms.OfType(Of FrmProgress)().Single()
            Assert.Equal(40, frm.ProgressBar.Value)
            prg.Close()
            ' Dispose comes after the dialog's thread has disposed the form.
            Assert.True(Threading.SpinWait.SpinUntil(Function() frm.IsDisposed, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub ProgressDialog_ThatCannotBeShown_GivesTheErrorToTheCaller()
        ' The value 0 lies below the minimum.
        Using prg As New ProgressBarControl
            prg.Minimum = 10
            ' The default value 0 lies below the new minimum, so Show throws on the caller's
            ' thread. No progress form is left open afterwards.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() prg.Show())
        End Using
        Assert.Empty(Application.OpenForms.OfType(Of FrmProgress)())
    End Sub

End Class
