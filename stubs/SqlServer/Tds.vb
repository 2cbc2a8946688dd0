' Part of the SQL Server stand-in (see Program.vb): TDS packets, and the tokens of the server's
' answers.

''' <summary>
''' Reads the client's messages and sends the answers as TDS packets of at most 4096 bytes.
''' </summary>
Friend Class TdsConnection
    Public Const PacketSize As Integer = 4096
    Private ReadOnly stream As IO.Stream
    Private packetId As Byte = 1

    Public Sub New(ByVal stream As IO.Stream)
        Me.stream = stream
    End Sub

    ''' <summary>The next message (its packets joined), or Nothing when the client has gone.</summary>
    Public Function Receive(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New IO.MemoryStream
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExact(8)
            If header Is Nothing Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim part As Byte() = ReadExact(header(2) * 256 + header(3) - 8)
            If part Is Nothing Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer
            Try
                n = stream.Read(buffer, read, count - read)
            Catch ex As IO.IOException
                Return Nothing
            End Try
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends data as packets of a tabular result; the last one ends the message when final.</summary>
    Public Sub Send(ByVal data As Byte(), Optional ByVal final As Boolean = True, Optional ByVal type As Byte = 4)
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = CByte(If(last AndAlso final, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And 255)
            ' Header bytes 4 and 5 stay 0 in this stub; SQL Server puts the session's SPID there
            ' in the packets it sends.
            packet(6) = packetId
            packetId = CByte((packetId + 1) Mod 256)
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
        Loop Until offset >= data.Length
        stream.Flush()
    End Sub
End Class

''' <summary>
''' Builds the tokens of an answer: result sets, DONE, errors and messages, environment changes.
''' </summary>
Friend Class TokenWriter
    Public Const DoneMore As UShort = 1
    Public Const DoneError As UShort = 2
    Public Const DoneCount As UShort = &H10
    ' The collation sent with character columns: Japanese (LCID 0x411), case-insensitive.
    Private Shared ReadOnly Collation As Byte() = {&H11, &H4, &H10, 0, 0}

    Private ms As New IO.MemoryStream
    Private w As New IO.BinaryWriter(ms)

    Public Function Take() As Byte()
        Dim data As Byte() = ms.ToArray()
        ms = New IO.MemoryStream
        w = New IO.BinaryWriter(ms)
        Return data
    End Function

    Private Sub BVarChar(ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As UShort, ByVal curCmd As UShort, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(curCmd)
        w.Write(count)
    End Sub

    ''' <summary>An ERROR (0xAA) or INFO (0xAB) token.</summary>
    Public Sub Message(ByVal token As Byte, ByVal number As Integer, ByVal severity As Byte, ByVal text As String, ByVal server As String)
        Dim body As New IO.MemoryStream
        Dim b As New IO.BinaryWriter(body)
        b.Write(number)
        b.Write(CByte(1))
        b.Write(severity)
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.Write(CByte(server.Length))
        b.Write(Encoding.Unicode.GetBytes(server))
        b.Write(CByte(0))
        ' The state byte written above and this line number are always 1 in this stub; SQL Server
        ' sends the error's own state and the line of the batch that raised it.
        b.Write(1)
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    ''' <summary>ENVCHANGE of the database (type 1) or the packet size (type 4).</summary>
    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChangeCollation()
        w.Write(CByte(&HE3))
        w.Write(CUShort(8))
        w.Write(CByte(7))
        w.Write(CByte(5))
        ' The collation is always the same fixed value in this stub; SQL Server sends the
        ' collation of the database or of the column.
        w.Write(Collation)
        w.Write(CByte(0))
    End Sub

    ''' <summary>LOGINACK for TDS 7.4.</summary>
    Public Sub LoginAck()
        Dim name As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + 2 * name.Length))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
    End Sub

    Public Sub ReturnStatus(ByVal value As Integer)
        w.Write(CByte(&H79))
        w.Write(value)
    End Sub

    ''' <summary>
    ''' A result set: columns whose values are all integers go as bigint, reals as float, the rest
    ''' as nvarchar(4000).
    ''' </summary>
    Public Sub ResultSet(ByVal names As List(Of String), ByVal rows As List(Of Object()))
        ' Column types here are inferred from the row values, so an empty or all-null column goes
        ' as nvarchar; SQL Server sends each column's declared type instead.
        Dim types(names.Count - 1) As Byte
        For c As Integer = 0 To names.Count - 1
            Dim values = rows.Select(Function(r) r(c)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList()
            If values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                types(c) = &H26
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Double) Then
                types(c) = &H6D
            Else
                types(c) = &HE7
            End If
        Next

        w.Write(CByte(&H81))
        w.Write(CUShort(names.Count))
        For c As Integer = 0 To names.Count - 1
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(types(c))
            If types(c) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            BVarChar(names(c))
        Next

        For Each row In rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To names.Count - 1
                Dim v As Object = row(c)
                Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
                Select Case types(c)
                    Case &H26
                        w.Write(CByte(If(isNull, 0, 8)))
                        If Not isNull Then w.Write(CLng(v))
                    Case &H6D
                        w.Write(CByte(If(isNull, 0, 8)))
                        If Not isNull Then w.Write(CDbl(v))
                    Case Else
                        If isNull Then
                            w.Write(UShort.MaxValue)
                        Else
                            Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v))
                            w.Write(CUShort(bytes.Length))
                            w.Write(bytes)
                        End If
                End Select
            Next
        Next
    End Sub
End Class
