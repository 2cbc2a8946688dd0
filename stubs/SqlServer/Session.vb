' Part of the SQL Server stand-in (see Program.vb): one client connection, from PRELOGIN and
' LOGIN7 to its SQL batches and RPC calls of sp_executesql.
Friend Class Session
    Public ReadOnly Spid As Integer
    ' The session's current database ("master" until a USE or the login's database).
    Public Database As String = "master"
    Private LoginDatabase As String = "master"
    Private ReadOnly client As TcpClient
    Private ReadOnly instance As Instance
    Private ReadOnly tds As TdsConnection
    Private ReadOnly tokens As New TokenWriter

    Public Sub New(ByVal client As TcpClient, ByVal instance As Instance, ByVal spid As Integer)
        Me.client = client
        Me.instance = instance
        Me.Spid = spid
        tds = New TdsConnection(client.GetStream())
    End Sub

    ''' <summary>Ends the session: its connection is closed (KILL).</summary>
    Public Sub Kill()
        client.Close()
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte, status As Byte
            Do
                Dim body As Byte() = tds.Receive(type, status)
                If body Is Nothing Then Exit Do
                ' A connection taken again from the client's pool asks for a reset.
                If (status And &H18) <> 0 Then Database = LoginDatabase
                Select Case type
                    Case &H12
                        PreLogin()
                    Case &H10
                        If Not Login(body) Then Exit Do
                    Case 1
                        Dim headers As Integer = BitConverter.ToInt32(body, 0)
                        Dim sql As String = Encoding.Unicode.GetString(body, headers, body.Length - headers)
                        instance.Execute(Me, sql, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), tokens, False, tds)
                    Case 3
                        Rpc(body)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            client.Close()
            instance.Leave(Me)
        End Try
    End Sub

    ''' <summary>PRELOGIN: version, no encryption, instance accepted, no MARS.</summary>
    Private Sub PreLogin()
        Dim options As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF}
        Dim data As Byte() = {15, 0, 7, &HD0, 0, 0, 2, 0, 0}
        tds.Send(options.Concat(data).ToArray())
    End Sub

    ''' <summary>LOGIN7: user sa, with the login's database as the current one.</summary>
    Private Function Login(ByVal body As Byte()) As Boolean
        ' The password in LOGIN7 is never read, so sa logs in with any password, unlike on SQL
        ' Server.
        Dim user As String = LoginString(body, 40)
        Dim db As String = LoginString(body, 68)
        If db = "" Then db = "master"
        If Not String.Equals(user, "sa", StringComparison.OrdinalIgnoreCase) Then
            tokens.Message(&HAA, 18456, 14, "ユーザー '" & user & "' はログインできませんでした。", instance.ServerName)
        ElseIf Not instance.Exists(db) Then
            tokens.Message(&HAA, 4060, 11, "ログインで要求されたデータベース """ & db & """ を開けません。ログインに失敗しました。", instance.ServerName)
        Else
            Database = db
            LoginDatabase = db
            tokens.LoginAck()
            tokens.EnvChange(1, db, "master")
            tokens.EnvChangeCollation()
            tokens.EnvChange(4, CStr(TdsConnection.PacketSize), CStr(TdsConnection.PacketSize))
            tokens.Done(&HFD, 0, 0, 0)
            tds.Send(tokens.Take())
            Return True
        End If
        tokens.Done(&HFD, TokenWriter.DoneError, 0, 0)
        tds.Send(tokens.Take())
        Return False
    End Function

    Private Shared Function LoginString(ByVal body As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(body, BitConverter.ToUInt16(body, at), 2 * BitConverter.ToUInt16(body, at + 2))
    End Function

    ''' <summary>
    ''' An RPC call of sp_executesql: the statement, the parameter declarations, then the named
    ''' parameters (nvarchar).
    ''' </summary>
    Private Sub Rpc(ByVal body As Byte())
        Dim pos As Integer = BitConverter.ToInt32(body, 0)
        Dim procName As String
        Dim nameLength As Integer = BitConverter.ToUInt16(body, pos)
        pos += 2
        If nameLength = &HFFFF Then
            procName = If(BitConverter.ToUInt16(body, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(body, pos))
            pos += 2
        Else
            procName = Encoding.Unicode.GetString(body, pos, 2 * nameLength)
            pos += 2 * nameLength
        End If
        pos += 2

        Dim values As New List(Of KeyValuePair(Of String, String))
        Try
            While pos < body.Length
                Dim name As String = Encoding.Unicode.GetString(body, pos + 1, 2 * body(pos))
                pos += 1 + 2 * body(pos) + 1
                values.Add(New KeyValuePair(Of String, String)(name, ReadValue(body, pos)))
            End While
        Catch ex As NotSupportedException
            RpcError(8016, ex.Message)
            Return
        End Try

        ' Only sp_executesql can be called, and any other name gets error 2812; SQL Server runs
        ' any stored procedure by name.
        If Not String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count < 1 Then
            RpcError(2812, "ストアド プロシージャ '" & procName & "' が見つかりませんでした。")
            Return
        End If
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In values.Skip(2)
            parameters(p.Key) = p.Value
        Next
        instance.Execute(Me, values(0).Value, parameters, tokens, True, tds)
    End Sub

    ''' <summary>Answers an RPC call that cannot run with an error.</summary>
    Private Sub RpcError(ByVal number As Integer, ByVal text As String)
        tokens.Message(&HAA, number, 16, text, instance.ServerName)
        tokens.Done(&HFE, TokenWriter.DoneError, 0, 0)
        tds.Send(tokens.Take())
    End Sub

    ''' <summary>A parameter value of type nvarchar, nchar or nvarchar(max); Nothing for NULL.</summary>
    Private Shared Function ReadValue(ByVal body As Byte(), ByRef pos As Integer) As String
        Dim type As Byte = body(pos)
        ' Only nvarchar and nchar parameters are read here. Any other type, such as int or
        ' datetime, which SQL Server accepts, fails the call with error 8016.
        If type <> &HE7 AndAlso type <> &HEF Then
            Throw New NotSupportedException("パラメーターの型 0x" & type.ToString("X2") & " はこのサーバーでは扱えません。")
        End If
        Dim maxLength As Integer = BitConverter.ToUInt16(body, pos + 1)
        pos += 8
        If maxLength <> &HFFFF Then
            Dim length As Integer = BitConverter.ToUInt16(body, pos)
            pos += 2
            If length = &HFFFF Then Return Nothing
            pos += length
            Return Encoding.Unicode.GetString(body, pos - length, length)
        End If
        ' nvarchar(max): a total length, then chunks up to a chunk of length 0.
        Dim total As ULong = BitConverter.ToUInt64(body, pos)
        pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim text As New IO.MemoryStream
        Do
            Dim chunk As Integer = BitConverter.ToInt32(body, pos)
            pos += 4
            If chunk = 0 Then Exit Do
            text.Write(body, pos, chunk)
            pos += chunk
        Loop
        Return Encoding.Unicode.GetString(text.ToArray())
    End Function
End Class
