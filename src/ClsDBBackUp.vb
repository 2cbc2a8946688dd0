Imports System.Data.SqlClient
''' <summary>
''' Backs a SQL Server database up into a file in C:\Backup. Each call appends a backup set, so the
''' main database becomes set 1 and the unreturned-books database set 2 of the same file.
''' </summary>
Public Class ClsDBBackUp
    'バックファイルの保存先
    Private strBackUpPath As String = "C:\Backup"
    Dim objDB As New ClsDB

    Public Function DB_BKUP(ByVal DBName As String, ByVal FileName As String) As Boolean
        Dim SqlCn As SqlConnection = Nothing
        Dim SqlCmd As SqlCommand = Nothing
        Try
            If Not IO.Directory.Exists(strBackUpPath) Then
                IO.Directory.CreateDirectory(strBackUpPath)
            End If

            SqlCn = New SqlConnection(objDB.GetServerConnection(DBName))
            SqlCn.Open()

            ' NOINIT appends the set to an existing file.
            SqlCmd = New SqlCommand("BACKUP DATABASE @DBName TO DISK = @BackUpFile WITH NOINIT", SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@DBName", DBName)
                .Parameters.AddWithValue("@BackUpFile", IO.Path.Combine(strBackUpPath, FileName))
                ' No time limit, as for the restore: a large database takes as long as it takes.
                .CommandTimeout = 0
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            MessageBox.Show(DBName & "のバックアップに失敗しました。" & ControlChars.CrLf & ex.Message & "ClsDBBackUp:DB_BKUP", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(DBName & "のバックアップ中にエラーが発生しました。 ClsDBBackUp:DB_BKUP", ex)
            Return False
        Finally
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If
            If SqlCn IsNot Nothing Then
                SqlCn.Dispose()
            End If
        End Try
        Return True
    End Function
End Class
