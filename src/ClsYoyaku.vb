Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Runs three checks on Ｔ＿予約. Each check counts the bad rows, logs them, deletes them, and reports
''' 成功 only if the deleted count equals the counted one. A DbName of "Sp_dbv50.mdb" takes the Access
''' path through objAccessDB. Any other name is a SQL Server database reached through objDB.
''' </summary>
Public Class ClsYoyaku

    ''' <summary>
    ''' Connections and commands are fields, so a SQL Server connection opened by one method is
    ''' reused by the next call.
    ''' </summary>
    Private SqlCn As New SqlClient.SqlConnection
    ''' <summary>
    ''' One command object serves every SQL Server step in all three methods. Each step resets its
    ''' Connection, CommandType and CommandText before it runs, so nothing from the previous
    ''' statement carries over.
    ''' </summary>
    Private SqlCmd As New SqlClient.SqlCommand
    ''' <summary>
    ''' Holds the most recent SQL Server reader in a field rather than a local, so each method's
    ''' Catch block can close a reader that an exception left open.
    ''' </summary>
    Dim sqlDR As SqlClient.SqlDataReader = Nothing
    ''' <summary>
    ''' Each Access step replaces this field with the result of objAccessDB.Open(). The instance
    ''' created here is only the starting value. The Catch blocks test it for Nothing because Open
    ''' can return Nothing.
    ''' </summary>
    Dim oConn As New System.Data.OleDb.OleDbConnection

    ''' <summary>
    ''' Shared by every Access step. The Is Nothing checks before each use create a new command only
    ''' when the field holds no object at all.
    ''' </summary>
    Dim oCommand As New OleDbCommand
    ''' <summary>
    ''' Last Access reader. It is kept as a field so the Catch blocks in YoyakuUpDate and
    ''' YoyakuJyosekiDel can close it.
    ''' </summary>
    Dim oDataReader As OleDbDataReader
    ''' <summary>
    ''' Used only to get the connection string from GetServerConnection(DbName), and only while
    ''' SqlCn is closed.
    ''' </summary>
    Dim objDB As New ClsDB
    ''' <summary>
    ''' Its Open() result decides the Access path. Nothing ends the method early. Any other result
    ''' becomes oConn for the next command.
    ''' </summary>
    Dim objAccessDB As New ClsAccessDB
    ''' <summary>
    ''' Removes reservations whose ID has no row in Ｔ＿図書.
    ''' </summary>
    Public Function YoyakuUpDate(ByVal DbName As String) As ClsKekka
        ' Count query. Its single CNT column becomes TaisyoCnt, the number the delete count is
        ' later compared with.
        Dim sqlSelect As String = ""
        Dim sqlDelete As String = ""
        ' Uses the same join and filter as sqlSelect but returns the columns to log, so the log
        ' lists the same rows that were counted.
        Dim SelectStrLog As String = ""
        ' Stays empty until the first logged row. That emptiness decides both when the header is
        ' written and whether anything is logged.
        Dim strLogWrite As String = ""

        Cursor.Current = Cursors.WaitCursor                 ' カーソルを砂時計にする

        'クラス初期化
        Dim objKekka As New ClsKekka
        ' All three methods report Ｔ＿予約 as the table, because every delete here targets that
        ' table.
        objKekka.TableName = "Ｔ＿予約"

        ' Access has no USE or dbo schema, so its queries name the tables directly.
        If DbName <> "Sp_dbv50.mdb" Then
            sqlSelect = ""
            ' Doubling ] keeps the name inside the brackets, so a]b becomes [a]]b]. USE also
            ' switches a reused connection, which still holds the database of the call that opened
            ' it.
            sqlSelect = sqlSelect + "USE [" + Replace(DbName, "]", "]]") + "] "
            ' A left join keeps each unmatched reservation exactly once, however many Ｔ＿図書 rows
            ' exist. For example, reservations with IDs 10, 11 and 12 against a Ｔ＿図書 holding only
            ' ID 10 give CNT 2.
            sqlSelect += "SELECT count(*) as CNT "
            sqlSelect += " FROM [dbo].[Ｔ＿予約] as A "
            sqlSelect += "left outer join [Ｔ＿図書] as B "
            sqlSelect += " on (A.ID = B.ID) "
            sqlSelect += " where B.ID is null  "

            ' The log query starts with the same USE, so it reads the same database as the count
            ' even over a reused connection.
            SelectStrLog = SelectStrLog + "USE [" + Replace(DbName, "]", "]]") + "] "
            SelectStrLog += "SELECT A.[予約日] as 予約日 "
            SelectStrLog += ",A.[ID] as ID "
            SelectStrLog += ",A.[生徒番号] as 生徒番号 "
            SelectStrLog += " FROM [dbo].[Ｔ＿予約] as A "
            SelectStrLog += "left outer join [Ｔ＿図書] as B "
            SelectStrLog += " on (A.ID = B.ID) "
            SelectStrLog += " where B.ID is null  "
        Else
            ' The Access queries carry no USE or schema prefix. They run against whatever file
            ' objAccessDB.Open connects to.
            sqlSelect = ""
            sqlSelect += "SELECT count(*) as CNT "
            sqlSelect += " FROM Ｔ＿予約 as A "
            sqlSelect += "left outer join Ｔ＿図書 as B "
            sqlSelect += " on (A.ID = B.ID) "
            sqlSelect += " where B.ID is null  "

            SelectStrLog = ""
            SelectStrLog += "SELECT A.[予約日] as 予約日 "
            SelectStrLog += ",A.[ID] as ID "
            SelectStrLog += ",A.[生徒番号] as 生徒番号 "
            SelectStrLog += " FROM [Ｔ＿予約] as A "
            SelectStrLog += "left outer join [Ｔ＿図書] as B "
            SelectStrLog += " on (A.ID = B.ID) "
            SelectStrLog += " where B.ID is null  "

        End If

        ' Any exception from opening, reading, logging or deleting is handled in the Catch below,
        ' which makes the result 失敗.
        Try

            If DbName = "Sp_dbv50.mdb" Then
                ' The Access connection comes from objAccessDB.Open. The delete step calls Open
                ' again rather than reusing this value.
                oConn = objAccessDB.Open()
                ' Without an Access connection the method returns before strKekka, the counts or
                ' the log are set.
                If oConn Is Nothing Then
                    Return objKekka
                End If

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                    ' The count query returns a single row, so one Read is enough.
                    oDataReader = .ExecuteReader()
                End With
                If oDataReader.Read Then

                    ' The reader value is an Object. The += relies on Visual Basic's implicit
                    ' conversion to TaisyoCnt's type.
                    objKekka.TaisyoCnt += oDataReader("CNT")

                End If
                ' The reader must be closed before the same command runs the log query on this
                ' connection.
                oDataReader.Close()

                'ログ書き込み用のデータ取得
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = SelectStrLog
                    oDataReader = .ExecuteReader()
                End With

                ' Each matching row becomes one tab-separated line under the header.
                While oDataReader.Read

                    ' The header is written only before the first row, so nothing is logged when
                    ' there are no matches.
                    If strLogWrite.Equals("") Then
                        strLogWrite = "Ｔ＿予約のIDがＴ＿図書のIDにないデータ" + vbCrLf
                        strLogWrite = strLogWrite + "予約日" + vbTab + "ID" + vbTab + "生徒番号" + vbCrLf
                    End If

                    ' ToString turns a DBNull column into an empty string, so a null value leaves
                    ' an empty field between the tabs rather than throwing.
                    strLogWrite = strLogWrite + oDataReader("予約日").ToString() + vbTab
                    strLogWrite = strLogWrite + oDataReader("ID").ToString() + vbTab
                    strLogWrite = strLogWrite + oDataReader("生徒番号").ToString() + vbCrLf

                End While

                oDataReader.Close()
                ' The rows are logged before the delete, so they stay on record even when the
                ' delete fails or removes a different number.
                If strLogWrite <> "" Then
                    'ログに書き出し
                    objKekka.LogExists = ClsLog.WriteTraceLog(strLogWrite, Nothing)
                End If

            Else

                ' The connection string is set only while the connection is closed. An open
                ' connection from an earlier call is kept as it is.
                If SqlCn.State = ConnectionState.Closed Then
                    ' オープン
                    SqlCn.ConnectionString = objDB.GetServerConnection(DbName)
                    SqlCn.Open()
                End If

                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                    ' The USE at the start of the batch switches the database before the count
                    ' runs on the shared connection.
                    sqlDR = .ExecuteReader
                End With

                If sqlDR.Read Then

                    objKekka.TaisyoCnt += sqlDR("CNT")

                End If
                ' Closed here because a SqlConnection without multiple active result sets allows
                ' only one open reader, and the log query needs the connection next.
                sqlDR.Close()


                'ログ書き込み用のデータ取得
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = SelectStrLog
                    sqlDR = .ExecuteReader
                End With


                While sqlDR.Read
                    If strLogWrite.Equals("") Then
                        strLogWrite = "Ｔ＿予約のIDがＴ＿図書のIDにないデータ" + vbCrLf
                        strLogWrite = strLogWrite + "予約日" + vbTab + vbTab + vbTab + "ID" + vbTab + "生徒番号" + vbCrLf
                    End If
                    strLogWrite = strLogWrite + sqlDR("予約日").ToString() + vbTab
                    strLogWrite = strLogWrite + sqlDR("ID").ToString() + vbTab
                    strLogWrite = strLogWrite + sqlDR("生徒番号").ToString() + vbCrLf
                End While

                ' The reader is closed before the delete reuses SqlCmd and SqlCn.
                sqlDR.Close()

                If strLogWrite <> "" Then
                    'ログに書き出し
                    objKekka.LogExists = ClsLog.WriteTraceLog(strLogWrite, Nothing)
                End If
            End If
            '結果が0の場合は、削除不要の為終了する。
            If objKekka.TaisyoCnt = 0 Then
                ' With nothing counted, the method returns 成功 at once. DelDetail and KekkaCnt are
                ' never set and no delete runs.
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            '削除の詳細
            objKekka.DelDetail = "予約の本が受入台帳にないデータ"

            ' The delete is built only when at least one row was counted.
            sqlDelete = ""
            If DbName <> "Sp_dbv50.mdb" Then
                sqlDelete = sqlDelete + "USE [" + Replace(DbName, "]", "]]") + "] "
                ' The subquery yields the orphan IDs, and IN removes every reservation carrying
                ' one of them. Because such an ID has no Ｔ＿図書 row, every reservation with that ID
                ' was counted too. Two orphans sharing ID 11 give a count of 2, and the delete
                ' also removes 2.
                sqlDelete += " delete FROM [dbo].[Ｔ＿予約] "
                ' A reservation with a null ID is counted by the select but never matches IN. Such
                ' a row stays, and the counts then differ.
                sqlDelete += " where [dbo].[Ｔ＿予約].ID in  "
                sqlDelete += " (SELECT A.ID "
                sqlDelete += "  FROM [dbo].[Ｔ＿予約] as A "
                sqlDelete += "  left outer join [Ｔ＿図書] as B "
                sqlDelete += "  on (A.ID = B.ID)"
                sqlDelete += "  where B.ID is null )"
            Else
                ' The Access branch uses the DELETE * FROM form, which Access SQL accepts. The
                ' filter is the same as in the SQL Server branch.
                sqlDelete += " delete * FROM [Ｔ＿予約] "
                sqlDelete += " where [Ｔ＿予約].ID in  "
                sqlDelete += " (SELECT A.ID "
                sqlDelete += "  FROM [Ｔ＿予約] as A "
                ' In Access SQL, left join means the same as the left outer join used in the count
                ' query.
                sqlDelete += "  left join [Ｔ＿図書] as B "
                sqlDelete += "  on (A.ID = B.ID)"
                sqlDelete += "  where B.ID is null)"
            End If


            If DbName = "Sp_dbv50.mdb" Then
                ' The delete gets its connection from a fresh objAccessDB.Open call, not from the
                ' one used for the count.
                oConn = objAccessDB.Open()

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If

                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    ' ExecuteNonQuery returns the number of affected rows, and that number is
                    ' added to KekkaCnt for the comparison below.
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With
            Else
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    ' Runs on the connection left open by the count. The USE in sqlDelete names
                    ' the database again.
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With


            End If


            ' Any difference between the counted and deleted rows, in either direction, gives 失敗
            ' and clears LogExists.
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                ' For example, 2 counted and 2 deleted gives 成功, and LogExists keeps the value
                ' from WriteTraceLog.
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
                objKekka.LogExists = ""
            End If

        Catch myException As Exception

            ' Errors are shown and written to the error log here instead of being thrown. The
            ' caller sees only strKekka 失敗 and ErrLogExists.
            MessageBox.Show(myException.Message + "YoyakuUpDate", "予約不整合データ削除処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ""

            ' ErrLogExists receives the return value of WriteErrTraceLog, so the caller can tell
            ' an error entry was written.
            objKekka.ErrLogExists = ClsLog.WriteErrTraceLog("予約不整合データ削除処理中にエラーが発生しました。", myException)

            ' From here the Catch releases the shared fields: it closes the reader, disposes the
            ' command and closes and disposes SqlCn, then does the same for the Access objects.
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If

            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If

            ' Close runs only on a connection that is not already closed. Dispose follows for the
            ' SqlConnection in every case.
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If

            SqlCn.Dispose()

            If oDataReader IsNot Nothing Then
                oDataReader.Close()
            End If

            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If

            ' oConn is tested for Nothing first, because objAccessDB.Open may have returned
            ' Nothing.
            If oConn IsNot Nothing AndAlso oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If

        End Try

        '関数値
        Return objKekka

    End Function

    ''' <summary>
    ''' Removes reservations whose 生徒番号 has no row in Ｔ＿生徒. The rows are read into a DataTable, so
    ''' the count is its row count.
    ''' </summary>
    Public Function YoyakuSeitoDel(ByVal DbName As String) As ClsKekka
        Dim sqlSelect As String = ""
        Dim sqlDelete As String = ""
        Dim strLogWrite As String = ""

        Cursor.Current = Cursors.WaitCursor                 ' カーソルを砂時計にする

        'クラス初期化
        Dim objKekka As New ClsKekka
        objKekka.TableName = "Ｔ＿予約"
        ' AppendLine ends each piece with a line break, so the clauses are separated by newlines
        ' rather than by the spaces used in the other methods.
        Dim sql_sb As New Text.StringBuilder

        If DbName <> "Sp_dbv50.mdb" Then
            ' Only the SQL Server query gets USE. In the same batch it precedes the SELECT, which
            ' then runs against that database.
            sql_sb.AppendLine("USE [" + Replace(DbName, "]", "]]") + "] ")
        End If

        ' Selects the logged columns rather than a count. TaisyoCnt comes from how many rows come
        ' back.
        sql_sb.AppendLine("SELECT Yoyaku.予約日,Yoyaku.ID,Yoyaku.生徒番号 ")
        sql_sb.AppendLine(" FROM [Ｔ＿予約] as Yoyaku ")
        sql_sb.AppendLine(" left join [Ｔ＿生徒] as Seito")
        sql_sb.AppendLine(" on (Yoyaku.生徒番号 = Seito.生徒番号) ")
        ' Seito.生徒番号 is null only for reservations that the join could not match to a student.
        sql_sb.AppendLine(" where Seito.生徒番号 is null")

        sqlSelect = sql_sb.ToString()

        ' The adapters are declared before Try so the Catch block can dispose whichever one was
        ' created.
        Dim da_Access As OleDbDataAdapter = Nothing
        Dim da_SqlServer As SqlDataAdapter = Nothing
        Dim dt As New DataTable

        Try

            If DbName = "Sp_dbv50.mdb" Then

                oConn = objAccessDB.Open()
                If oConn Is Nothing Then
                    Return objKekka
                End If

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                End With


                ' The adapter runs the prepared oCommand. Fill leaves an open connection open, and
                ' opens and closes one that is closed.
                da_Access = New OleDbDataAdapter(oCommand)
                da_Access.Fill(dt)      'DataTableに読み込む
                ' Disposed right after Fill. The rows stay in dt.
                da_Access.Dispose()

            Else
                If SqlCn.State = ConnectionState.Closed Then
                    ' オープン
                    SqlCn.ConnectionString = objDB.GetServerConnection(DbName)
                    SqlCn.Open()
                End If

                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                End With

                da_SqlServer = New SqlDataAdapter(SqlCmd)
                ' Fills the same dt as the Access branch, so the count and logging code below
                ' serves both databases.
                da_SqlServer.Fill(dt)       'DataTableに読み込む

                da_SqlServer.Dispose()

            End If


            ' For example, 4 returned rows make TaisyoCnt 4, and the delete below must also report
            ' 4.
            objKekka.TaisyoCnt += dt.Rows.Count

            ' With no rows the log stays empty, and the method returns 成功 below without deleting.
            If objKekka.TaisyoCnt > 0 Then
                ' strLogWrite is still empty when this branch is reached, so the header is always
                ' written when rows exist.
                If strLogWrite.Equals("") Then
                    strLogWrite = "予約テーブルの生徒番号が名簿テーブルに無いデータ" + vbCrLf
                    strLogWrite = strLogWrite + "予約日" + vbTab + "ID" + vbTab + "生徒番号" + vbCrLf
                End If

                ' Writes one log line per DataTable row, from index 0 to Count - 1.
                For i As Integer = 0 To dt.Rows.Count - 1

                    strLogWrite = strLogWrite + dt.Rows(i)("予約日").ToString() + vbTab
                    strLogWrite = strLogWrite + dt.Rows(i)("ID").ToString() + vbTab
                    strLogWrite = strLogWrite + dt.Rows(i)("生徒番号").ToString() + vbCrLf

                Next

                If strLogWrite <> "" Then
                    'ログに書き出し
                    objKekka.LogExists = ClsLog.WriteTraceLog(strLogWrite, Nothing)
                End If
            End If

            '結果が0の場合は、削除不要の為終了する。
            If objKekka.TaisyoCnt = 0 Then
                ' Nothing was counted, so no delete runs and KekkaCnt is left unset.
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            '削除の詳細
            objKekka.DelDetail = "予約の生徒番号が名簿に無いデータ"

            'SQL文
            Dim sql_sb2 As New Text.StringBuilder
            ' The delete is built in a second StringBuilder. Only the SQL Server form gets a USE
            ' line.
            If DbName <> "Sp_dbv50.mdb" Then
                sql_sb2.AppendLine("USE [" + Replace(DbName, "]", "]]") + "] ")
            End If
            ' No dbo prefix is used, so the same text runs on both Access and SQL Server.
            sql_sb2.AppendLine(" delete FROM [Ｔ＿予約] ")
            ' Matching by 生徒番号 deletes every reservation that carries a missing student number. A
            ' null 生徒番号 is found by the select but never matches IN, so that row is left and the
            ' result is 失敗.
            sql_sb2.AppendLine(" where [Ｔ＿予約].生徒番号 in")
            sql_sb2.AppendLine(" (SELECT Yoyaku.生徒番号 ")
            sql_sb2.AppendLine(" FROM [Ｔ＿予約] as Yoyaku")
            sql_sb2.AppendLine(" Left  join [Ｔ＿生徒] as Seito")
            sql_sb2.AppendLine(" on (Yoyaku.生徒番号 = Seito.生徒番号)")
            sql_sb2.AppendLine(" where Seito.生徒番号 is null )")

            ' ToString joins the appended lines into one command text.
            sqlDelete = sql_sb2.ToString

            If DbName = "Sp_dbv50.mdb" Then
                ' As in the other methods, the Access delete takes a new connection from
                ' objAccessDB.Open.
                oConn = objAccessDB.Open()

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If

                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    ' The affected row count goes into KekkaCnt for the comparison with dt's row
                    ' count.
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With
            Else
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With
            End If

            ' For example, 3 rows read and 3 deleted gives 成功. Any other deleted count gives 失敗.
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
                objKekka.LogExists = ""
            End If

        Catch myException As Exception

            ' The message names the method, so the dialog shows which of the three checks failed.
            MessageBox.Show(myException.Message + "YoyakuSeitoDel", "予約不整合データ削除処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ""
            objKekka.ErrLogExists = ClsLog.WriteErrTraceLog("予約不整合データ削除処理中にエラーが発生しました。", myException)

            ' This Catch also disposes whichever data adapter was created, before closing the
            ' connections.
            If Not (oCommand Is Nothing) Then
                oCommand.Dispose()
            End If

            If Not da_Access Is Nothing Then
                da_Access.Dispose()
            End If

            If oConn IsNot Nothing AndAlso Not (oConn.State = ConnectionState.Closed) Then
                oConn.Close()
            End If

            If Not (SqlCmd Is Nothing) Then
                SqlCmd.Dispose()
            End If

            If Not (da_SqlServer Is Nothing) Then
                da_SqlServer.Dispose()
            End If

            ' The shared SqlCn is closed only if still open. It is then disposed in every case.
            If Not (SqlCn.State = ConnectionState.Closed) Then
                SqlCn.Close()
            End If

            SqlCn.Dispose()

        End Try

        Return objKekka
    End Function

    ''' <summary>
    ''' Removes reservations for books in Ｔ＿図書 whose 除籍フラグ is 1. Any other flag value is left alone.
    ''' </summary>
    Public Function YoyakuJyosekiDel(ByVal DbName As String) As ClsKekka
        ' Count query. Its CNT becomes TaisyoCnt.
        Dim sqlSelect As String = ""
        Dim sqlDelete As String = ""
        ' Log query, listing 登録番号, 書名 and ID for each withdrawn book's reservation.
        Dim SelectStrLog As String = ""
        Dim strLogWrite As String = ""

        Cursor.Current = Cursors.WaitCursor                 ' カーソルを砂時計にする

        'クラス初期化
        Dim objKekka As New ClsKekka
        objKekka.TableName = "Ｔ＿予約"

        If DbName <> "Sp_dbv50.mdb" Then

            sqlSelect = ""
            sqlSelect = sqlSelect + "USE [" + Replace(DbName, "]", "]]") + "] "
            ' For example, book ID 7 flagged 1 with two reservations adds 2 to CNT.
            sqlSelect += "SELECT count(*) as CNT "
            ' The count is of joined Ｔ＿図書 and Ｔ＿予約 rows. This gives one row per reservation as
            ' long as each ID occurs once in Ｔ＿図書, and it must match the number of rows the delete
            ' removes.
            sqlSelect += " FROM [dbo].[Ｔ＿図書] as Tosyo "
            sqlSelect += "inner  join [Ｔ＿予約] as Yoyaku "
            sqlSelect += " on (Tosyo.ID = Yoyaku.ID) "
            sqlSelect += " where Tosyo.[除籍フラグ] = 1  "

            ' The log query uses the same USE and the same join and filter as the count, with
            ' Ｔ＿図書詳細 joined on top for 書名.
            SelectStrLog = SelectStrLog + "USE [" + Replace(DbName, "]", "]]") + "] "
            SelectStrLog += "SELECT  "
            SelectStrLog += " Tosyo.登録番号 as 登録番号  "
            SelectStrLog += " ,Syousai.書名 as 書名 "
            SelectStrLog += " ,Tosyo.ID as ID "
            SelectStrLog += " FROM [dbo].[Ｔ＿図書] as Tosyo "
            SelectStrLog += "inner  join [Ｔ＿予約] as Yoyaku "
            SelectStrLog += " on (Tosyo.ID = Yoyaku.ID) "
            ' The left join keeps a withdrawn book in the log even without a Ｔ＿図書詳細 row, and 書名 is
            ' then empty. There is one line per reservation, so a book reserved twice is listed
            ' twice.
            SelectStrLog += " left join [Ｔ＿図書詳細] as Syousai "
            SelectStrLog += " on (Tosyo.ID = Syousai.ID) "
            SelectStrLog += " where Tosyo.[除籍フラグ] = 1  "

        Else
            ' The Access count uses plain table names and the same inner join and flag test.
            sqlSelect = ""
            sqlSelect += "SELECT count(*) as CNT "
            sqlSelect += " FROM Ｔ＿図書 as Tosyo "
            sqlSelect += "inner  join Ｔ＿予約 as Yoyaku "
            sqlSelect += " on (Tosyo.ID = Yoyaku.ID) "
            sqlSelect += " where Tosyo.除籍フラグ = 1  "

            ' The Access log query is built with AppendLine, so its clauses are separated by line
            ' breaks.
            Dim sql_sbJyoseki = New Text.StringBuilder
            sql_sbJyoseki.AppendLine("SELECT ")
            sql_sbJyoseki.AppendLine(" Tosyo.登録番号 as 登録番号")
            sql_sbJyoseki.AppendLine(" ,Syousai.書名 as 書名")
            sql_sbJyoseki.AppendLine(" ,Tosyo.ID as ID")
            ' Access needs the parentheses around the first join when a query has more than one
            ' join.
            sql_sbJyoseki.AppendLine(" FROM (Ｔ＿図書 as Tosyo")
            sql_sbJyoseki.AppendLine(" inner  join Ｔ＿予約 as Yoyaku")
            sql_sbJyoseki.AppendLine(" on (Tosyo.ID = Yoyaku.ID))")
            sql_sbJyoseki.AppendLine(" left join Ｔ＿図書詳細 as Syousai")
            sql_sbJyoseki.AppendLine(" on (Tosyo.ID = Syousai.ID)")
            sql_sbJyoseki.AppendLine(" where Tosyo.除籍フラグ = 1")
            SelectStrLog = sql_sbJyoseki.ToString
        End If

        ' Failures anywhere below are caught, reported and turned into 失敗.
        Try
            If DbName = "Sp_dbv50.mdb" Then
                ' An Access connection that comes back as Nothing ends the method before any count
                ' or log is set.
                oConn = objAccessDB.Open()
                If oConn Is Nothing Then
                    Return objKekka
                End If

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                    oDataReader = .ExecuteReader()
                End With

                If oDataReader.Read Then
                    ' CNT is an Object. The += converts it implicitly to TaisyoCnt's type.
                    objKekka.TaisyoCnt += oDataReader("CNT")
                End If
                ' Closed before the same command runs the log query.
                oDataReader.Close()

                'ログ書き込み用のデータ取得
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = SelectStrLog
                    oDataReader = .ExecuteReader()
                End With

                ' Writes one tab-separated line per row, with the header before the first row
                ' only.
                While oDataReader.Read

                    If strLogWrite.Equals("") Then
                        strLogWrite = "Ｔ＿予約のIDがＴ＿図書のIDにあって除籍になっているデータ" + vbCrLf
                        strLogWrite = strLogWrite + "登録番号" + vbTab + "書名" + vbTab + "ID" + vbCrLf
                    End If

                    strLogWrite = strLogWrite + oDataReader("登録番号").ToString() + vbTab
                    strLogWrite = strLogWrite + oDataReader("書名").ToString() + vbTab
                    strLogWrite = strLogWrite + oDataReader("ID").ToString() + vbCrLf

                End While

                oDataReader.Close()
                If strLogWrite <> "" Then
                    'ログに書き出し
                    objKekka.LogExists = ClsLog.WriteTraceLog(strLogWrite, Nothing)
                End If
            Else
                ' The SQL Server branch opens SqlCn only when it is closed. Otherwise it uses the
                ' connection left open by an earlier call.
                If SqlCn.State = ConnectionState.Closed Then
                    ' オープン
                    SqlCn.ConnectionString = objDB.GetServerConnection(DbName)
                    SqlCn.Open()
                End If

                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlSelect
                    sqlDR = .ExecuteReader
                End With

                If sqlDR.Read Then

                    objKekka.TaisyoCnt += sqlDR("CNT")

                End If

                ' The count reader must be closed before the log query runs on the same
                ' connection.
                sqlDR.Close()

                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = SelectStrLog
                    sqlDR = .ExecuteReader
                End With

                While sqlDR.Read

                    If strLogWrite.Equals("") Then
                        strLogWrite = "Ｔ＿予約のIDがＴ＿図書のIDにあって除籍になっているデータ" + vbCrLf
                        strLogWrite = strLogWrite + "登録番号" + vbTab + "書名" + vbTab + "ID" + vbCrLf
                    End If

                    strLogWrite = strLogWrite + sqlDR("登録番号").ToString() + vbTab
                    strLogWrite = strLogWrite + sqlDR("書名").ToString() + vbTab
                    strLogWrite = strLogWrite + sqlDR("ID").ToString() + vbCrLf

                End While

                ' Closed before the delete runs on SqlCmd.
                sqlDR.Close()

                If strLogWrite <> "" Then
                    'ログに書き出し
                    objKekka.LogExists = ClsLog.WriteTraceLog(strLogWrite, Nothing)
                End If
            End If

            '結果が0の場合は、削除不要の為終了する。
            If objKekka.TaisyoCnt = 0 Then
                ' Nothing was counted, so the method returns 成功 without building or running a
                ' delete.
                objKekka.strKekka = "成功"
                Return objKekka
            End If

            '削除の詳細
            objKekka.DelDetail = "除籍になっているデータ"

            sqlDelete = ""
            If DbName <> "Sp_dbv50.mdb" Then
                sqlDelete = sqlDelete + "USE [" + Replace(DbName, "]", "]]") + "] "

                ' IN removes every reservation whose ID belongs to a withdrawn book. The inner
                ' join in the subquery returns only IDs that are reserved.
                sqlDelete += " delete FROM [dbo].[Ｔ＿予約] "
                sqlDelete += " where [dbo].[Ｔ＿予約].ID in  "
                sqlDelete += " (SELECT Tosyo.ID "
                sqlDelete += "  FROM [dbo].[Ｔ＿図書] as Tosyo "
                sqlDelete += "  inner  join [Ｔ＿予約] as Yoyaku "
                sqlDelete += "  on (Tosyo.ID = Yoyaku.ID)"
                sqlDelete += "  where Tosyo.除籍フラグ = 1 )"
            Else
                ' Unlike YoyakuUpDate, the Access delete here uses DELETE FROM without an
                ' asterisk. Access accepts both forms.
                sqlDelete += " delete  FROM [Ｔ＿予約] "
                sqlDelete += " where [Ｔ＿予約].ID in  "
                sqlDelete += " (SELECT Tosyo.ID "
                sqlDelete += "  FROM [Ｔ＿図書] as Tosyo "
                sqlDelete += "  inner join [Ｔ＿予約] as Yoyaku "
                sqlDelete += "  on (Tosyo.ID = Yoyaku.ID)"
                sqlDelete += "  where Tosyo.除籍フラグ = 1)"
            End If

            If DbName = "Sp_dbv50.mdb" Then
                oConn = objAccessDB.Open()

                If oCommand Is Nothing Then
                    oCommand = New OleDbCommand
                End If

                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    ' ExecuteNonQuery's affected row count becomes KekkaCnt.
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With
            Else
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sqlDelete
                    ' Runs on the still-open SqlCn. The USE at the start of the batch selects the
                    ' database.
                    objKekka.KekkaCnt += .ExecuteNonQuery()     '削除件数の取得
                End With
            End If


            ' For example, book ID 7 flagged 1 with 2 reservations counts 2 and deletes 2, giving
            ' 成功. If two flagged Ｔ＿図書 rows share ID 7, the count is 4 but the delete removes only
            ' 2, giving 失敗.
            If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                objKekka.strKekka = "成功"
            Else
                objKekka.strKekka = "失敗"
                objKekka.LogExists = ""
            End If

        Catch myException As Exception

            MessageBox.Show(myException.Message + "YoyakuJyosekiDel", "予約不整合データ削除処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            objKekka.LogExists = ""

            ' The error log result goes into ErrLogExists. LogExists was cleared just above.
            objKekka.ErrLogExists = ClsLog.WriteErrTraceLog("予約不整合データ削除処理中にエラーが発生しました。", myException)

            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If

            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If

            ' The shared SqlCn is closed if open and then disposed, the same cleanup as in the
            ' other two methods.
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If

            SqlCn.Dispose()

            If oDataReader IsNot Nothing Then
                oDataReader.Close()
            End If

            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If

            ' oConn is tested for Nothing before its State is read, because objAccessDB.Open can
            ' return Nothing.
            If oConn IsNot Nothing AndAlso oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If

        End Try

        '関数値
        Return objKekka

    End Function


End Class
