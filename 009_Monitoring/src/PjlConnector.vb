Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Talks PJL to a printer's raw printing port (TCP 9100): sends a command and reads the reply
''' until the printer stops sending.
''' </summary>
Friend Class PjlConnector
    Private Const PjlPort As Integer = 9100
    Private Const DefaultTimeout As Integer = 5000
    Private Const Uel As String = ChrW(27) & "%-12345X"

    Public Function Connect(host As String) As TcpClient
        Dim client As New TcpClient()
        client.Connect(host, PjlPort)
        Return client
    End Function

    Public Function SendCommand(address As IPAddress, command As String, port As Integer, timeout As Integer) As String
        Using client As New TcpClient()
            client.ReceiveTimeout = timeout
            client.SendTimeout = timeout
            client.Connect(address, port)
            Dim stream As NetworkStream = client.GetStream()
            Dim request As Byte() = Encoding.ASCII.GetBytes(command)
            stream.Write(request, 0, request.Length)
            Dim reply As New StringBuilder()
            Dim buffer(4095) As Byte
            Try
                Do
                    Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit Do
                    reply.Append(Encoding.ASCII.GetString(buffer, 0, count))
                Loop While stream.DataAvailable OrElse reply.Length = 0
            Catch ex As IO.IOException
                ' The read timed out: the printer has sent all it will.
            End Try
            Return reply.ToString()
        End Using
    End Function

    ''' <summary>Sends one PJL INFO request and returns the reply without its echoed header line.</summary>
    Private Function Info(host As String, category As String) As String
        Dim reply As String = SendCommand(IPAddress.Parse(host), Uel & "@PJL INFO " & category & vbCrLf & Uel, PjlPort, DefaultTimeout)
        Dim lines = reply.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("@PJL")).Select(Function(l) l.Trim(ChrW(12), " "c))
        Return String.Join(vbCrLf, lines)
    End Function

    Public Function QueryStatus(host As String) As String
        Return Info(host, "PAGECOUNT")
    End Function

    Public Function ReadRaw(host As String) As String
        Return Info(host, "ID")
    End Function

    Public Function ReadEncoded(host As String) As String
        Return Info(host, "CONFIG")
    End Function

    ''' <summary>Reads a reply whose text may come as hex digits.</summary>
    Public Function Decode(encoded As String) As String
        Dim text As String = If(encoded, "").Trim().Trim(""""c)
        If text.Length > 0 AndAlso text.Length Mod 2 = 0 AndAlso text.All(Function(c) Uri.IsHexDigit(c)) Then Return Support.TextHelper.HexToText(text)
        Return text
    End Function
End Class

''' <summary>Writes an IPv4 address as hex digits, e.g. 192.168.0.1 as C0A80001.</summary>
Friend Class AddressFormatter
    Public Function ToHexString(address As String, separator As String) As String
        Return String.Join(separator, IPAddress.Parse(address).GetAddressBytes().Select(Function(b) b.ToString("X2")))
    End Function
End Class
