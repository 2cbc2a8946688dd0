' Restores two SQL Server databases, one after the other, from a single .bak file chosen by the
' user, using the sa account. Restore picks a local instance from the database names and reads the
' server name from sysservers. It then runs the same four steps for each database: read the
' target's current logical and physical file names, list the backup sets in the file with RESTORE
' HEADERONLY, confirm the target is among them, and run RESTORE DATABASE with MOVE clauses. The
' connection, command and reader live in shared fields, so each step reuses whatever connection
' the previous step left open. Progress comes from the server's STATS messages, which the
' InfoMessage handler parses into the progress window.
Imports System.Data.SqlClient
Public Class ClsRestore
    ''' <summary>
    ''' サーバー名
    ''' </summary>
    Private ServerName As String = ""
    ''' <summary>
    ''' インスタンス名
    ''' </summary>
    Private InstanceName As String = "SCHOOLPRO"
    ''' <summary>
    ''' bakフィルを判定するためのリストボックス
    ''' </summary>
    Private bakDBList As ArrayList = New ArrayList()
    ''' <summary>
    ''' データベース数：dbv60/未返却図書60の作成数
    ''' </summary>
    Private DBCnt As Integer = 0
    ''' <summary>
    ''' DBネーム
    ''' </summary>
    Dim strLogicalDataName As String = String.Empty
    ''' <summary>
    ''' These four names are filled by GetLogicalAndPhysicalName and read by CmdRestore as the MOVE
    ''' targets, so they always describe the database most recently looked up.
    ''' </summary>
    Dim strLogicalLogName As String = String.Empty
    Dim strPhysicalDataName As String = String.Empty
    Dim strPhysicalLogName As String = String.Empty
    ''' <summary>
    ''' Used only when DBCon finds a connection object that exists but is closed, to build its
    ''' connection string.
    ''' </summary>
    Dim objDB As New ClsDB()
    ''' <summary>
    ''' バックアップファイル
    ''' </summary>
    Private _strBackUpFile As String
    Private Property strBackUpFile() As String
        Get
            Return _strBackUpFile
        End Get
        Set(value As String)
            _strBackUpFile = value
        End Set
    End Property
    ''' <summary>
    ''' メインフォーム
    ''' </summary>
    Private prg As ProgressBarControl
    ''' <summary>
    ''' Passed as the owner when CmdRestore shows the progress window.
    ''' </summary>
    Private _ParentForm As FrmMain
    Public Property ParentForm() As FrmMain
        Get
            Return _ParentForm
        End Get
        Set(value As FrmMain)
            _ParentForm = value

        End Set
    End Property

    ''' <summary>
    ''' SqlCn stays open across steps until DBClose sets it to Nothing; the next DBCon call then
    ''' opens a fresh connection against ServerName.
    ''' </summary>
    Private SqlCn As SqlConnection
    Private SqlCmd As SqlCommand
    Private sqlDR As SqlDataReader = Nothing

    ''' <summary>
    ''' Returns False as soon as any stage fails. The second database is attempted only after the
    ''' first restores, so a failure on the second leaves the first already restored.
    ''' </summary>
    Public Function Restore(ByVal _strBackUpFile As String, ByVal DBName As String,
        ByVal MihenkyakuDBName As String) As Boolean
        Dim blnRET As Boolean = True
        strBackUpFile = _strBackUpFile
        Cursor.Current = Cursors.WaitCursor
        ' サーバー名、論理ファイル名、物理ファイルを取得

        If String.Compare(DBName, "Sp_dbv60sql", True) = 0 Or String.Compare(MihenkyakuDBName, "未返却図書60sql", True) = 0 Then
            InstanceName = "(local)\SCHOOLPRO"
        Else
            InstanceName = "(local)\SQLEXPRESS"
        End If

        ' The instance name here is only used for the first connection; server() then stores the
        ' name reported by sysservers in ServerName, and the later steps connect with that.
        If Not server(InstanceName, DBName) Then
            DBClose()
            blnRET = False
            Return blnRET
        End If

        If Not dbv60_Restore(DBName) Then
            DBClose()
            Cursor.Current = Cursors.Arrow
            Return False
        End If

        If Not Mihenkyaku_Restore(MihenkyakuDBName) Then
            DBClose()
            Cursor.Current = Cursors.Arrow
            Return False
        End If

        Cursor.Current = Cursors.Arrow
        Return blnRET
    End Function

    ''' <summary>
    ''' The step order matters: GetLogicalAndPhysicalName clears bakDBList, bakFileChk refills it,
    ''' and RestoreChk reads it, so moving a check earlier would leave the list empty and fail every
    ''' match.
    ''' </summary>
    Private Function dbv60_Restore(ByVal DBName As String) As Boolean
        Dim blnRET As Boolean = True

        ' 1.論理ファイル名と物理ファイル名を取得します
        If Not GetLogicalAndPhysicalName(DBName) Then
            blnRET = False
            Return blnRET
        End If

        ' 2.選択されたbakファイルの種類をチェックする
        If Not bakFileChk(DBName) Then
            blnRET = False
            Return blnRET
        End If

        ' 3.復元元と復元先の種類をチェックする
        If Not RestoreChk(DBName) Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            blnRET = False
            Return blnRET
        End If

        ' 4.実行(RESTORE DATABASE Sp_dbv60sql... )
        If Not CmdRestore(DBName) Then
            blnRET = False
        End If

        Return blnRET
    End Function

    ''' <summary>
    ''' Same pipeline as dbv60_Restore, run for the second database. Its first step opens a new
    ''' connection because CmdRestore closed the previous one.
    ''' </summary>
    Private Function Mihenkyaku_Restore(ByVal DBName As String) As Boolean
        Dim blnRET As Boolean = True

        ' 1.論理ファイル名と物理ファイル名を取得します
        If Not GetLogicalAndPhysicalName(DBName) Then
            blnRET = False
            Return blnRET
        End If

        ' 2.選択されたbakファイルの種類をチェックする
        If Not bakFileChk(DBName) Then
            blnRET = False
            Return blnRET
        End If

        ' 3.復元元と復元先の種類をチェックする
        If Not RestoreChk(DBName) Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            blnRET = False
            Return blnRET
        End If

        ' 4.実行(RESTORE DATABASE 未返却図書60sql... )
        If Not CmdRestore(DBName) Then
            blnRET = False
        End If

        Return blnRET
    End Function

    ''' <summary>
    ''' バックアップしたデータベースファイルを復元します
    ''' </summary>
    Private Function CmdRestore(ByVal DBName As String) As Boolean
        Dim blnRET As Boolean = True
        Dim strSQL As String
        Try
            prg = New ProgressBarControl()
            ' DB接続
            DBCon(ServerName, DBName)

            strSQL = "RESTORE DATABASE @DBName"
            strSQL = strSQL & " FROM  DISK = @BackUpFile"
            'dbv60と未返却図書60は一つのbakファイルにバックアップしている
            DBCnt = bakDBList.Count
            ' With one backup set the file is restored from set 1. With two, Sp_dbv60sql or
            ' Sp_dbv50sql takes set 1 and 未返却図書60sql or 未返却図書sql takes set 2, matching the order
            ' RESTORE HEADERONLY listed them. Any other count, or an unlisted name, adds no WITH
            ' clause.
            If DBCnt = 1 Then
                strSQL = strSQL & " WITH  FILE = 1,"
            ElseIf DBCnt = 2 Then
                If String.Compare(DBName, "Sp_dbv60sql", True) = 0 Or String.Compare(DBName, "Sp_dbv50sql", True) = 0 Then
                    strSQL = strSQL & " With  FILE = 1, "
                ElseIf String.Compare(DBName, "未返却図書60sql", True) = 0 Or String.Compare(DBName, "未返却図書sql", True) = 0 Then
                    strSQL = strSQL & " With  FILE = 2, "
                End If

            End If
            strSQL = strSQL & "  MOVE @LogicalDataName TO @PhysicalDataName,"
            strSQL = strSQL & "  MOVE @LogicalLogName TO @PhysicalLogName,"
            ' REPLACE lets the restore overwrite the existing database. STATS = 5 makes the server
            ' report progress every 5 percent, which drives the progress bar through
            ' SqlConnect_InfoMassage.
            strSQL = strSQL & "  NOUNLOAD,  REPLACE,  STATS = 5"


            ' データベースに他のユーザが接続されている場合、セッションを解放する

            Kill_User(SqlCn, DBName)

            ' With this flag set, server errors that would otherwise raise exceptions arrive as
            ' InfoMessage events instead. That way the progress messages and the failures both
            ' reach the same handler.
            SqlCn.FireInfoMessageEventOnUserErrors = True
            AddHandler SqlCn.InfoMessage, AddressOf SqlConnect_InfoMassage

            prg.Show(ParentForm)
            prg.SetMsg = DBName & "を復元しています"
            SqlCmd = New SqlCommand(strSQL, SqlCn)

            With SqlCmd
                .Parameters.AddWithValue("@DBName", DBName)
                .Parameters.AddWithValue("@BackUpFile", strBackUpFile)
                .Parameters.AddWithValue("@LogicalDataName", strLogicalDataName)
                .Parameters.AddWithValue("@PhysicalDataName", strPhysicalDataName)
                .Parameters.AddWithValue("@LogicalLogName", strLogicalLogName)
                .Parameters.AddWithValue("@PhysicalLogName", strPhysicalLogName)
                ' No time limit: a restore cut off part way would leave the database unusable.
                .CommandTimeout = 0
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            MessageBox.Show(DBName & "の復元処理に失敗しました。" & ControlChars.CrLf & ex.Message & "ClsRestore:CmdRestore", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(DBName & "の復元処理中にエラーが発生しました。 ClsRestore: CmdRestore", ex)
            blnRET = False
            Return blnRET
        Finally
            ' The connection is discarded after every restore attempt, success or failure, so the
            ' next DBCon builds a new one.
            DBReadClose()
            DBClose()
            If prg IsNot Nothing Then
                prg.Close()
            End If
        End Try
        Return blnRET
    End Function

    ''' <summary>
    ''' Finds every session attached to DBName through sysprocesses joined to sysdatabases, then
    ''' issues KILL for each spid. This lets RESTORE take exclusive use of the database.
    ''' </summary>
    Private Function Kill_User(ByVal SqlCn As SqlConnection,
                ByVal DBName As String) As Boolean

        Dim adsUser As New SqlDataAdapter
        Dim adsKill As New SqlDataAdapter
        Dim blnRET As Boolean = True

        Try
            ' 接続数確認
            Dim sql As String

            ' Matches by database name. If no session is attached, the table is empty and no KILL
            ' is sent.
            sql = "Select spid FROM master..sysprocesses, master..sysdatabases " & _
                  "WHERE master..sysprocesses.dbid = master..sysdatabases.dbid AND name = @DBName;"
            SqlCmd = New SqlCommand(sql, SqlCn)
            SqlCmd.Parameters.AddWithValue("@DBName", If(DBName, String.Empty))

            adsUser = New SqlDataAdapter
            adsUser.SelectCommand = SqlCmd
            Dim dtList As DataTable = New DataTable
            Dim i As Integer
            Dim sSQL As String

            adsUser.Fill(dtList)
            adsUser.Dispose()
            For i = 0 To dtList.Rows.Count - 1
                ' The spid comes from the server's own result column and is concatenated into the
                ' statement, because KILL takes a literal session id.
                sSQL = "KILL " & dtList.Rows(i).Item(0)
                SqlCmd = New SqlCommand(sSQL, SqlCn)
                ' 該当セッションを解放
                adsKill = New SqlDataAdapter
                adsKill.SelectCommand = SqlCmd
                Dim dtKillCnt As DataTable = New DataTable
                ' Fill is used only to execute the KILL; the resulting table is discarded.
                adsKill.Fill(dtKillCnt)
                adsKill.Dispose()
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:Kill_Use", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("DBセッションを解放中にエラーが発生しました。 ClsRestore:Kill_Use", ex)
            blnRET = False
            Return blnRET
        Finally
            If adsUser IsNot Nothing Then
                adsUser.Dispose()
            End If

            If adsKill IsNot Nothing Then
                adsKill.Dispose()
            End If

            ' This disposes the shared SqlCmd but leaves SqlCn open for CmdRestore.
            DBReadClose()
        End Try
        Return blnRET
    End Function

    ''' <summary>
    ''' 確認bakファイルの種類をチェックする
    ''' </summary>
    Private Function bakFileChk(ByVal _DBName As String) As Boolean
        Dim blnRET As Boolean = True
        Dim strSQL As String = String.Empty
        Try
            DBCon(ServerName, _DBName)
            ' Cleared here as well as in GetLogicalAndPhysicalName, so the list reflects only the
            ' file currently selected.
            bakDBList.Clear()
            ' RESTORE HEADERONLY returns one row per backup set in the file. For a file holding
            ' Sp_dbv60sql then 未返却図書60sql, the list becomes those two names in that order.
            strSQL = "RESTORE HEADERONLY"
            strSQL = strSQL & " FROM DISK = @BackUpFile"
            SqlCmd = New SqlCommand(strSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@BackUpFile", Trim(strBackUpFile))
                sqlDR = .ExecuteReader()
            End With

            ' DBName
            While (sqlDR.Read())
                bakDBList.Add(sqlDR("DatabaseName"))
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:bakFileChk", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("bakファイルの種類の判定中にエラーが発生しました。 ClsRestore:bakFileChk", ex)
            blnRET = False
            Return blnRET
        Finally
            DBReadClose()
        End Try
        Return blnRET
    End Function
    ''' <summary>
    ''' データベース論理ファイル名とデータベース物理ファイル名を取得します
    ''' </summary>
    Private Function GetLogicalAndPhysicalName(ByVal strDB As String) As Boolean
        Dim strSQL As String = String.Empty
        Dim blnRET As Boolean = True
        Try
            DBCon(ServerName, strDB)
            bakDBList.Clear()
            strLogicalDataName = String.Empty
            strPhysicalDataName = String.Empty
            strLogicalLogName = String.Empty
            strPhysicalLogName = String.Empty
            ' sys.master_files lists the files of the existing target database on the server. The
            ' restore therefore moves the backup's files onto the target's current paths.
            strSQL = "SELECT name, physical_name FROM sys.master_files"
            ' If the database does not exist, DB_ID returns NULL and no rows match.
            strSQL += " WHERE database_id = DB_ID(@DBName)"
            SqlCmd = New SqlCommand(strSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@DBName", If(strDB, String.Empty))
                sqlDR = .ExecuteReader()
            End With

            Dim i As Integer = 0

            ' DBName
            While (sqlDR.Read())
                ' The first row is taken as the data file, and each later row overwrites the log
                ' names, so with more than two files the last one is used as the log. With no
                ' rows, the fields stay empty.
                i = i + 1
                If i = 1 Then
                    strLogicalDataName = sqlDR("name")
                    strPhysicalDataName = sqlDR("physical_name")
                Else
                    strLogicalLogName = sqlDR("name")
                    strPhysicalLogName = sqlDR("physical_name")
                End If

            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:GetLogicalAndPhysicalName", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(strDB & "データベース論理ファイル名とデータベース物理ファイル名を取得中にエラーが発生しました。 ClsRestore:GetLogicalAndPhysicalName", ex)
            blnRET = False
            Return blnRET
        Finally
            DBReadClose()
        End Try
        Return blnRET
    End Function

    ''' <summary>
    ''' 3.復元元と復元先の種類をチェックする
    ''' </summary>
    Private Function RestoreChk(ByVal DBName As String) As Boolean
        ' The comparison is case-insensitive. An empty list, as after a failed bakFileChk or a
        ' file of other databases, always returns False.
        Dim blnRet As Boolean = False
        For Each bakDB As String In bakDBList
            If String.Compare(DBName, bakDB, True) = 0 Then
                blnRet = True
                Exit For
            End If
        Next

        Return blnRet

    End Function

#Region "プロセスの解放とプログレスバーコントロール"

    ''' <summary>
    ''' インフォメッセージの表示
    ''' </summary>
    Private Function SqlConnect_InfoMassage(ByVal sender As Object, ByVal e As SqlInfoMessageEventArgs) As Boolean

        ' Class is the error severity; values of 10 and below are informational messages such as
        ' the STATS percentages.
        Dim conInfo As SqlConnection = DirectCast(sender, SqlConnection)

        For Each msgErr As SqlError In e.Errors
            If msgErr.Class > 10 Then
                ' Turning the flag off first means later errors on this connection raise
                ' exceptions rather than more events.
                conInfo.FireInfoMessageEventOnUserErrors = False
                Dim objEx As New ApplicationException(msgErr.ToString)
                MessageBox.Show(objEx.Message & "ClsRestore:SqlConnect_InfoMassage", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ClsLog.WriteTraceLog("復元中に重大なエラーが発生しました。 ClsRestore:SqlConnect_InfoMassage", objEx)
                'データベースでエラーが発生した場合 Restore 実行前の状態へロールバックさせます。
                Throw objEx
            End If
        Next

        ' 「パーセント処理されました。」の前に書かれた数値を読み取り表示する
#Region "数値をプログレスバーに反映"
        Dim strInfo As String
        Dim indexstr As Integer
        Dim percent As Integer

        strInfo = e.Message
        ' Example: "45 パーセント処理されました。" gives indexstr 2, and Substring(0, 2) = "45", so the bar
        ' shows 45. An index of 0 or -1 means no number comes before the phrase. The first
        ' occurrence is taken, since Mono's SqlClient repeats the message's text in e.Message.
        indexstr = e.Message.IndexOf(" パーセント処理されました。")

        ' インフォメッセージにパーセント記述が無い時
        If indexstr < 1 Then
            Return True
        End If

        Try
            ' Relies on VB's implicit String-to-Integer conversion. A prefix that is not a number
            ' throws, and the handler returns False without moving the bar.
            percent = strInfo.Substring(0, indexstr)
        Catch ex As Exception
            Return False
        End Try

        If prg IsNot Nothing Then
            prg.ValuePercent = percent
        End If
#End Region
        Return True
    End Function

#End Region

#Region "DB接続処理（他クラス共通）"
    ''' <summary>
    ''' 「今接続しているデータベースに切り替え」
    ''' </summary>
    ''' <param name="_DBName">「選択データベース名称」</param>
    Private Sub DBCon(ByVal InstanceName As String, Optional ByVal _DBName As String = "")
        Dim ps As String = ""
        Dim strDB As String = ""
        ' The sa password depends on which instance is targeted; it comes from the settings.
        If InstanceName.Contains("SCHOOLPRO") Then
            ps = Configuration.ConfigurationManager.AppSettings("SA_PASSWORD_SCHOOLPRO")
        Else
            ps = Configuration.ConfigurationManager.AppSettings("SA_PASSWORD_SQLEXPRESS")
        End If

        ' A new connection is built only when none is held, with no database named in the string.
        ' A connection that is still open is reused unchanged whatever _DBName says.
        If SqlCn Is Nothing Then
            Dim conString As String = ""
            conString = "Data Source = " & InstanceName & ";User ID = sa;Password = " & ps & ";Connect Timeout=60;"
            SqlCn = New SqlConnection(conString)
            SqlCn.Open()
        End If

        ' An empty name defaults to Sp_dbv60sql, but strDB is used only in the closed-connection
        ' branch below.
        If _DBName = "" Then
            strDB = "Sp_dbv60sql"
        Else
            strDB = _DBName
        End If

        ' データベース切り替え
        If SqlCn.State = ConnectionState.Closed Then
            SqlCn.ConnectionString = objDB.GetServerConnection(strDB)
            SqlCn.Open()
        End If
    End Sub

    ''' <summary>
    ''' サーバー名の取得
    ''' </summary>
    Private Function server(ByVal str As String, ByVal _DBName As String) As Boolean
        Dim blnRET As Boolean = True
        Try
            DBCon(str, _DBName)
            ' Only rows whose srvproduct is 'SQL Server' are read. Among them, the last name
            ' containing SCHOOLPRO or SQLEXPRESS wins. If none match, ServerName keeps its earlier
            ' value and the function still returns True.
            SqlCmd = New SqlCommand("Select *  from sysservers  where srvproduct='SQL Server'", SqlCn)

            With SqlCmd
                sqlDR = .ExecuteReader()
            End With


            While (sqlDR.Read())
                If sqlDR("srvname").ToString.Contains("SCHOOLPRO") _
                 Or sqlDR("srvname").ToString.Contains("SQLEXPRESS") Then
                    ServerName = sqlDR("srvname").ToString()
                End If
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            blnRET = False
            Return blnRET
        Finally
            DBReadClose()
        End Try
        Return blnRET
    End Function
    ''' <summary>
    ''' DBクローズ
    ''' </summary>
    Private Sub DBReadClose()
        ' Reader クローズ＆破棄
        If sqlDR IsNot Nothing Then
            ' The fields are not set to Nothing, so later calls close and dispose the same objects
            ' again. The connection is left open on purpose for the next step.
            sqlDR.Close()
            sqlDR.Dispose()
        End If

        ' Command破棄
        If SqlCmd IsNot Nothing Then
            SqlCmd.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' DBクローズ
    ''' </summary>
    Private Sub DBClose()
        ' Connection破棄
        If SqlCn IsNot Nothing Then
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            SqlCn.Dispose()
            SqlCn = Nothing
        End If
    End Sub

#End Region
End Class
