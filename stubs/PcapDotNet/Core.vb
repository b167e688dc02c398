' Stand-in for Pcap.Net's PcapDotNet.Core, which NuGet does not serve: only the members that
' Form1 calls, handing on to SharpPcap (libpcap) for the machine's real interfaces.
Imports System.Runtime.InteropServices
Imports PcapDotNet.Packets
Imports SharpPcap
Imports SharpPcap.LibPcap

Namespace PcapDotNet.Core

    Public Enum PacketDeviceOpenAttributes
        Promiscuous = 1
    End Enum

    Public Enum PacketCommunicatorReceiveResult
        Ok
        Timeout
    End Enum

    Public MustInherit Class PacketDevice
        Protected ReadOnly m_device As LibPcapLiveDevice

        Protected Sub New(ByVal device As LibPcapLiveDevice)
            m_device = device
        End Sub

        Public Function Open(ByVal snapshotLength As Integer, ByVal attributes As PacketDeviceOpenAttributes, ByVal readTimeout As Integer) As PacketCommunicator
            m_device.Open(New DeviceConfiguration With {.Snaplen = snapshotLength, .Mode = CType(attributes, DeviceModes), .ReadTimeout = readTimeout})
            ' In blocking mode libpcap may wait for ever on a quiet interface; PacketCommunicator
            ' keeps the read timeout itself.
            m_device.NonBlockingMode = True
            Return New PacketCommunicator(m_device, readTimeout)
        End Function
    End Class

    Public Class LivePacketDevice
        Inherits PacketDevice

        Private Sub New(ByVal device As LibPcapLiveDevice)
            MyBase.New(device)
        End Sub

        ''' <summary>
        ''' The machine's network interfaces, as WinPcap lists them: libpcap's pseudo devices
        ''' (any, nflog, dbus, ...) have no addresses and are left out.
        ''' </summary>
        Public Shared ReadOnly Property AllLocalMachine As IList(Of LivePacketDevice)
            Get
                Return LibPcapLiveDeviceList.[New]().Where(Function(d) d.Addresses.Count > 0).Select(Function(d) New LivePacketDevice(d)).ToList()
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_device.Name
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return m_device.Description
            End Get
        End Property
    End Class

    Public Class PacketCommunicator
        Implements IDisposable

        Private ReadOnly m_device As LibPcapLiveDevice
        Private ReadOnly m_readTimeout As Integer

        Friend Sub New(ByVal device As LibPcapLiveDevice, ByVal readTimeout As Integer)
            m_device = device
            m_readTimeout = readTimeout
        End Sub

        Public Sub SetFilter(ByVal filter As String)
            m_device.Filter = filter
        End Sub

        ''' <summary>
        ''' Waits up to the read timeout for one frame.
        ''' </summary>
        Public Function ReceivePacket(ByRef packet As Packet) As PacketCommunicatorReceiveResult
            Dim deadline As Date = Now.AddMilliseconds(m_readTimeout)
            Dim header As IntPtr, data As IntPtr
            Do While m_device.GetNextPacketPointers(header, data) <> 1
                If Now >= deadline Then
                    packet = Nothing
                    Return PacketCommunicatorReceiveResult.Timeout
                End If
                Threading.Thread.Sleep(10)
            Loop
            Dim pcapHeader As PcapHeader = PcapHeader.FromPointer(header, TimestampResolution.Microsecond)
            Dim bytes(CInt(pcapHeader.CaptureLength) - 1) As Byte
            Marshal.Copy(data, bytes, 0, bytes.Length)
            packet = New Packet(bytes, pcapHeader.Timeval.Date.ToLocalTime())
            Return PacketCommunicatorReceiveResult.Ok
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_device.Close()
        End Sub
    End Class

End Namespace
