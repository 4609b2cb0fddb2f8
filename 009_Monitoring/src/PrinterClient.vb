' Queries a device over a transport socket and collects its multi-part reply into one parsed
' report. The constructor picks a random transaction id and calls SendQuery at once, so LastReply
' is set when construction finishes. SendQuery builds the request text with BuildRequest, turns it
' into bytes with ToBytes, sends it, and polls until _receivedAll is set or the timeout passes.
' Incoming packets go through OnPacketReceived to HandleResponse on the socket's callback.
' HandleResponse acknowledges each part, stores it in _responseParts under _syncRoot and sets
' _receivedAll. SendQuery then joins the stored parts and hands them to ReportParser.
Imports System.Net.Sockets
Imports IXMEBEX.Edge.Common.Helpers
Imports Support
Imports Support.Communication

''' <summary>
''' Interface class for querying the NORVEVO.
''' </summary>
Friend Class PrinterClient

    ''' <summary>
    ''' Encodings in which a query can be sent to the NORVEVO.
    ''' </summary>
    Public Enum EncodingMode
        Hex
    End Enum

    ''' <summary>
    ''' Each incoming packet carries a type value in one fixed byte, which is checked against these
    ''' members.
    ''' </summary>
    Private Enum PacketType As Integer
        CommandPacket = 0
        PrinterResponse = 1
        Acknowledge = 3
    End Enum

    Private _socket As TransportSocket
    ''' <summary>
    ''' Payloads are keyed by part id, and the SortedDictionary enumerates them in ascending id
    ''' order, so parts that arrive out of order are still joined in sequence.
    ''' </summary>
    Private _responseParts As SortedDictionary(Of Integer, List(Of Byte))
    Private Shared _cachedText As String
    Private _transactionId As Integer
    ''' <summary>
    ''' HandleResponse sets this once the final part and every part before it are held, and that
    ''' ends SendQuery's wait loop.
    ''' </summary>
    Private _receivedAll As Boolean = CBool(EmbeddedResource.ReadInt32(24732))
    ''' <summary>
    ''' Guards _responseParts between the receive callback and the assembly step in SendQuery.
    ''' </summary>
    Private _syncRoot As New Object
    Private Shared ReadOnly Log As AppendedLogger = AppendedLogger.GetLogger(StringTable.ReadString(80102))

    Public Sub New(ByVal mode As EncodingMode, ByVal host As String, ByVal timeout As Integer)
        _socket = New TransportSocket(EmbeddedResource.ReadInt32(24736))

        _responseParts = New SortedDictionary(Of Integer, List(Of Byte))    'Response data
        ' BuildRequest formats this id into the request text.
        _transactionId = New Random().Next(EmbeddedResource.ReadInt32(24740), EmbeddedResource.ReadInt32(24744))
        ' Construction blocks for up to the timeout, and LastReply never changes afterwards.
        LastReply = SendQuery(mode, host, timeout)
    End Sub

    Public ReadOnly LastReply As ReportParser
    Private Function SendQuery(ByVal mode As EncodingMode, ByVal host As String, ByVal timeout As Integer) As ReportParser
        _socket.Open(CType(EmbeddedResource.ReadInt32(24556), ProtocolType))
        Try
            ' The handler is attached before the send so that an early reply is not lost.
            AddHandler _socket.PacketReceived, AddressOf OnPacketReceived
            Dim requestBytes As List(Of Byte) = ToBytes(BuildRequest(CType(EmbeddedResource.ReadInt32(24560), EncodingMode), _transactionId))
            Dim request As New Packet(requestBytes, host, CType(EmbeddedResource.ReadInt32(24564), ProtocolType))
            request.RemotePort = EmbeddedResource.ReadInt32(24568)
            _socket.Send(request)

            Dim timer As New Stopwatch
            timer.Start()
            ' On timeout the loop just ends, and whatever parts have arrived are still assembled,
            ' so the reply can be partial.
            While Not _receivedAll AndAlso timer.ElapsedMilliseconds <= timeout
                System.Threading.Thread.Sleep(EmbeddedResource.ReadInt32(24572))
            End While
            timer.Stop()
            Dim reply As ReportParser = Nothing
            Dim data As New List(Of Byte)
            If _responseParts IsNot Nothing Then
                SyncLock _syncRoot
                    For Each responsePart In _responseParts
                        data.AddRange(responsePart.Value)
                    Next
                End SyncLock
                reply = New ReportParser(data.ToArray, CType(EmbeddedResource.ReadInt32(24576), ReportParser.ParseMode))
            End If
            Return reply
        Finally
            _socket.Close()
        End Try
    End Function


    ''' <summary>
    ''' Converts the type byte to an integer, then keeps only packets whose type matches the one
    ''' configured value.
    ''' </summary>
    Private Sub OnPacketReceived(ByVal packet As Packet)
        Dim packetKind As PacketType? = Nothing 'Command type  (0=command, 1=response)
        If packet.Data IsNot Nothing Then
            If packet.Data.Count > EmbeddedResource.ReadInt32(24580) Then
                ' An undefined type value leaves packetKind as Nothing, so the packet is dropped.
                If [Enum].IsDefined(GetType(PacketType), Integer.Parse(CStr(packet.Data(EmbeddedResource.ReadInt32(24584))))) Then
                    packetKind = CType([Enum].Parse(GetType(PacketType), CStr(Integer.Parse(CStr(packet.Data(EmbeddedResource.ReadInt32(24588)))))), PacketType?)
                End If
                If packetKind IsNot Nothing AndAlso packetKind = EmbeddedResource.ReadInt32(24592) Then
                    HandleResponse(packet)
                End If
            End If
        End If
    End Sub

    Private Sub HandleResponse(ByVal packet As Packet)
        If packet.Data IsNot Nothing Then
            If packet.Data.Count > EmbeddedResource.ReadInt32(24596) Then
                SyncLock _syncRoot
                    Try
                        Dim data As New List(Of Byte)(packet.Data)

                        ' Static locals in an instance method keep their values across calls on
                        ' this object. This lets the highest id and the final-part flag build up
                        ' over the whole response.
                        Static lastPartId As Integer = EmbeddedResource.ReadInt32(24612)  'ID of the last accepted response (in case there are "racing" conditions)
                        Static lastPartReceived As Boolean = CBool(EmbeddedResource.ReadInt32(24632))  'Whether the last response packet has been received.

                        'Acknowledge the current response packet by echoing its id.
                        packet.Data = ToBytes(FormatPacketId(data.ToArray))
                        packet.RemotePort = EmbeddedResource.ReadInt32(24644)
                        _socket.Send(packet)

                        'Store the id so that we know the order it appeared in when it comes time to assemble the response data.
                        Dim partId As Integer = TextHelper.ParseInteger(String.Format(StringTable.ReadString(79676), data(EmbeddedResource.ReadInt32(24648)), data(EmbeddedResource.ReadInt32(24652))))
                        ' A repeated id is acknowledged again, but the payload stored first is
                        ' kept.
                        If Not _responseParts.ContainsKey(partId) Then
                            ' The header bytes are cut off, so only the payload tail is stored.
                            _responseParts.Add(partId, data.GetRange(EmbeddedResource.ReadInt32(24656), data.Count - EmbeddedResource.ReadInt32(24660)))
                        End If


                        'Check to see if this is the last packet. If so, set the flag so we know that we have received all the data.
                        Dim part As New ReportParser(_responseParts(partId).ToArray, CType(EmbeddedResource.ReadInt32(24664), ReportParser.ParseMode))
                        If lastPartId < partId Then
                            lastPartId = partId
                        End If
                        If part.HasDefaultFlag Then
                            lastPartReceived = CBool(EmbeddedResource.ReadInt32(24668))
                        End If

                        'If we have gotten the last packet and we have the first packet, then we have caught all the packets in this sequence. 
                        If lastPartReceived And lastPartId = _responseParts.Count - EmbeddedResource.ReadInt32(24672) Then
                            _receivedAll = CBool(EmbeddedResource.ReadInt32(24676))
                        End If

                    Catch ex As Exception
                        Log.Error(String.Format(StringTable.ReadString(79689), ex.Message))
                        If Log.IsTraceEnabled Then Log.Trace(ex.StackTrace)
                    End Try
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Hex produces a request, and any other mode returns an empty string.
    ''' </summary>
    Private Function BuildRequest(ByVal mode As EncodingMode, ByVal transactionId As Integer) As String
        Select Case mode
            Case EncodingMode.Hex
                Dim request As String = StringTable.ReadString(79742)
                Dim idText As String = transactionId.ToString(StringTable.ReadString(63248))
                ' Each step appends a separator token followed by character i and the character at
                ' a fixed offset after it, so each group becomes one token for ToBytes.
                For i As Integer = EmbeddedResource.ReadInt32(24684) To idText.Length - EmbeddedResource.ReadInt32(24680) Step EmbeddedResource.ReadInt32(24692)
                    request = request & StringTable.ReadString(77) & idText(i) & idText(i + EmbeddedResource.ReadInt32(24688))
                Next
                Return request & StringTable.ReadString(79765)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Splits on one separator character and parses each token as a byte. Any parse failure is
    ''' logged and returns an empty list.
    ''' </summary>
    Private Function ToBytes(ByVal text As String) As List(Of Byte)
        Try
            Dim bytes As New List(Of Byte)(EmbeddedResource.ReadInt32(24696))
            For Each item As String In text.Split(New Char() {ChrW(EmbeddedResource.ReadInt32(24708))})
                bytes.Add(TextHelper.ParseByte(item))
            Next
            Return bytes
        Catch ex As Exception
            Log.Error(String.Format(StringTable.ReadString(80007), ex.Message))
            If Log.IsTraceEnabled Then Log.Trace(ex.StackTrace)
        End Try
        Return New List(Of Byte)
    End Function

    ''' <summary>
    ''' Formats two fixed header bytes with the same format string and joins them with the separator
    ''' token that BuildRequest uses. An array at or below the length threshold yields an empty
    ''' string.
    ''' </summary>
    Private Function FormatPacketId(ByVal bytes As Byte()) As String
        Dim idText As String = ""
        If bytes IsNot Nothing Then
            If bytes.Length > EmbeddedResource.ReadInt32(24720) Then
                idText = StringTable.ReadString(80072) & bytes(EmbeddedResource.ReadInt32(24724)).ToString(StringTable.ReadString(80097)) & StringTable.ReadString(77) & bytes(EmbeddedResource.ReadInt32(24728)).ToString(StringTable.ReadString(80097))
            End If
        End If
        Return idText
    End Function

End Class
