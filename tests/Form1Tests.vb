' Each job through Form1 as the program joins it: the form shown on a UI thread of its own, its
' Load starting the real capture over stubs/PcapDotNet, its text boxes filled and its buttons
' pressed. Run as root in a network namespace with only loopback (see README).
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports AirScanIpConfig
Imports PacketDotNet
Imports PcapDotNet.Core
Imports SharpPcap
Imports SharpPcap.LibPcap
Imports Xunit

Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly m_form As Form1
    Private ReadOnly m_ui As Thread

    Public Sub New()
        Dim form As Form1 = Nothing
        Dim shown As New ManualResetEvent(False)
        m_ui = New Thread(Sub()
                              form = New Form1
                              AddHandler form.Shown, Sub() shown.Set()
                              Application.Run(form)
                          End Sub)
        m_ui.SetApartmentState(ApartmentState.STA)
        ' A UI thread left in an error box by a failed test does not hold the run; the capture
        ' thread, a foreground thread, still does until the form closes.
        m_ui.IsBackground = True
        m_ui.Start()
        Assert.True(shown.WaitOne(10000))
        m_form = form
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_ui.IsAlive Then m_form.BeginInvoke(Sub() Press("Button1"))
        m_ui.Join(5000)
    End Sub

    ''' <summary>
    ''' Fills the named text boxes (name, text, name, text, ...) and presses the button, on the UI thread.
    ''' </summary>
    Private Sub Press(ByVal button As String, ParamArray fields() As String)
        m_form.Invoke(Sub()
                          For i = 0 To fields.Length - 1 Step 2
                              m_form.Controls(fields(i)).Text = fields(i + 1)
                          Next
                          CType(m_form.Controls(button), Button).PerformClick()
                      End Sub)
    End Sub

    Private Shared Function Announcement(ByVal mac As String, ByVal ip As String) As EthernetPacket
        Dim sender As PhysicalAddress = PhysicalAddress.Parse(mac)
        Return New EthernetPacket(sender, PhysicalAddress.Parse("FF-FF-FF-FF-FF-FF"), EthernetType.Arp) With {
            .PayloadPacket = New ArpPacket(ArpOperation.Request, PhysicalAddress.Parse("00-00-00-00-00-00"), IPAddress.Parse(ip), sender, IPAddress.Parse(ip))}
    End Function

    <Fact>
    Public Sub DiscoverListsEachAirScanOnce()
        Dim list As Control = m_form.Controls("RichTextBox1")
        Dim listed As Func(Of String) = Function() CStr(m_form.Invoke(Function() list.Text)).Trim()
        Using lo As LibPcapLiveDevice = LibPcapLiveDeviceList.[New]()("lo")
            lo.Open()
            Dim deadline As Date = Now.AddSeconds(10)
            ' The capture opens on its own thread, so the frames go out until the first is listed.
            Do
                lo.SendPacket(Announcement("00-15-7B-00-00-01", "127.0.0.2"))
                lo.SendPacket(Announcement("00-16-00-00-00-09", "127.0.0.9"))
                lo.SendPacket(Announcement("00-15-7B-00-00-01", "127.0.0.2"))
                Thread.Sleep(200)
            Loop Until listed() <> "" OrElse Now > deadline
            Thread.Sleep(500)
        End Using
        Assert.Equal("AirScan IP: 127.0.0.2", listed())
    End Sub

    <Fact>
    Public Sub PingSendsAnEchoRequest()
        Dim lo As LivePacketDevice = LivePacketDevice.AllLocalMachine.Single(Function(d) d.Name = "lo")
        Using capture As PacketCommunicator = lo.Open(65536, PacketDeviceOpenAttributes.Promiscuous, 3000)
            capture.SetFilter("icmp[icmptype] = icmp-echo and dst host 127.0.0.2")
            Press("Button3", "txtOldIP", "127.0.0.2")
            Assert.Equal(PacketCommunicatorReceiveResult.Ok, capture.ReceivePacket(Nothing))
        End Using
    End Sub

    ''' <summary>
    ''' What a unit listening on 127.0.0.1:9008 receives when the button is pressed.
    ''' </summary>
    Private Function Received(ByVal button As String, ByVal field As String, ByVal value As String) As String
        Dim unit As New TcpListener(IPAddress.Loopback, 9008)
        unit.Start()
        Try
            ' Pressed without waiting: a failed connection leaves the UI thread in its error box.
            m_form.BeginInvoke(Sub() Press(button, "txtOldIP", "127.0.0.1", field, value))
            Dim accepted As Task(Of TcpClient) = unit.AcceptTcpClientAsync()
            Assert.True(accepted.Wait(10000), "no connection on port 9008")
            Using client As TcpClient = accepted.Result, bytes As New IO.MemoryStream
                client.GetStream().CopyTo(bytes)
                Return Encoding.ASCII.GetString(bytes.ToArray())
            End Using
        Finally
            unit.Stop()
        End Try
    End Function

    <Fact>
    Public Sub SetIPSendsTheNewAddress()
        Assert.Equal(ChrW(2) & "SP IP 127.0.0.5" & ChrW(3), Received("Button2", "txtNewIP", "127.0.0.5"))
    End Sub

    <Fact>
    Public Sub SetMaskSendsTheNewMask()
        Assert.Equal(ChrW(2) & "SP SNM 255.255.255.0" & ChrW(3), Received("Button4", "txtNewMask", "255.255.255.0"))
    End Sub

    ''' <summary>
    ''' The capture thread is a foreground thread: should it not end, the test run never finishes.
    ''' </summary>
    <Fact>
    Public Sub CloseClosesTheForm()
        Press("Button1")
        Assert.True(m_ui.Join(5000))
    End Sub

    <Fact>
    Public Sub MessageToBytesCopiesTextAndConvertsBracketedWords()
        Assert.Equal(New Byte() {83, 80, 2, 65, &H41, 120, 3}, m_form.MessageToBytes("SP[STX d65 h41 xyz]x[ETX]"))
        Assert.Equal(New Byte() {16, 17, 20, 1, 9}, m_form.MessageToBytes("[dle dc1 dc4 soh ht]"))
        Assert.Null(m_form.MessageToBytes(Nothing))
    End Sub

End Class
