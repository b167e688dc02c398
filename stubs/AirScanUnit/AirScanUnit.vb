' Stand-in for an AirScan unit (a device, not rebuilt): it announces itself by ARP once a second
' and prints each command that it is sent on TCP port 9008. It does not change its own address.
' Usage: AirScanUnit.exe [interface] [IP address] [MAC address]
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports PacketDotNet
Imports SharpPcap
Imports SharpPcap.LibPcap

Module AirScanUnit

    Sub Main(ByVal args As String())
        Dim interfaceName As String = If(args.Length > 0, args(0), "lo")
        Dim ip As IPAddress = IPAddress.Parse(If(args.Length > 1, args(1), "127.0.0.2"))
        Dim mac As PhysicalAddress = PhysicalAddress.Parse(If(args.Length > 2, args(2), "00:15:7B:00:00:01").Replace(":", "-"))

        Dim device As LibPcapLiveDevice = LibPcapLiveDeviceList.Instance(interfaceName)
        device.Open()
        Dim announcement As New EthernetPacket(mac, PhysicalAddress.Parse("FF-FF-FF-FF-FF-FF"), EthernetType.Arp) With {
            .PayloadPacket = New ArpPacket(ArpOperation.Request, PhysicalAddress.Parse("00-00-00-00-00-00"), ip, mac, ip)}
        Dim announcer As New Threading.Thread(
            Sub()
                Do
                    device.SendPacket(announcement)
                    Threading.Thread.Sleep(1000)
                Loop
            End Sub) With {.IsBackground = True}
        announcer.Start()

        Dim listener As New TcpListener(ip, 9008)
        listener.Start()
        Console.WriteLine("AirScan unit " & ip.ToString & " announcing on " & interfaceName & ", listening on port 9008")
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim command As New StringBuilder
                Dim b As Integer = stream.ReadByte()
                Do While b <> -1 AndAlso b <> 3
                    If b = 2 Then command.Clear() Else command.Append(ChrW(b))
                    b = stream.ReadByte()
                Loop
                Console.WriteLine(command.ToString)
            End Using
        Loop
    End Sub

End Module
