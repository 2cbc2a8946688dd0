' Stand-in for the two local SQL Server instances that the program names, SCHOOLPRO and SQLEXPRESS.
' It answers the SQL Server Browser request on UDP 1434 of 127.0.0.1 with each instance's TCP
' port, speaks as much of TDS as Mono's SqlClient needs, and hands the SQL on to SQLite
' (Mono.Data.Sqlite): each database is the SQLite file <data folder>/<instance>/<name>.mdf.
' Usage: mono SqlServer.exe [data folder]   (default: mssql, in the working directory)
Module Program

    Public Sub Main(ByVal args As String())
        Dim root As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "mssql"))
        Dim instances As New Dictionary(Of String, Instance)(StringComparer.OrdinalIgnoreCase)
        For Each name In {"SCHOOLPRO", "SQLEXPRESS"}
            Dim inst As New Instance(name, IO.Path.Combine(root, name))
            inst.Start()
            instances.Add(name, inst)
            Console.WriteLine("{0} on 127.0.0.1:{1}, data in {2}", name, inst.Port, inst.DataFolder)
        Next
        Browse(instances)
    End Sub

    ''' <summary>
    ''' The SQL Server Browser: a request 0x04 followed by an instance name is answered with 0x05,
    ''' the length and "ServerName;...;InstanceName;...;tcp;port;;".
    ''' </summary>
    Private Sub Browse(ByVal instances As Dictionary(Of String, Instance))
        ' A plain socket: its bind fails while another browser holds the port.
        Using udp As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            udp.ExclusiveAddressUse = True
            udp.Bind(New IPEndPoint(IPAddress.Loopback, 1434))
            Dim buffer(1023) As Byte
            Do
                Dim client As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim request As Byte() = buffer.Take(udp.ReceiveFrom(buffer, client)).ToArray()
                If request.Length < 2 OrElse request(0) <> 4 Then Continue Do
                Dim name As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                Dim inst As Instance = Nothing
                If Not instances.TryGetValue(name, inst) Then Continue Do
                Dim text As Byte() = Encoding.ASCII.GetBytes(String.Format("ServerName;{0};InstanceName;{1};IsClustered;No;Version;15.0.2000.5;tcp;{2};;", Environment.MachineName, inst.Name, inst.Port))
                Dim answer As New List(Of Byte) From {5}
                answer.AddRange(BitConverter.GetBytes(CUShort(text.Length)))
                answer.AddRange(text)
                udp.SendTo(answer.ToArray(), client)
            Loop
        End Using
    End Sub

End Module
