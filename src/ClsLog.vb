''' <summary>
''' Writes the deletion log and the error log into the Log folder beside the program. Each call
''' appends to the day's file and returns its full path, which FrmMain opens with notepad.exe.
''' </summary>
Public Class ClsLog
    'ログの保存先
    Private Shared ReadOnly LogPath As String = IO.Path.Combine(Application.StartupPath, "Log")

    '削除したデータのログ
    Public Shared Function WriteTraceLog(ByVal strMsg As String, ByVal ex As Exception) As String
        Return WriteLog("TraceLog_", strMsg, ex)
    End Function

    'エラーログ
    Public Shared Function WriteErrTraceLog(ByVal strMsg As String, ByVal ex As Exception) As String
        Return WriteLog("ErrTraceLog_", strMsg, ex)
    End Function

    Private Shared Function WriteLog(ByVal strPrefix As String, ByVal strMsg As String, ByVal ex As Exception) As String
        IO.Directory.CreateDirectory(LogPath)
        Dim strFile As String = IO.Path.Combine(LogPath, strPrefix & DateTime.Now.ToString("yyyyMMdd") & ".log")

        Dim strLog As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & ControlChars.CrLf & strMsg & ControlChars.CrLf
        If ex IsNot Nothing Then
            strLog = strLog & ex.ToString() & ControlChars.CrLf
        End If
        IO.File.AppendAllText(strFile, strLog)

        Return strFile
    End Function
End Class
