' Discovers devices on the local network by capturing ARP traffic on every local capture
' interface, and lets the user change a discovered device's IP address or subnet mask over TCP.
' Form1_Load starts a worker thread running Startup. That thread polls each interface in turn and
' passes each matching sender address to the UI thread through Invoke and UpdateNewIP. The only
' state shared between the worker and the UI thread is m_stop, guarded by m_sync and set when the
' form closes. The configuration buttons call SetIPMask, which encodes a bracketed command with
' MessageToBytes, sends it and then pings the unit.
Imports PcapDotNet.Core
Imports PcapDotNet.Packets
Imports PcapDotNet.Packets.Ethernet
Imports PcapDotNet.Packets.IpV4
Imports System.Net.Sockets
Imports System.IO.Ports

Imports System.Threading

Public Class Form1

    ''' <summary>
    ''' Holds each line already shown in RichTextBox1, including its "AirScan IP: " prefix, so
    ''' UpdateNewIP can drop repeats; UpdateNewIP touches it only on the UI thread.
    ''' </summary>
    Public IPlist As New List(Of String)
    Private m_sync As New Object
    ''' <summary>
    ''' Set by FormClosing and polled by the capture loop under m_sync. The capture thread is a
    ''' foreground thread, so without this flag the loop would keep the process alive after the form
    ''' closes.
    ''' </summary>
    Private m_stop As Boolean = False
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SyncLock m_sync
            m_stop = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' TCP port SetIPMask connects to on the unit, at the address typed as the old IP.
    ''' </summary>
    Private m_AirScanPort As Integer = 9008

    ''' <summary>
    ''' Lists interfaces to the console and starts the capture thread. With no interfaces it returns
    ''' before starting the thread, so no discovery runs.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim allDevices As IList(Of LivePacketDevice) = LivePacketDevice.AllLocalMachine

        If (allDevices.Count = 0) Then
            Console.WriteLine("No interfaces found! Make sure WinPcap is installed.")
            Return
        End If


        ' Print the list
        Dim i As Integer = 0
        While i <> allDevices.Count
            Dim device As LivePacketDevice = allDevices(i)
            Console.Write((i + 1) & ". " & device.Name)
            If device.Description IsNot Nothing Then
                Console.WriteLine(" (" & device.Description & ")")
            Else
                Console.WriteLine(" (No description available)")
            End If
            i += 1
        End While


        ' Startup blocks on packet reads, so it runs off the UI thread to keep the form
        ' responsive.
        Dim listenThread As New Threading.Thread(AddressOf Startup)

        listenThread.Start()


    End Sub


    Public Delegate Sub NewIP(ByVal NewIP As String)
    ''' <summary>
    ''' Reached through Invoke from the capture thread, so it runs on the UI thread where
    ''' RichTextBox1 may be touched. The same text arriving twice is appended only once.
    ''' </summary>
    Public Sub UpdateNewIP(ByVal NewIP As String)
        If Not IPlist.Contains(NewIP) Then
            IPlist.Add(NewIP)
            RichTextBox1.AppendText(NewIP & vbNewLine)
        End If
    End Sub

    ''' <summary>
    ''' Opens every interface and reads one packet from each in turn until m_stop is set, then
    ''' disposes all communicators. The device list is fetched again here rather than passed from
    ''' Form1_Load.
    ''' </summary>
    Private Sub Startup()

        Dim allDevices As IList(Of LivePacketDevice) = LivePacketDevice.AllLocalMachine

        If (allDevices.Count = 0) Then
            Console.WriteLine("No interfaces found! Make sure WinPcap is installed.")
            Return
        End If

        ' Print the list
        Dim listIndex As Integer = 0
        While listIndex <> allDevices.Count
            Dim device As LivePacketDevice = allDevices(listIndex)
            Console.Write((listIndex + 1) & ". " & device.Name)
            If device.Description IsNot Nothing Then
                Console.WriteLine(" (" & device.Description & ")")
            Else
                Console.WriteLine(" (No description available)")
            End If
            listIndex += 1
        End While

        Dim communicators(allDevices.Count - 1) As PacketCommunicator
        For i = 0 To allDevices.Count - 1
            Dim device As PacketDevice = allDevices(i)
            ' Captures up to 65536 bytes per packet in promiscuous mode with a 1000 ms read
            ' timeout, which bounds how long ReceivePacket blocks on a quiet interface. The "arp"
            ' filter keeps other traffic out of the loop.
            communicators(i) = device.Open(65536, PacketDeviceOpenAttributes.Promiscuous, 1000)
            communicators(i).SetFilter("arp")
        Next

        Dim starttime As Date = Now

        Do

            ' The stop flag is only checked once a second has passed since the loop began;
            ' starttime is never reset, so from then on it is checked every pass. Each quiet
            ' interface can block for its full timeout, so with three idle interfaces one pass,
            ' and the reaction to closing, can take about three seconds.
            If Now > starttime.AddSeconds(1) Then
                SyncLock m_sync
                    If m_stop Then
                        Exit Do
                    End If
                End SyncLock
            End If

            For i = 0 To allDevices.Count - 1

                Dim receivedPacket As Packet = Nothing
                Select Case communicators(i).ReceivePacket(receivedPacket)
                    Case PacketCommunicatorReceiveResult.Timeout
                        ' Timeout elapsed
                    Case PacketCommunicatorReceiveResult.Ok
                        ' Only ARP frames whose source MAC text contains this sequence are
                        ' reported. The sender protocol address in the ARP payload is taken as the
                        ' unit's IP.
                        If receivedPacket.Ethernet.Source.ToString.Contains("00:15:7B") Then
                            Console.WriteLine("AirScan IP: " & receivedPacket.Ethernet.Arp.SenderProtocolIpV4Address.ToString)
                            'spaceport arp protocol received from IP. (comes from pinging SP with a GW option with the PC's IP address)
                            Try

                                'make sure the GUI is updated from the UI thread for thread safety
                                Dim args(0 To 0) As Object
                                args(0) = "AirScan IP: " & receivedPacket.Ethernet.Arp.SenderProtocolIpV4Address.ToString
                                ' Invoke blocks this thread until UpdateNewIP has run on the UI
                                ' thread. Any exception it raises is swallowed, so one failed
                                ' update does not end the capture loop.
                                Invoke(New NewIP(AddressOf UpdateNewIP), args)

                            Catch ex As Exception

                            End Try

                        End If
                End Select


            Next


        Loop

        ' Reached only after Exit Do, releasing each capture handle opened above.
        For i = 0 To allDevices.Count - 1
            communicators(i).Dispose()
        Next

    End Sub

    ' Callback function invoked by Pcap.Net for every incoming packet
    Private Shared Sub PacketHandler(ByVal pkt As Packet)
        ' The hh specifier gives a 12-hour clock with no AM/PM marker.
        Console.WriteLine(pkt.Timestamp.ToString("yyyy-MM-dd hh:mm:ss.fff") & " length:" & pkt.Length)
        Dim ip As IpV4Datagram = pkt.Ethernet.IpV4
        Console.WriteLine("Source: " & ip.Source.ToString & "  Mac:" & pkt.Ethernet.Source.ToString)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Closing raises FormClosing, which sets m_stop and lets the capture thread finish.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends one command to the unit at oldIP. With Mask False it sets the IP to NewValue,
    ''' otherwise the subnet mask. A connection failure is reported in a message box and ends the
    ''' method, and the unit's reply, if any, is never read.
    ''' </summary>
    Private Sub SetIPMask(ByVal oldIP As String, ByVal NewValue As String, ByVal Mask As Boolean)

        Dim tcpclnt As New TcpClient

        Dim wh As Threading.WaitHandle = Nothing
        Try
            ' BeginConnect plus WaitOne puts a 5 second limit on the connect. On timeout the
            ' client is closed and a TimeoutException is thrown so the same catch reports the
            ' failure. EndConnect rethrows errors such as a refused connection into that catch.
            Dim conResult = tcpclnt.BeginConnect(oldIP, m_AirScanPort, Nothing, Nothing)
            'wait 5 seconds for connect
            wh = conResult.AsyncWaitHandle
            If Not conResult.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(5), False) Then
                tcpclnt.Close()
                Throw New TimeoutException()
            Else
                tcpclnt.EndConnect(conResult)
            End If
        Catch ex As Exception
            tcpclnt.Close()
            MessageBox.Show("Connection Failed." & vbNewLine & "Check IP or power cycle the unit", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            ' The wait handle is closed on every path, including the early Return from the catch.
            If wh IsNot Nothing Then wh.Close()
        End Try

        Dim tcpstream As NetworkStream = Nothing

        Dim IPMaskConfirmed As Boolean = False
        Dim bytestring() As Byte
        If Mask = False Then
            ' For example, NewValue "X" gives the byte 2, then the ASCII of "SP IP X", then 3.
            bytestring = MessageToBytes("[STX]SP IP " & NewValue & "[ETX]")
        Else
            bytestring = MessageToBytes("[STX]SP SNM " & NewValue & "[ETX]")
        End If
        Try
            tcpstream = tcpclnt.GetStream()
            tcpstream.Write(bytestring, 0, bytestring.Length)
            ' True means the write completed, not that the unit accepted the value.
            IPMaskConfirmed = True
        Catch ex As Exception
            MessageBox.Show("Connection Failed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        tcpclnt.Close()

        If IPMaskConfirmed Then
            'Do ping to confirm change (a new mask leaves the unit at its old IP)
            Dim pinger As New System.Net.NetworkInformation.Ping
            ' After an IP change the unit is pinged at its new address, and after a mask change at
            ' the old one. The reply is not checked. A Send failure such as an unresolvable host
            ' propagates to the calling button handler's catch.
            pinger.Send(If(Mask, oldIP, NewValue), 1000)
        End If

    End Sub

    ''' <summary>
    ''' Converts text with bracketed control words into bytes. Characters outside brackets become
    ''' one byte each, and each bracket group is split on spaces into words that each add at most
    ''' one byte. A word may be dN (decimal), hN (hex) or an ASCII control-code name in any case;
    ''' unmatched words add nothing. For example "[STX]AB[ETX]" gives 2, 65, 66, 3. Returns Nothing
    ''' for Nothing and an empty array for an empty string.
    ''' </summary>
    Public Function MessageToBytes(ByVal InputString As String) As Byte()

        If InputString Is Nothing Then
            Return Nothing
        End If

        ' Sized InputString.Length + 1, which is enough because every input character yields at
        ' most one byte. "[STX]AB[ETX]" is 12 characters, gets a 13-byte buffer and fills 4.
        Dim NewOutput(InputString.Length) As Byte
        Dim ArrayLen As Integer = 0
        Dim NormalText As Boolean = True
        Dim ControlString As String = ""

        For i = 0 To InputString.Length - 1

            Dim c As Char
            c = InputString.Substring(i, 1)


            ' A "]" always closes a group, even outside brackets. In that case the empty group
            ' adds no byte and the "]" itself is dropped.
            If c = "]" Then
                'end of control string so process it

                Dim words As String() = ControlString.Split(New Char() {" "c})
                Dim lastIndex As Integer
                lastIndex = words.Length - 1
                Dim wordIndex As Integer = 0
                Dim words2(lastIndex) As String
                Array.Clear(words2, 0, lastIndex)

                For Each word As String In words

                    words2(wordIndex) = word.Trim
                    wordIndex += 1
                Next

                For j = 0 To words2.Length - 1
                    ' A d word is read as a decimal value and converted with Convert.ToByte, so
                    ' values outside 0-255 throw. A word like dc1 is not caught here, because "c1"
                    ' is not numeric, and falls through to the names below.
                    If words2(j).StartsWith("d") AndAlso IsNumeric(words2(j).Substring(1)) Then
                        Dim value As Integer = CType(words2(j).Substring(1), Integer)
                        NewOutput(ArrayLen) = Convert.ToByte(value)
                        ArrayLen += 1
                        Continue For
                    End If
                    ' An h word is read as hexadecimal, so h1B gives 27.
                    If words2(j).StartsWith("h") AndAlso Integer.TryParse(words2(j).Substring(1), System.Globalization.NumberStyles.HexNumber, Nothing, Nothing) Then
                        NewOutput(ArrayLen) = Byte.Parse(words2(j).Substring(1), System.Globalization.NumberStyles.HexNumber)
                        ArrayLen += 1
                        Continue For
                    End If
                    ' The names map, in order, to ASCII control codes 0 to 31.
                    If words2(j).ToLower = "nul" Then
                        NewOutput(ArrayLen) = 0
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "soh" Then
                        NewOutput(ArrayLen) = 1
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "stx" Then
                        NewOutput(ArrayLen) = 2
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "etx" Then
                        NewOutput(ArrayLen) = 3
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "eot" Then
                        NewOutput(ArrayLen) = 4
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "enq" Then
                        NewOutput(ArrayLen) = 5
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "ack" Then
                        NewOutput(ArrayLen) = 6
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "bel" Then
                        NewOutput(ArrayLen) = 7
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "bs" Then
                        NewOutput(ArrayLen) = 8
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "ht" Then
                        NewOutput(ArrayLen) = 9
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "lf" Then
                        NewOutput(ArrayLen) = 10
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "vt" Then
                        NewOutput(ArrayLen) = 11
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "ff" Then
                        NewOutput(ArrayLen) = 12
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "cr" Then
                        NewOutput(ArrayLen) = 13
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "so" Then
                        NewOutput(ArrayLen) = 14
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "si" Then
                        NewOutput(ArrayLen) = 15
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "dle" Then
                        NewOutput(ArrayLen) = 16
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "dc1" Then
                        NewOutput(ArrayLen) = 17
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "dc2" Then
                        NewOutput(ArrayLen) = 18
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "dc3" Then
                        NewOutput(ArrayLen) = 19
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "dc4" Then
                        NewOutput(ArrayLen) = 20
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "nak" Then
                        NewOutput(ArrayLen) = 21
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "syn" Then
                        NewOutput(ArrayLen) = 22
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "etb" Then
                        NewOutput(ArrayLen) = 23
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "can" Then
                        NewOutput(ArrayLen) = 24
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "em" Then
                        NewOutput(ArrayLen) = 25
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "sub" Then
                        NewOutput(ArrayLen) = 26
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "esc" Then
                        NewOutput(ArrayLen) = 27
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "fs" Then
                        NewOutput(ArrayLen) = 28
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "gs" Then
                        NewOutput(ArrayLen) = 29
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "rs" Then
                        NewOutput(ArrayLen) = 30
                        ArrayLen += 1
                        Continue For
                    End If
                    If words2(j).ToLower = "us" Then
                        NewOutput(ArrayLen) = 31
                        ArrayLen += 1
                        Continue For
                    End If
                Next
                ' Resetting here lets the next bracket group start empty and returns to
                ' plain-character mode.
                ControlString = ""
                NormalText = True


            Else

                ' An opening bracket is not copied; a second "[" before "]" just keeps collecting.
                If c = "[" Then
                    NormalText = False

                Else

                    If NormalText Then
                        ' Convert.ToByte throws OverflowException for characters above 255; other
                        ' characters are copied as their code value.
                        NewOutput(ArrayLen) = Convert.ToByte(c)
                        ArrayLen += 1
                    Else
                        ControlString &= c
                    End If

                End If

            End If


        Next


        ' Trims the buffer to the bytes actually produced; with ArrayLen 0 this declares an empty
        ' array.
        Dim output(ArrayLen - 1) As Byte
        Array.Copy(NewOutput, output, ArrayLen)
        Return output

    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Try
            ' Any exception escaping SetIPMask, such as one from the confirming ping, is swallowed
            ' here.
            SetIPMask(txtOldIP.Text, txtNewIP.Text, False)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Dim myPing As New System.Net.NetworkInformation.Ping
        Try
            ' The ping result is discarded, and a send failure such as an invalid address is
            ' swallowed.
            myPing.Send(txtOldIP.Text, 1000)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        Try
            ' Same as the IP button but sends the mask command, so the confirming ping goes to the
            ' old address.
            SetIPMask(txtOldIP.Text, txtNewMask.Text, True)
        Catch ex As Exception

        End Try

    End Sub

End Class
