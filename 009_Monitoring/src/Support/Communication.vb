' Datagram transport of the Support namespace (Support.Communication), as PrinterClient uses it.
Imports System.Net
Imports System.Net.Sockets

Namespace Global.Support.Communication
    ''' <summary>One datagram: its bytes and the remote end it came from or goes to.</summary>
    Public Class Packet
        Public Data As List(Of Byte)
        Public ReadOnly RemoteHost As String
        Public RemotePort As Integer
        Public ReadOnly Protocol As ProtocolType

        Public Sub New(data As List(Of Byte), remoteHost As String, protocol As ProtocolType, Optional remotePort As Integer = 0)
            Me.Data = data
            Me.RemoteHost = remoteHost
            Me.Protocol = protocol
            Me.RemotePort = remotePort
        End Sub
    End Class

    ''' <summary>
    ''' A UDP socket that sends packets to a fixed remote port and raises PacketReceived for each
    ''' datagram that comes back, until it is closed.
    ''' </summary>
    Public Class TransportSocket
        Private ReadOnly _remotePort As Integer
        Private _client As UdpClient

        Public Event PacketReceived(packet As Packet)

        Public Sub New(remotePort As Integer)
            _remotePort = remotePort
        End Sub

        Public Sub Open(protocol As ProtocolType)
            If protocol <> ProtocolType.Udp Then Throw New NotSupportedException("Only UDP is supported: " & protocol.ToString())
            _client = New UdpClient(0)
            _client.BeginReceive(AddressOf OnReceive, _client)
        End Sub

        Public Sub Send(packet As Packet)
            Dim port As Integer = If(packet.RemotePort <> 0, packet.RemotePort, _remotePort)
            _client.Send(packet.Data.ToArray(), packet.Data.Count, packet.RemoteHost, port)
        End Sub

        Public Sub Close()
            If _client IsNot Nothing Then _client.Close()
            _client = Nothing
        End Sub

        Private Sub OnReceive(result As IAsyncResult)
            Dim client = DirectCast(result.AsyncState, UdpClient)
            Dim remote As IPEndPoint = Nothing
            Dim data As Byte()
            Try
                data = client.EndReceive(result, remote)
            Catch ex As ObjectDisposedException
                Return
            Catch ex As SocketException
                Return
            End Try
            RaiseEvent PacketReceived(New Packet(New List(Of Byte)(data), remote.Address.ToString(), ProtocolType.Udp, remote.Port))
            Try
                client.BeginReceive(AddressOf OnReceive, client)
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class
End Namespace
