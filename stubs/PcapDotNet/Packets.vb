' Stand-in for Pcap.Net's packet classes, which NuGet does not serve: only the members that Form1
' calls, reading the captured bytes through PacketDotNet.
Imports System.Net
Imports PcapDotNet.Packets.Arp
Imports PcapDotNet.Packets.Ethernet
Imports PcapDotNet.Packets.IpV4

Namespace PcapDotNet.Packets

    Public Class Packet
        Private ReadOnly m_data As Byte()

        Public Sub New(ByVal data As Byte(), ByVal timestamp As Date)
            m_data = data
            Me.Timestamp = timestamp
            Ethernet = New EthernetDatagram(CType(PacketDotNet.Packet.ParsePacket(PacketDotNet.LinkLayers.Ethernet, data), PacketDotNet.EthernetPacket))
        End Sub

        Public ReadOnly Property Timestamp As Date

        Public ReadOnly Property Length As Integer
            Get
                Return m_data.Length
            End Get
        End Property

        ''' <summary>
        ''' Parsed once, when the frame is captured.
        ''' </summary>
        Public ReadOnly Property Ethernet As EthernetDatagram
    End Class

End Namespace

Namespace PcapDotNet.Packets.Ethernet

    Public Class EthernetDatagram
        Private ReadOnly m_packet As PacketDotNet.EthernetPacket

        Friend Sub New(ByVal packet As PacketDotNet.EthernetPacket)
            m_packet = packet
        End Sub

        Public ReadOnly Property Source As MacAddress
            Get
                Return New MacAddress(m_packet.SourceHardwareAddress.GetAddressBytes())
            End Get
        End Property

        Public ReadOnly Property Arp As ArpDatagram
            Get
                Return New ArpDatagram(m_packet.Extract(Of PacketDotNet.ArpPacket)())
            End Get
        End Property

        Public ReadOnly Property IpV4 As IpV4Datagram
            Get
                Return New IpV4Datagram(m_packet.Extract(Of PacketDotNet.IPv4Packet)())
            End Get
        End Property
    End Class

    Public Structure MacAddress
        Private ReadOnly m_bytes As Byte()

        Friend Sub New(ByVal bytes As Byte())
            m_bytes = bytes
        End Sub

        ''' <summary>
        ''' Six upper-case hex pairs joined by colons, e.g. 00:15:7B:01:02:03.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' A default MacAddress holds no bytes here, so ToString throws, whereas Pcap.Net's
            ' default MacAddress prints as 00:00:00:00:00:00.
            Return String.Join(":", Array.ConvertAll(m_bytes, Function(b) b.ToString("X2")))
        End Function
    End Structure

End Namespace

Namespace PcapDotNet.Packets.Arp

    Public Class ArpDatagram
        Private ReadOnly m_packet As PacketDotNet.ArpPacket

        Friend Sub New(ByVal packet As PacketDotNet.ArpPacket)
            m_packet = packet
        End Sub

        Public ReadOnly Property SenderProtocolIpV4Address As IPAddress
            Get
                Return m_packet.SenderProtocolAddress
            End Get
        End Property
    End Class

End Namespace

Namespace PcapDotNet.Packets.IpV4

    Public Class IpV4Datagram
        Private ReadOnly m_packet As PacketDotNet.IPv4Packet

        Friend Sub New(ByVal packet As PacketDotNet.IPv4Packet)
            m_packet = packet
        End Sub

        Public ReadOnly Property Source As IPAddress
            Get
                Return m_packet.SourceAddress
            End Get
        End Property
    End Class

End Namespace
