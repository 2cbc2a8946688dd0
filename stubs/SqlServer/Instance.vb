' Part of the SQL Server stand-in (see Program.vb): one instance, its databases (SQLite files in its
' data folder), its sessions, and the statements it runs.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class Instance
    Public ReadOnly Name As String
    Public ReadOnly DataFolder As String
    Public Port As Integer
    Private ReadOnly sessions As New List(Of Session)
    Private nextSpid As Integer = 51
    Private Const Ident As String = "(\[(?:[^\]]|\]\])*\]|@\w+|N?'(?:[^']|'')*'|[^\s,;]+)"

    Public Sub New(ByVal name As String, ByVal dataFolder As String)
        Me.Name = name
        Me.DataFolder = dataFolder
        IO.Directory.CreateDirectory(dataFolder)
    End Sub

    ''' <summary>The name under which a client reaches this instance on this machine.</summary>
    Public ReadOnly Property ServerName As String
        Get
            Return "localhost\" & Name
        End Get
    End Property

    Public Sub Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        Dim accept As New Threading.Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim session As Session
                    SyncLock sessions
                        session = New Session(client, Me, nextSpid)
                        nextSpid += 1
                        sessions.Add(session)
                    End SyncLock
                    Dim t As New Threading.Thread(AddressOf session.Run)
                    t.IsBackground = True
                    t.Start()
                Loop
            End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Public Sub Leave(ByVal session As Session)
        SyncLock sessions
            sessions.Remove(session)
        End SyncLock
    End Sub

#Region "Databases"
    Private Function DataFile(ByVal db As String) As String
        Return IO.Path.Combine(DataFolder, db & ".mdf")
    End Function

    Public Function Exists(ByVal db As String) As Boolean
        Return String.Equals(db, "master", StringComparison.OrdinalIgnoreCase) OrElse IO.File.Exists(DataFile(db))
    End Function

    ''' <summary>The user databases, in the order of their dbid (5, 6, ...).</summary>
    Private Function Databases() As List(Of String)
        ' Database ids follow the alphabetical order of the files, so they shift when a database
        ' file is added or removed. SQL Server assigns a dbid when the database is created and
        ' keeps it.
        Return IO.Directory.GetFiles(DataFolder, "*.mdf").Select(Function(f) IO.Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>
    ''' The system views that the program reads (sysservers, sysdatabases, sysprocesses,
    ''' sys.master_files), made afresh in an in-memory SQLite database from the instance's state.
    ''' </summary>
    Private Function Catalog() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=:memory:")
        cn.Open()
        Dim run = Sub(sql As String, args As Object())
                      Using cmd As New SqliteCommand(sql, cn)
                          For i As Integer = 0 To args.Length - 1
                              cmd.Parameters.Add(New SqliteParameter("@p" & i, args(i)))
                          Next
                          cmd.ExecuteNonQuery()
                      End Using
                  End Sub
        run("CREATE TABLE sysservers (srvid INTEGER, srvname TEXT, srvproduct TEXT); CREATE TABLE sysdatabases (dbid INTEGER, name TEXT); CREATE TABLE sysprocesses (spid INTEGER, dbid INTEGER); CREATE TABLE master_files (database_id INTEGER, name TEXT, physical_name TEXT)", {})
        run("INSERT INTO sysservers VALUES (0, @p0, 'SQL Server')", {ServerName})
        ' Only master is listed among the system databases here; SQL Server also has tempdb, model
        ' and msdb, with ids 2 to 4.
        run("INSERT INTO sysdatabases VALUES (1, 'master')", {})
        Dim dbs = Databases()
        For i As Integer = 0 To dbs.Count - 1
            run("INSERT INTO sysdatabases VALUES (@p0, @p1)", {i + 5, dbs(i)})
            run("INSERT INTO master_files VALUES (@p0, @p1, @p2), (@p0, @p3, @p4)", {i + 5, dbs(i), DataFile(dbs(i)), dbs(i) & "_log", IO.Path.Combine(DataFolder, dbs(i) & "_log.ldf")})
        Next
        SyncLock sessions
            For Each s In sessions
                run("INSERT INTO sysprocesses SELECT @p0, dbid FROM sysdatabases WHERE name = @p1", {s.Spid, s.Database})
            Next
        End SyncLock
        Return cn
    End Function
#End Region

#Region "Statements"
    ''' <summary>
    ''' Runs a batch (or the statement of an RPC call) and sends the answer: USE switches the
    ''' session's database and the batch goes on; BACKUP, RESTORE and KILL are done here; any other
    ''' SQL runs on SQLite.
    ''' </summary>
    Public Sub Execute(ByVal session As Session, ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal tokens As TokenWriter, ByVal rpc As Boolean, ByVal tds As TdsConnection)
        Dim doneToken As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Try
            Dim usePattern As New Regex("^\s*USE\s+" & Ident & "\s*;?", RegexOptions.IgnoreCase)
            Dim use As Match = usePattern.Match(sql)
            While use.Success
                Dim db As String = Value(use.Groups(1).Value, parameters)
                If Not Exists(db) Then Throw New SqlError(911, "データベース '" & db & "' が存在しません。名前が正しく入力されていることを確認してください。")
                tokens.EnvChange(1, db, session.Database)
                session.Database = db
                tokens.Done(doneToken, TokenWriter.DoneMore, &HC9, 0)
                sql = sql.Substring(use.Length)
                use = usePattern.Match(sql)
            End While

            Dim m As Match
            m = Regex.Match(sql, "^\s*BACKUP\s+DATABASE\s+" & Ident & "\s+TO\s+DISK\s*=\s*" & Ident, RegexOptions.IgnoreCase)
            If m.Success Then
                Backup(Value(m.Groups(1).Value, parameters), Value(m.Groups(2).Value, parameters))
                tokens.Done(doneToken, TokenWriter.DoneMore, 0, 0)
            ElseIf Regex.IsMatch(sql, "^\s*RESTORE\s+HEADERONLY\b", RegexOptions.IgnoreCase) Then
                m = Regex.Match(sql, "\bDISK\s*=\s*" & Ident, RegexOptions.IgnoreCase)
                Dim sets = ReadBackup(Value(m.Groups(1).Value, parameters))
                ' SQL Server's RESTORE HEADERONLY returns many more columns for each set; only
                ' Position and DatabaseName are sent here.
                tokens.ResultSet(New List(Of String) From {"Position", "DatabaseName"}, sets.Select(Function(s, i) New Object() {CLng(i + 1), s.Database}).ToList())
                tokens.Done(doneToken, TokenWriter.DoneMore Or TokenWriter.DoneCount, &HC1, sets.Count)
            ElseIf Regex.IsMatch(sql, "^\s*RESTORE\s+DATABASE\b", RegexOptions.IgnoreCase) Then
                Restore(sql, parameters, tokens, tds)
                tokens.Done(doneToken, TokenWriter.DoneMore, 0, 0)
            ElseIf Regex.IsMatch(sql, "^\s*KILL\s+\d+\s*;?\s*$", RegexOptions.IgnoreCase) Then
                Kill(session, CInt(Regex.Match(sql, "\d+").Value))
                tokens.Done(doneToken, TokenWriter.DoneMore, 0, 0)
            ElseIf sql.Trim() <> "" Then
                RunSqlite(session, sql, parameters, tokens, doneToken)
            End If
        Catch ex As SqlError
            tokens.Message(&HAA, ex.Number, 16, ex.Message, ServerName)
            tokens.Done(doneToken, TokenWriter.DoneError Or TokenWriter.DoneMore, 0, 0)
        Catch ex As Exception
            Dim number As Integer = If(ex.Message.Contains("no such table"), 208, If(ex.Message.Contains("no such column"), 207, 50000))
            tokens.Message(&HAA, number, 16, ex.Message, ServerName)
            tokens.Done(doneToken, TokenWriter.DoneError Or TokenWriter.DoneMore, 0, 0)
        End Try

        If rpc Then
            tokens.ReturnStatus(0)
            tokens.Done(&HFE, 0, &HE0, 0)
        Else
            tokens.Done(&HFD, 0, 0, 0)
        End If
        tds.Send(tokens.Take())
    End Sub

    ''' <summary>A name, a string literal or a parameter, as its value.</summary>
    Private Shared Function Value(ByVal token As String, ByVal parameters As Dictionary(Of String, String)) As String
        If token.StartsWith("@") Then
            If Not parameters.ContainsKey(token) Then Throw New SqlError(137, "スカラー変数 """ & token & """ を宣言してください。")
            Return parameters(token)
        ElseIf token.StartsWith("[") Then
            Return token.Substring(1, token.Length - 2).Replace("]]", "]")
        ElseIf token.StartsWith("N'") Or token.StartsWith("'") Then
            Return token.Substring(token.IndexOf("'"c) + 1).TrimEnd("'"c).Replace("''", "'")
        End If
        Return token
    End Function

    ''' <summary>
    ''' T-SQL on SQLite: [dbo]. is the default schema, master.. and sys. name the catalog; queries of
    ''' the catalog run on it, all others on the session's database.
    ''' </summary>
    Private Sub RunSqlite(ByVal session As Session, ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal tokens As TokenWriter, ByVal doneToken As Byte)
        ' Apart from these prefixes and DB_ID(@name), the T-SQL goes to SQLite as written. Syntax
        ' that SQLite lacks therefore fails with error 208, 207 or 50000 instead of running as it
        ' would on SQL Server.
        sql = Regex.Replace(sql, "(\[dbo\]|\bdbo)\.|\bmaster\.\.|\bsys\.(?=master_files\b)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bDB_ID\s*\(\s*(@\w+)\s*\)", "(SELECT dbid FROM sysdatabases WHERE name = $1)", RegexOptions.IgnoreCase)

        Dim cn As SqliteConnection
        If Regex.IsMatch(sql, "\b(sysservers|sysdatabases|sysprocesses|master_files)\b", RegexOptions.IgnoreCase) Then
            cn = Catalog()
        ElseIf String.Equals(session.Database, "master", StringComparison.OrdinalIgnoreCase) Then
            ' In master only the catalog views above can be queried, and any other table gives
            ' error 208. SQL Server's master does hold other objects.
            Throw New SqlError(208, "オブジェクト名 'master' のテーブルはこのサーバーにはありません。")
        Else
            cn = New SqliteConnection("Data Source=" & DataFile(session.Database) & ";FailIfMissing=True")
            cn.Open()
        End If

        Try
            Using cmd As New SqliteCommand(sql, cn)
                For Each p In parameters
                    cmd.Parameters.Add(New SqliteParameter(p.Key, If(CObj(p.Value), DBNull.Value)))
                Next
                Using dr As SqliteDataReader = cmd.ExecuteReader()
                    If dr.FieldCount > 0 Then
                        Dim names As New List(Of String)
                        For i As Integer = 0 To dr.FieldCount - 1
                            names.Add(dr.GetName(i))
                        Next
                        Dim rows As New List(Of Object())
                        While dr.Read()
                            Dim row(dr.FieldCount - 1) As Object
                            dr.GetValues(row)
                            rows.Add(row)
                        End While
                        tokens.ResultSet(names, rows)
                        tokens.Done(doneToken, TokenWriter.DoneMore Or TokenWriter.DoneCount, &HC1, rows.Count)
                    Else
                        Dim verb As String = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
                        Dim curCmd As UShort = If(verb = "INSERT", &HC3US, If(verb = "UPDATE", &HC5US, If(verb = "DELETE", &HC4US, 0US)))
                        tokens.Done(doneToken, TokenWriter.DoneMore Or TokenWriter.DoneCount, curCmd, Math.Max(dr.RecordsAffected, 0))
                    End If
                End Using
            End Using
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>KILL n ends another session.</summary>
    Private Sub Kill(ByVal session As Session, ByVal spid As Integer)
        If spid = session.Spid Then Throw New SqlError(6104, "KILL を使用して自分のプロセスを強制終了することはできません。")
        Dim target As Session
        SyncLock sessions
            target = sessions.FirstOrDefault(Function(s) s.Spid = spid)
        End SyncLock
        If target Is Nothing Then Throw New SqlError(6106, "プロセス ID " & spid & " はアクティブなプロセス ID ではありません。")
        target.Kill()
        Leave(target)
    End Sub
#End Region

#Region "Backup and restore"
    ''' <summary>One backup set: the database's name, its logical file names and its content.</summary>
    Private Class BackupSet
        Public Database As String
        Public LogicalData As String
        Public LogicalLog As String
        Public Content As Byte()
    End Class

    ''' <summary>BACKUP DATABASE appends a set to the file.</summary>
    Private Sub Backup(ByVal db As String, ByVal file As String)
        If String.Equals(db, "master", StringComparison.OrdinalIgnoreCase) OrElse Not Exists(db) Then
            Throw New SqlError(911, "データベース '" & db & "' が存在しません。BACKUP DATABASE が異常終了しています。")
        End If
        Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(file))
        If Not IO.Directory.Exists(folder) Then
            Throw New SqlError(3201, "バックアップ デバイス '" & file & "' を開けません。BACKUP DATABASE が異常終了しています。")
        End If
        Dim content As Byte() = IO.File.ReadAllBytes(DataFile(db))
        ' Any WITH clause is ignored, so a set is appended even under WITH INIT or FORMAT, which
        ' make SQL Server overwrite the file.
        Using w As New IO.BinaryWriter(New IO.FileStream(file, IO.FileMode.Append))
            w.Write(db)
            w.Write(db)
            w.Write(db & "_log")
            w.Write(content.Length)
            w.Write(content)
        End Using
    End Sub

    Private Shared Function ReadBackup(ByVal file As String) As List(Of BackupSet)
        If Not IO.File.Exists(file) Then
            Throw New SqlError(3201, "バックアップ デバイス '" & file & "' を開けません。RESTORE が異常終了しています。")
        End If
        Dim sets As New List(Of BackupSet)
        Using r As New IO.BinaryReader(IO.File.OpenRead(file))
            While r.BaseStream.Position < r.BaseStream.Length
                Dim s As New BackupSet With {.Database = r.ReadString(), .LogicalData = r.ReadString(), .LogicalLog = r.ReadString()}
                s.Content = r.ReadBytes(r.ReadInt32())
                sets.Add(s)
            End While
        End Using
        Return sets
    End Function

    ''' <summary>
    ''' RESTORE DATABASE db FROM DISK = file WITH FILE = n, MOVE logical TO physical, ..., STATS = k:
    ''' replaces the database with set n, sending "k パーセント処理されました。" as it goes.
    ''' </summary>
    Private Sub Restore(ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal tokens As TokenWriter, ByVal tds As TdsConnection)
        Dim m As Match = Regex.Match(sql, "^\s*RESTORE\s+DATABASE\s+" & Ident & "\s+FROM\s+DISK\s*=\s*" & Ident, RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New SqlError(102, "RESTORE の構文が正しくありません。")
        Dim db As String = Value(m.Groups(1).Value, parameters)
        Dim sets = ReadBackup(Value(m.Groups(2).Value, parameters))
        Dim fileMatch As Match = Regex.Match(sql, "\bFILE\s*=\s*(\d+)", RegexOptions.IgnoreCase)
        Dim position As Integer = If(fileMatch.Success, CInt(fileMatch.Groups(1).Value), 1)
        If position < 1 OrElse position > sets.Count Then
            Throw New SqlError(4038, "ファイル番号 " & position & " のバックアップ セットが見つかりません。RESTORE DATABASE が異常終了しています。")
        End If
        Dim bak As BackupSet = sets(position - 1)

        Dim target As String = DataFile(db)
        ' A MOVE of the log file is accepted, but no log file is written, whereas SQL Server
        ' writes the log to the given path. A data MOVE to a path outside the data folder writes
        ' the file there, where Exists and the catalog never look, so the database does not appear
        ' restored.
        For Each move As Match In Regex.Matches(sql, "\bMOVE\s+" & Ident & "\s+TO\s+" & Ident, RegexOptions.IgnoreCase)
            Dim logical As String = Value(move.Groups(1).Value, parameters)
            If String.Equals(logical, bak.LogicalData, StringComparison.OrdinalIgnoreCase) Then
                target = Value(move.Groups(2).Value, parameters)
            ElseIf Not String.Equals(logical, bak.LogicalLog, StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(3234, "論理ファイル '" & logical & "' はデータベース '" & db & "' の一部ではありません。RESTORE DATABASE が異常終了しています。")
            End If
        Next

        SyncLock sessions
            If sessions.Any(Function(s) String.Equals(s.Database, db, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(3101, "データベースは使用中なので、排他アクセスを獲得できませんでした。RESTORE DATABASE が異常終了しています。")
            End If
        End SyncLock

        ' A bare WITH STATS sends no progress messages here, whereas SQL Server then reports every
        ' 10 percent.
        Dim statsMatch As Match = Regex.Match(sql, "\bSTATS\s*=\s*(\d+)", RegexOptions.IgnoreCase)
        Dim stats As Integer = If(statsMatch.Success, Math.Max(1, CInt(statsMatch.Groups(1).Value)), 100)
        Using f As New IO.FileStream(target, IO.FileMode.Create)
            Dim done As Integer = 0
            For percent As Integer = stats To 100 Step stats
                Dim upTo As Integer = CInt(CLng(bak.Content.Length) * percent \ 100)
                f.Write(bak.Content, done, upTo - done)
                done = upTo
                If statsMatch.Success Then
                    ' Each message reaches the client while the restore goes on.
                    tokens.Message(&HAB, 3211, 0, percent & " パーセント処理されました。", ServerName)
                    tds.Send(tokens.Take(), False)
                    Threading.Thread.Sleep(40)
                End If
            Next
            f.Write(bak.Content, done, bak.Content.Length - done)
        End Using
    End Sub
#End Region

End Class

''' <summary>A server error, sent to the client as an ERROR token.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
