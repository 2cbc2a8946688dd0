''' <summary>
''' Removes inconsistent reservation data from a selected database set in three steps and shows each
''' step's outcome in a grid. On load, the form preselects a version radio button based on which
''' executable sits beside it, and it defines the grid's columns. The start button maps the checked
''' version to database names. It then either backs up both databases into one timestamped file or,
''' for Ver5通常版, asks the user to confirm a backup already exists. Next it calls three ClsYoyaku
''' methods in order and collects their ClsKekka results, which fill _dataTable for binding. Any 失敗
''' result leads to an offer to restore from the backup and to open the error log; otherwise the
''' deletion log is offered.
''' </summary>
Public Class FrmMain
    Private objYoyakuKekka As ClsKekka
    Private objYoyaku As ClsYoyaku

    'バックファイル名
    Private strBackUpFileName As String = ""
    'バックファイルの保存先
    Private strBackUpPath As String = "C:\Backup"

    ''' <summary>
    ''' Set in CmdStart_Click from the checked version and passed to the backup, to all three
    ''' processing calls and to Restore.
    ''' </summary>
    Private tosyoDBName As String = ""

    ''' <summary>
    ''' Second database, backed up into the same file and restored together with tosyoDBName; left
    ''' empty for Ver5通常版, which makes no backup.
    ''' </summary>
    Private mihenkyakuDBName As String = ""

    ''' <summary>
    ''' Cleared at the start of each run and overwritten in DG_DataSet with the LogExists value of
    ''' each failed result.
    ''' </summary>
    Dim ErrorLogPath As String = ""

    ''' <summary>
    ''' Holds the checked radio button's Text, which the If chain in CmdStart_Click compares with
    ''' exact labels, so changing a button's text breaks the version mapping.
    ''' </summary>
    Dim SchoolPROVersion As String = ""

    ''' <summary>
    ''' Columns are created once by DG_Init during Load and addressed by name in DG_DataSet and
    ''' DG_Style; only the rows are rebuilt on each run.
    ''' </summary>
    Private _dataTable As New DataTable()
    ''' <summary>
    ''' Results of the latest run in call order; the grid, the success check and both log viewers
    ''' read this list.
    ''' </summary>
    Private _objKekkaList As New List(Of ClsKekka)()

    ''' <summary>
    ''' Folder probed in Main_Load for the executables that decide the default version.
    ''' </summary>
    Private _AppPath As String = Application.StartupPath

    Private Sub CmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdClose.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Every control in GroupBox1 is cast to RadioButton, so only radio buttons may sit in that
    ''' group; the first checked one wins.
    ''' </summary>
    Private Sub CmdStart_Click(sender As Object, e As EventArgs) Handles CmdStart.Click

        '対象バージョンの判別
        For Each rdo As RadioButton In GroupBox1.Controls
            '選択されたラジオボタンを結果表示欄に保存
            If rdo.Checked = True Then
                ' If nothing is checked, the value from the previous run is kept.
                Me.SchoolPROVersion = rdo.Text
                Exit For
            End If
        Next

        '対象バージョンのDB設定
        If Me.SchoolPROVersion = "Ver6" Then
            tosyoDBName = "Sp_dbv60sql"
            mihenkyakuDBName = "未返却図書60sql"
        ElseIf Me.SchoolPROVersion = "Ver5SQL版" Then
            tosyoDBName = "Sp_dbv50sql"
            mihenkyakuDBName = "未返却図書sql"
        ElseIf Me.SchoolPROVersion = "Ver5通常版" Then
            tosyoDBName = "Sp_dbv50.mdb"
            mihenkyakuDBName = ""
        Else
            MessageBox.Show("該当システムが設定されていません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If


        'VER5通常版の時のみバックアップの選択をさせる
        If tosyoDBName = "Sp_dbv50.mdb" Then
            '----住民登録者基本データバックアップメッセージ
            Dim bkDialogRet As DialogResult
            ' The default button is Cancel, so pressing Enter aborts instead of starting without a
            ' confirmed backup.
            bkDialogRet = MessageBox.Show("処理前にバックアップを実行してください。" + ControlChars.CrLf + "既にバックアップを行っている場合は「OK]をクリックすると処理を開始します。開始してもよろしいですか？", "質問", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            'キャンセルされたとき
            If bkDialogRet = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
        Else
            '----カーソルを待機状態にする
            Cursor.Current = Cursors.WaitCursor
            Dim dt As DateTime = DateTime.Now
            ' The timestamp to the second keeps runs apart; a run at 14:05:09 ends the name with
            ' -140509.Bak.
            Me.strBackUpFileName = "予約不整合データ削除処理前_SchoolProBkup_" & dt.ToString("yyyyMMdd-HHmmss") & ".Bak"

            'バックアップ処理
            Dim DbBackUp As New ClsDBBackUp
            'バックアップ
            If DbBackUp.DB_BKUP(tosyoDBName, Me.strBackUpFileName) = False Then Me.Cursor = Cursors.Default : Exit Sub
            ' Both databases share one backup file name, which Restore later receives as a single
            ' path; a failed backup of either stops the run before any data changes.
            If DbBackUp.DB_BKUP(mihenkyakuDBName, Me.strBackUpFileName) = False Then Me.Cursor = Cursors.Default : Exit Sub
        End If
        'バックアップファイルパス
        Dim backUpFilePath As String = System.IO.Path.Combine(Me.strBackUpPath, Me.strBackUpFileName)

        'ログデータクリア
        ErrorLogPath = ""
        ' Cleared so that the success check and the log viewers see only this run's results.
        _objKekkaList.Clear()

        'オブジェクト生成
        Dim myProcess As New ClsYoyaku
        ' The three steps always run in this order on the same database, even when an earlier one
        ' fails; each adds its own result row.
        Dim ret_obj1 As ClsKekka = myProcess.YoyakuUpDate(tosyoDBName)
        _objKekkaList.Add(ret_obj1)
        Dim ret_obj2 As ClsKekka = myProcess.YoyakuJyosekiDel(tosyoDBName)
        _objKekkaList.Add(ret_obj2)
        Dim ret_obj3 As ClsKekka = myProcess.YoyakuSeitoDel(tosyoDBName)
        _objKekkaList.Add(ret_obj3)

        '処理結果表示
        _dataTable.Rows.Clear()
        ' Rows are cleared above, but the columns are kept for DG_DataSet to fill by name.
        DG_DataSet(_objKekkaList)


        'データグリッド表示
        DG_Display()


        ' Success means no result has strKekka exactly equal to 失敗; any other text counts as
        ' success.
        If _objKekkaList.Where(Function(x) x.strKekka = "失敗").Count = 0 Then

            Me.Cursor = Cursors.Default

            MessageBox.Show("正常に処理が終了しました。", "予約不整合データ削除", MessageBoxButtons.OK, MessageBoxIcon.Information)

            LogDisplay()

            Exit Sub
        End If

        Me.Cursor = Cursors.Default

        MessageBox.Show("予約不整合データ削除処理に失敗しました。", "予約不整合データ削除", MessageBoxButtons.OK, MessageBoxIcon.Error)

        ' No backup file exists for Ver5通常版, so the user is told to restore manually instead of
        ' being offered Restore.
        If tosyoDBName = "Sp_dbv50.mdb" Then  'バックアップを取らないver5通常版
            '復元処理へ
            '---失敗した処理がvar5通常版に含まれている時は戻せ
            MessageBox.Show("処理前にバックアップから一度処理前の情報に戻してください。", "案内", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ErrLogDisplay()

            Exit Sub
        End If

        Dim dialogRet As DialogResult
        dialogRet = MessageBox.Show("予約不整合データ削除に失敗した処理があります。" & ControlChars.CrLf & "バックアップから復元しますか？" _
                                    , "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

        '押されたボタンをチェック
        If dialogRet = Windows.Forms.DialogResult.OK Then
            'OKボタンがクリックされたとき
            '---復元処理へ
            Dim resRestore As Boolean = Restore(backUpFilePath, tosyoDBName, mihenkyakuDBName)
            ' When Restore returns False, this method shows no message of its own.
            If resRestore = True Then
                MessageBox.Show("データ復元が完了しました。エラーログを確認し問題解決後に再度実行してください。", "復元", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Cursor = Cursors.Default
            End If
        ElseIf dialogRet = Windows.Forms.DialogResult.Cancel Then
            'Cancelボタンがクリックされたとき 
            Me.Cursor = Cursors.Default
            ' Shows the folder and file name so the user can find the backup for a manual restore.
            MessageBox.Show("キャンセルが選択されました。このままでは再度実行する事ができません。" & ControlChars.CrLf & "手動でバックアップデータから復元処理を行ってください。" & ControlChars.CrLf & "エラーログを確認し問題解決後に再度実行してください。" & ControlChars.CrLf & "バックアップ保存先:" & strBackUpPath & ControlChars.CrLf & "バックアップファイル名:" & strBackUpFileName, "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' Reached after either dialog choice, including after a restore attempt.
        ErrLogDisplay()

    End Sub

    ''' <summary>
    ''' Called once from Main_Load; every column is a string because DG_DataSet stores the counts
    ''' already formatted.
    ''' </summary>
    Private Sub DG_Init()
        DGKekka.DataSource = Nothing
        DGKekka.Columns.Clear()

        _dataTable.Columns.Clear()
        _dataTable.Columns.Add("更新テーブル", Type.GetType("System.String"))
        _dataTable.Columns.Add("更新対象件数", Type.GetType("System.String"))
        _dataTable.Columns.Add("更新結果件数", Type.GetType("System.String"))
        _dataTable.Columns.Add("結果", Type.GetType("System.String"))
        _dataTable.Columns.Add("内容", Type.GetType("System.String"))

    End Sub

    '引数の結果を元にデータセット作成
    Private Sub DG_DataSet(ByVal objKekka As ClsKekka)

        ' Maps the same fields as the list overload. The format "{0:#,0}" adds group separators,
        ' so 12345 becomes "12,345" and 0 stays "0".
        Dim targetDataRow As DataRow = _dataTable.NewRow()

        targetDataRow("更新テーブル") = objKekka.TableName
        targetDataRow("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
        targetDataRow("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
        targetDataRow("結果") = objKekka.strKekka
        targetDataRow("内容") = objKekka.DelDetail

        Me._dataTable.Rows.Add(targetDataRow)
    End Sub
    'リストの結果を元にデータセット作成
    Private Sub DG_DataSet(ByVal objKekkaList As List(Of ClsKekka))
        ' The grid is unbound and its columns removed so that DG_Display builds the columns afresh
        ' before DG_Style sizes them.
        DGKekka.DataSource = Nothing
        DGKekka.Columns.Clear()

        For Each objKekka In objKekkaList

            Dim targetDataRow As DataRow = _dataTable.NewRow()

            targetDataRow("更新テーブル") = objKekka.TableName
            targetDataRow("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
            targetDataRow("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
            targetDataRow("結果") = objKekka.strKekka
            targetDataRow("内容") = objKekka.DelDetail

            Me._dataTable.Rows.Add(targetDataRow)
            '結果が失敗の場合ログのパスを保存する
            If objKekka.strKekka = "失敗" Then
                ' A later failure overwrites an earlier one, so the last failed result's value
                ' remains.
                ErrorLogPath = objKekka.LogExists
            End If
        Next

    End Sub

    Private Sub DG_Style()
        '----カラムサイズ[サイズ][表示位置]
        Dim clmNo As Integer = 0 'カラムのインデックス
        ' Widths go by position: the first column gets 150, the fifth 200 and the rest 100, which
        ' relies on the column order set in DG_Init.
        For Each c As DataGridViewColumn In DGKekka.Columns
            If clmNo = 0 Then
                c.Width = 150
            ElseIf clmNo = 4 Then
                c.Width = 200
            Else
                c.Width = 100
            End If
            clmNo = clmNo + 1
        Next

        'ヘッダを中央
        DGKekka.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        'セルを中央
        DGKekka.Columns("更新テーブル").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DGKekka.Columns("更新対象件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DGKekka.Columns("更新結果件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DGKekka.Columns("結果").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DGKekka.Columns("内容").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        '----スクロールバーで横に動く場合、フリーズするカラム数を設定
        DGKekka.Columns("更新テーブル").Frozen = True
        '----編集可否設定
        DGKekka.ReadOnly = True
        ' Hides the blank new-row line that a bound grid would otherwise show.
        DGKekka.AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Offers the error log only when some result has a non-empty ErrLogExists; called only after a
    ''' failed run.
    ''' </summary>
    Private Sub ErrLogDisplay()
        'エラーログが出力する通知
        If _objKekkaList.Where(Function(x) x.ErrLogExists <> "").Count > 0 Then
            If MessageBox.Show("処理に失敗しました。エラーログがあります。確認しますか？", "質問", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                '検索ファイルをエラーログのパスに置き換え
                Dim errLogName As String = ""
                ' Each existing file overwrites the previous match, so when several results have
                ' logs, only the last one in the list is opened.
                For Each objKekka In _objKekkaList.Where(Function(x) x.ErrLogExists <> "")
                    If IO.File.Exists(objKekka.ErrLogExists) Then
                        errLogName = objKekka.ErrLogExists
                    End If
                Next

                'パスが存在しない時メッセージ表示させて終わり
                If errLogName = "" Then
                    MessageBox.Show("ログファイルを見つける事ができませんでした。" & ControlChars.CrLf & "削除または移動された可能性があります。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim pi As New ProcessStartInfo()
                ' Opens the chosen log in Notepad, with the path given as the argument.
                pi.FileName = "notepad.exe"
                pi.Arguments = errLogName
                Process.Start(pi)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ErrLogDisplay, but over LogExists; called only after a fully successful run.
    ''' </summary>
    Private Sub LogDisplay()
        '削除したデータのログの通知
        If _objKekkaList.Where(Function(x) x.LogExists <> "").Count > 0 Then
            If MessageBox.Show("削除したデータのログがあります。確認しますか？", "質問", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                '検索ファイルをログのパスに置き換え
                Dim LogName As String = ""
                For Each objKekka In _objKekkaList.Where(Function(x) x.LogExists <> "")
                    If IO.File.Exists(objKekka.LogExists) Then
                        LogName = objKekka.LogExists
                    End If
                Next

                'パスが存在しない時メッセージ表示させて終わり
                If LogName = "" Then
                    MessageBox.Show("ログファイルを見つける事ができませんでした。" & ControlChars.CrLf & "削除または移動された可能性があります。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim pi As New ProcessStartInfo()
                pi.FileName = "notepad.exe"
                pi.Arguments = LogName
                Process.Start(pi)

            End If
        End If
    End Sub

    Private Sub getVersion()
        Dim asmVersion As String = Application.ProductVersion
        VersionLbl.Text = "Ver." & asmVersion
    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Inverts the designer settings rather than setting fixed values.
        Me.MaximizeBox = Not Me.MaximizeBox
        Me.MinimizeBox = Not Me.MinimizeBox

        'バージョン表示
        getVersion()

        '起動モジュールによってVERラジオボタンを設定
        If IO.File.Exists(_AppPath & "\prjSchoolPRO6.exe") = True Then
            'Ver6
            RadioVer6.Checked = True
        ElseIf IO.File.Exists(_AppPath & "\prjSchoolPRO_sql.exe") = True Then
            '5sql
            RadioVer5SQL.Checked = True
        ElseIf IO.File.Exists(_AppPath & "\prjSchoolPRO.exe") = True Then
            '5
            RadioVer5.Checked = True
        Else
            'フォルダ内にいずれも存在しない場合VER6にする
            RadioVer6.Checked = True
        End If

        DG_Init()

    End Sub

    ''' <summary>
    ''' Checks that the backup file exists, and returns False after a message if it does not;
    ''' otherwise it delegates to ClsRestore and returns that result unchanged.
    ''' </summary>
    Private Function Restore(ByVal strBackUpFile As String _
        , ByVal _DBName As String _
        , ByVal _mihenkyakuDBName As String) As Boolean

        Dim booRet As Boolean = True

        If IO.File.Exists(strBackUpFile) = False Then
            MessageBox.Show("バックアップファイルが見つかりません。復元処理を中止します。FrmMain:Restore", "メッセージテーブル更新処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '復元処理
        Dim CDBRestore As ClsRestore
        CDBRestore = New ClsRestore
        ' The form is handed to ClsRestore before the restore call.
        CDBRestore.ParentForm = Me

        '復元処理実行
        booRet = CDBRestore.Restore(strBackUpFile, _DBName, _mihenkyakuDBName)

        Return booRet

    End Function

    ''' <summary>
    ''' Binding has to come before DG_Style, since the columns exist only after DataSource is set.
    ''' </summary>
    Private Sub DG_Display()
        '読込データをデータセット
        'datagridに削除処理の実行結果を反映
        'データバインド
        DGKekka.DataSource = _dataTable

        'スタイル記述
        Call DG_Style()

    End Sub

End Class
