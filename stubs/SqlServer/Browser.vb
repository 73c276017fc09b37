' SQL Server Browser (SSRP) on 127.0.0.1 UDP 1434, for the named instance PAYROLL: a request for the
' instance (4, its name, 0) or for all instances (2 or 3) gets SVR_RESP (5, a ushort length, then
' "ServerName;...;tcp;<port>;;") naming this stand-in's TCP port. Only one process can hold 1434:
' when it is taken, the stand-in says so and serves TCP alone.

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Browser
    Public Const Instance As String = "PAYROLL"

    Sub Start(port As Integer)
        Dim udp As UdpClient
        Try
            udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Catch ex As SocketException
            Console.Error.WriteLine($"SQL Server Browser not started: cannot listen on 127.0.0.1:1434/udp: {ex.Message}")
            Return
        End Try
        Dim text = Encoding.ASCII.GetBytes($"ServerName;DBSERVER;InstanceName;{Instance};IsClustered;No;Version;15.0.2000.5;tcp;{port};;")
        Dim reply = New Byte() {5, CByte(text.Length And &HFF), CByte(text.Length >> 8)}.Concat(text).ToArray()
        Dim t As New Thread(Sub()
                                Do
                                    Try
                                        Dim from As IPEndPoint = Nothing
                                        Dim request = udp.Receive(from)
                                        Dim name = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                                        If request(0) = 2 OrElse request(0) = 3 OrElse (request(0) = 4 AndAlso name.Equals(Instance, StringComparison.OrdinalIgnoreCase)) Then
                                            udp.Send(reply, reply.Length, from)
                                        End If
                                    Catch ex As SocketException
                                    End Try
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
        Console.WriteLine($"SQL Server Browser on 127.0.0.1:1434/udp: instance {Instance} is tcp {port}")
    End Sub
End Module
