/*
 * Receives and sends byte payloads over UDP and TCP. SocketListener binds a UDP client and a TCP
 * listening socket, each serviced on its own thread, and raises DatagramReceived asynchronously
 * for every non-empty message. For TCP it keeps the accepted connection, keyed by "address:port",
 * so that a later Send can reply on it once. SocketSender does the reverse as a client: it opens a
 * fresh socket per request, sends the payload and, through the ref Datagram, hands back whatever
 * reply arrives within a timeout. IsListening and IsClosing are plain flags read by the running
 * loops and callbacks between steps, so clearing them stops work at the next check.
 */
namespace DataConversion
{
    using IXMEBEX.Edge.Common.Helpers;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading;

    /// <summary>
    /// Shares the port number, the closing flag and a logger named "BASE" between the listener and
    /// the sender.
    /// </summary>
    internal class UdpEndpointBase
    {
        /// <summary>
        /// The listener binds its UDP client to this local port; the sender uses it as the remote
        /// port on the peer.
        /// </summary>
        private readonly int listeningPort;
        /// <summary>
        /// SendUDP reads this between its steps and, once it is true, shuts the socket down, clears
        /// the payload and returns early.
        /// </summary>
        public bool IsClosing;
        protected readonly AppendedLogger Log = AppendedLogger.GetLogger("BASE");

        public UdpEndpointBase(int listeningPort)
        {
            this.listeningPort = listeningPort;
        }

        /// <summary>
        /// Mutable struct, so copies are independent, but Payload is a List and stays shared
        /// between copies; the senders clear or shrink it in place, and the caller's list sees
        /// that.
        /// </summary>
        public struct Datagram
        {
            public List<byte> Payload;
            public string Address;
            public ProtocolType Protocol;
            public int Port;

            public Datagram(List<byte> payload, string address, ProtocolType protocol)
            {
                Payload = payload;
                Address = address;
                Protocol = protocol;
                // Port starts from embedded data; received datagrams and SendTcp's key lookup rely
                // on callers overwriting it with the peer's real port.
                Port = EmbeddedDataReader.ReadInt32(6052);
            }

            /// <summary>
            /// The text is turned into bytes with the encoding whose code page number is read from
            /// embedded data.
            /// </summary>
            public Datagram(string payload, string address, ProtocolType protocol) : this(new List<byte>(Encoding.GetEncoding(EmbeddedDataReader.ReadInt32(6056)).GetBytes(payload)), address, protocol)
            {
            }
        }

        /// <summary>
        /// Both the UDP and TCP paths end in datagramCallback, which forwards to DatagramReceived;
        /// StopListening or Dispose ends them by clearing IsListening and closing sockets.
        /// </summary>
        internal class SocketListener : UdpEndpointBase, IDisposable
        {
            private Thread udpListenerThread;
            private Thread tcpListenerThread;
            /// <summary>
            /// Accepted TCP connections waiting for a reply, keyed "address:port"; it is locked on
            /// every access because accept callbacks, SendTcp and StopListening run on different
            /// threads.
            /// </summary>
            private readonly Dictionary<string, Socket> tcpClientSockets = new Dictionary<string, Socket>();
            private Socket tcpListenSocket;
            private delegate void DatagramCallback(Datagram details);
            private readonly DatagramCallback datagramCallback;
            public delegate void ErrorCallback(Exception exceptionDetails);
            private UdpClient udpClient;
            public delegate void DatagramReceivedHandler(Datagram details);
            private bool isListening;
            private bool disposed;

            public SocketListener(int listeningPort) : base(listeningPort)
            {
                // All received messages go through this delegate so they can be started with
                // BeginInvoke and not block the receive loop.
                datagramCallback += new DatagramCallback(RaiseDatagramReceived);
            }

            public event DatagramReceivedHandler DatagramReceived;

            public bool IsListening
            {
                get => isListening;
                private set => isListening = value;
            }

            /// <summary>
            /// Sets IsListening before starting the threads so their loops do not exit at once; TCP
            /// is started even when UDP setup fails.
            /// </summary>
            public void StartListening()
            {
                IsListening = true;
                if (ConfigureListenerUDP())
                {
                    udpListenerThread = new Thread(ListenUDP);
                    udpListenerThread.Start();
                }

                tcpListenerThread = new Thread(ListenTCP);
                tcpListenerThread.Start();
            }

            /// <summary>
            /// Starts only the requested protocol; any other value sets IsListening and starts
            /// nothing.
            /// </summary>
            public void StartListening(ProtocolType protocol)
            {
                IsListening = true;
                if (protocol == ProtocolType.Udp)
                {
                    if (ConfigureListenerUDP())
                    {
                        udpListenerThread = new Thread(ListenUDP);
                        udpListenerThread.Start();
                    }
                }

                if (protocol == ProtocolType.Tcp)
                {
                    tcpListenerThread = new Thread(ListenTCP);
                    tcpListenerThread.Start();
                }
            }

            /// <summary>
            /// Clearing the flag first lets the loops and accept callbacks see it; closing the
            /// sockets then ends blocking calls inside them.
            /// </summary>
            public void StopListening()
            {
                try
                {
                    IsListening = false;

                    lock (tcpClientSockets) foreach (Socket clientSocket in tcpClientSockets.Values) clientSocket.Close();
                    tcpListenSocket?.Close();
                    udpClient?.Close();
                }
                catch (Exception ex)
                {
                    // Failures while closing are only traced, so a partly closed listener still
                    // counts as stopped.
                    Log.Trace(() => ex.StackTrace);
                }
            }

            /// <summary>
            /// Returns false when the port cannot be bound, for example when it is already in use,
            /// and the UDP thread is then not started.
            /// </summary>
            private bool ConfigureListenerUDP()
            {
                try
                {
                    udpClient = new UdpClient(new IPEndPoint(IPAddress.Any, listeningPort));
                    return true;
                }
                catch (Exception ex)
                {
                    Log.Error("Cannot create UDP Listener(" + listeningPort.ToString() + ").\r\n" + 
                        "Cannot create UDP Listener(" + listeningPort.ToString() + ").\r\n" + 
                        ex.Message + 
                        "\r\n" + 
                        ex.StackTrace);
                    return false;
                }
            }

            /// <summary>
            /// Blocks on Receive until a datagram arrives or the client is closed, forwarding each
            /// non-empty datagram and repeating while IsListening is true.
            /// </summary>
            private void ListenUDP()
            {
                try
                {
                    while (IsListening)
                    {
                        try
                        {
                            IPEndPoint remoteEndPoint = new IPEndPoint(IPAddress.Any, 0);
                            // Reads the field once so the null check and the Receive call use the
                            // same client.
                            UdpClient client = udpClient;
                            byte[] received = client == null ? null : client.Receive(ref remoteEndPoint);

                            if (received != null && received.Length != 0)
                            {
                                // The constructor's default Port is overwritten with the sender's
                                // port so a reply can go back to it.
                                Datagram details = new Datagram(new List<byte>(received), remoteEndPoint.Address.ToString(), ProtocolType.Udp)
                                {
                                    Port = remoteEndPoint.Port,
                                };

                                // Runs the handler on another thread, so a slow subscriber does
                                // not hold up the next Receive.
                                datagramCallback.BeginInvoke(details, null, null);
                            }
                        }
                        catch (SocketException)
                        {
                        }
                        catch (Exception ex)
                        {
                            Log.Error("Exception ListenUDP():\r\n" + ex.Message + "\r\n" + ex.StackTrace);
                        }
                    }
                    // Reached after IsListening turns false; the field is cleared so nothing
                    // further uses the closed client.
                    udpClient.Close();
                    udpClient = null;
                }
                catch (Exception ex)
                {
                    Log.Error("Cannot create UDP Listener(" + listeningPort.ToString() + ").\r\n" + 
                        "Cannot create UDP Listener(" + listeningPort.ToString() + ").\r\n" + 
                        ex.Message + 
                        "\r\n" + 
                        ex.StackTrace);
                }
            }

            /// <summary>
            /// Sets up the listening socket and starts one asynchronous accept, then returns;
            /// accepted connections are handled in ConnectionAccepted.
            /// </summary>
            private void ListenTCP()
            {
                try
                {
                    Socket listenOnSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                    tcpListenSocket = listenOnSocket;

                    // The TCP port and backlog come from embedded data, not from listeningPort.
                    listenOnSocket.Bind(new IPEndPoint(IPAddress.Any, EmbeddedDataReader.ReadInt32(6180)));
                    listenOnSocket.Listen(EmbeddedDataReader.ReadInt32(6184));
                    _ = listenOnSocket.BeginAccept(ConnectionAccepted, listenOnSocket);
                }
                catch (Exception ex)
                {
                    Log.Error("Exception ListenTCP(" + listeningPort.ToString() + ").\r\n" + 
                        "Exception ListenTCP(" + listeningPort.ToString() + ").\r\n" + 
                        ex.Message + 
                        "\r\n" + 
                        ex.StackTrace);
                }
            }

            /// <summary>
            /// Runs once per accepted connection: it starts the next accept, waits for the first
            /// bytes, then starts an asynchronous read handled by DataReceived.
            /// </summary>
            private void ConnectionAccepted(IAsyncResult ar)
            {
                Socket listener = (Socket)ar.AsyncState;
                Socket handler;
                try
                {
                    handler = listener.EndAccept(ar);
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                catch (SocketException)
                {
                    return;
                }
                // Starting the next accept before waiting for data lets other clients connect
                // while this one has sent nothing yet.
                if (IsListening)
                {
                    _ = listener.BeginAccept(ConnectionAccepted, listener);
                }

                // Polls with a sleep between checks until bytes arrive or listening stops.
                while (IsListening && handler.Available <= 0)
                {
                    Thread.Sleep(EmbeddedDataReader.ReadInt32(6224));
                }

                // The buffer is sized to the bytes available at this moment; any later bytes are
                // added in DataReceived.
                byte[] receiveBuffer = new byte[handler.Available];
                _ = handler.BeginReceive(receiveBuffer, 0, receiveBuffer.Length, SocketFlags.None, DataReceived, Tuple.Create(handler, receiveBuffer));
            }

            /// <summary>
            /// Completes one read, grows the buffer and reads again while more bytes are waiting,
            /// and otherwise turns the whole buffer into a Datagram and keeps the connection for a
            /// reply.
            /// </summary>
            private void DataReceived(IAsyncResult ar)
            {
                Tuple<Socket, byte[]> state = (Tuple<Socket, byte[]>)ar.AsyncState;
                Socket handler = state.Item1;
                byte[] receiveBuffer = state.Item2;
                int readBytesLength;
                try
                {
                    readBytesLength = handler.EndReceive(ar);
                }
                catch (SocketException ex)
                {
                    Log.Trace(() => ex.StackTrace);
                    handler.Close();
                    return;
                }
                if (IsListening)
                {
                    // Example: a 10-byte buffer with 5 more bytes waiting is resized to 15 and the
                    // next read fills offsets 10 to 14.
                    if (handler.Available > 0)
                    {
                        int newBufferSize = receiveBuffer.GetUpperBound(0) + 1;
                        Array.Resize(ref receiveBuffer, newBufferSize + handler.Available);
                        _ = handler.BeginReceive(receiveBuffer, newBufferSize, receiveBuffer.Length - newBufferSize, SocketFlags.None, DataReceived, Tuple.Create(handler, receiveBuffer));
                        return;
                    }

                    if (receiveBuffer != null)
                    {
                        IPEndPoint tcpExternalAddress = (IPEndPoint)handler.RemoteEndPoint;
                        Datagram details = new Datagram(new List<byte>(receiveBuffer), tcpExternalAddress.Address.ToString(), ProtocolType.Tcp);
                        // DuplicateAndClose closes this handle and the stored Socket wraps the
                        // duplicate; a second message from the same address and port replaces the
                        // earlier entry.
                        lock (tcpClientSockets) tcpClientSockets[details.Address + ":" + tcpExternalAddress.Port] = new Socket(handler.DuplicateAndClose(Process.GetCurrentProcess().Id));
                        details.Port = tcpExternalAddress.Port;

                        // The socket is stored before the handler runs, so a reply sent from the
                        // handler can find it.
                        _ = datagramCallback.BeginInvoke(details, null, null);
                    }
                }
            }

            /// <summary>
            /// Sends the payload to Address:Port through the listener's own UDP client, splitting
            /// it into fixed-size datagrams whose sizes come from embedded data.
            /// </summary>
            private void SendUdp(Datagram datagram)
            {
                try
                {
                    Log.Debug(() => "Sending data over UDP.");
                    IPEndPoint endPoint = new IPEndPoint(IPAddress.Parse(datagram.Address), datagram.Port);
                    Log.Debug(() => "Remote endpoint created.");
                    // Each pass copies a chunk from the front of the list and removes it, so the
                    // caller's Payload shrinks as it is sent.
                    while (datagram.Payload != null && datagram.Payload.Count >= EmbeddedDataReader.ReadInt32(6292))
                    {
                        Log.Debug(() => "Sending payload chunk.");
                        byte[] chunk = new byte[EmbeddedDataReader.ReadInt32(6268)];
                        datagram.Payload.CopyTo(0, chunk, 0, EmbeddedDataReader.ReadInt32(6280));
                        datagram.Payload.RemoveRange(0, EmbeddedDataReader.ReadInt32(6288));
                        _ = udpClient.Send(chunk, chunk.Length, endPoint);
                    }

                    // Whatever is left after the loop goes out as one last, shorter datagram; an
                    // empty remainder sends nothing.
                    if (datagram.Payload != null)
                    {
                        if (datagram.Payload.Count > 0)
                        {
                            Log.Debug(() => "Sending remaining payload.");
                            _ = udpClient.Send(datagram.Payload.ToArray(), datagram.Payload.Count, endPoint);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Failures are logged only at debug level and nothing is returned, so callers
                    // cannot tell that a UDP send failed.
                    Log.Debug(() => "UDP send to " + datagram.Address + " failed: " + ex.Message + "\r\n" + ex.StackTrace);
                }
            }

            /// <summary>
            /// Replies on the connection stored for "address:port" by DataReceived, then
            /// disconnects and closes it; the entry is removed first, so each received TCP message
            /// can be answered once.
            /// </summary>
            private void SendTcp(Datagram datagram)
            {
                try
                {
                    Log.Debug(() => "Sending data over TCP.");
                    Socket tcpClientSocket;
                    lock (tcpClientSockets) if (tcpClientSockets.TryGetValue(datagram.Address + ":" + datagram.Port, out tcpClientSocket)) tcpClientSockets.Remove(datagram.Address + ":" + datagram.Port);
                    Log.Trace(() => string.Format("Sending to {0}: {1} bytes on port {2}.", datagram.Address, datagram.Payload.Count, datagram.Port));
                    int sentBytes = tcpClientSocket.SendTo(datagram.Payload.ToArray(), 0, datagram.Payload.Count, SocketFlags.None, new IPEndPoint(IPAddress.Parse(datagram.Address), datagram.Port));
                    Log.Trace(() => string.Format("{0} bytes sent.", sentBytes));
                    Log.Debug(() => "Disconnecting TCP socket.");
                    // The reuse flag passed to Disconnect is true when the embedded value is
                    // non-zero.
                    tcpClientSocket.Disconnect(EmbeddedDataReader.ReadInt32(6308) != 0);
                    tcpClientSocket.Close();
                    Log.Debug(() => "TCP socket closed.");
                }
                catch (Exception ex)
                {
                    Log.Error("Exception SendTCP():\r\n" + ex.Message + "\r\n" + ex.StackTrace);
                }
            }

            /// <summary>
            /// Copies the event to a local so a subscriber removed on another thread between the
            /// check and the call cannot make it null.
            /// </summary>
            private void RaiseDatagramReceived(Datagram details)
            {
                DatagramReceivedHandler handler = DatagramReceived;
                if (handler == null)
                {
                    return;
                }

                handler(details);
            }

            /// <summary>
            /// Picks the send path from the datagram's protocol; protocols other than TCP and UDP
            /// are ignored.
            /// </summary>
            public void Send(Datagram details)
            {
                ProtocolType protocol = details.Protocol;
                if (protocol == ProtocolType.Tcp)
                {
                    SendTcp(details);
                    return;
                }

                if (protocol == ProtocolType.Udp)
                {
                    SendUdp(details);
                }
            }

            /// <summary>
            /// StopListening runs only on the first call with disposing set; later calls just keep
            /// disposed true.
            /// </summary>
            protected void ReleaseResources(bool disposing)
            {
                if (!disposed)
                {
                    if (disposing)
                    {
                        StopListening();
                    }
                }

                disposed = true;
            }

            public void Dispose()
            {
                ReleaseResources(true);
                GC.SuppressFinalize(this);
            }
        }

        /// <summary>
        /// Client side: sends a request to Address on listeningPort and returns the peer's reply in
        /// the same Datagram.
        /// </summary>
        internal class SocketSender : UdpEndpointBase
        {
            /// <summary>
            /// The numeric values matter because results are cast from integers read from embedded
            /// data.
            /// </summary>
            public enum SendResult : int
            {
                TIMEOUT = 0,
                DATA = 1,
                ERROR = 2,
                EXCEPTION = 3,
            }

            public SocketSender(int listeningPort) : base(listeningPort)
            {
            }

#pragma warning disable CA1031 // Do not catch general exception types
            /// <summary>
            /// On return, details.Payload holds the reply, or is empty when nothing usable came
            /// back; other protocols throw.
            /// </summary>
            public SendResult SendData(ref Datagram details, int sendDataTimeout, int perTimeout)
            {
                ProtocolType protocol = details.Protocol;
                if (protocol == ProtocolType.Tcp)
                {
                    return SendTCP(ref details, sendDataTimeout, perTimeout);
                }

                if (protocol == ProtocolType.Udp)
                {
                    return SendUDP(ref details, sendDataTimeout);
                }

                throw new Exception("INTERNAL ERROR: Invalid protocol.");
            }

            /// <summary>
            /// Uses a new UDP socket for each call; the request list is cleared after sending and
            /// replaced by the reply when one arrives within the timeout.
            /// </summary>
            private SendResult SendUDP(ref Datagram details, int sendDataTimeout)
            {
                using (Socket connectedSocket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp))
                {
                    // Default result used when no later branch assigns one, for example when the
                    // poll succeeds but no bytes are available.
                    SendResult returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6348);

                    try
                    {
                        IPEndPoint connectTo = new IPEndPoint(IPAddress.Parse(details.Address), listeningPort);

                        // IsClosing is checked before the send, after it and before the receive,
                        // so a shutdown that starts mid-call ends the call at the next check.
                        if (IsClosing)
                        {
                            connectedSocket.Shutdown((SocketShutdown)EmbeddedDataReader.ReadInt32(6352));
                            details.Payload.Clear();
                            return (SendResult)EmbeddedDataReader.ReadInt32(6356);
                        }

                        _ = connectedSocket.SendTo(details.Payload.ToArray(), details.Payload.Count, SocketFlags.None, connectTo);
                        details.Payload.Clear();

                        if (IsClosing)
                        {
                            connectedSocket.Shutdown((SocketShutdown)EmbeddedDataReader.ReadInt32(6364));
                            details.Payload.Clear();
                            return (SendResult)EmbeddedDataReader.ReadInt32(6368);
                        }

                        // Socket.Poll takes microseconds, so the timeout argument is scaled by a
                        // factor from embedded data before waiting for a reply.
                        if (connectedSocket.Poll(sendDataTimeout * EmbeddedDataReader.ReadInt32(6372), SelectMode.SelectRead))
                        {
                            int bytesAvailable = connectedSocket.Available;
                            if (bytesAvailable > 0)
                            {
                                // The reply buffer is sized from Available, so one ReceiveFrom
                                // reads the pending datagram.
                                details.Payload.Capacity = bytesAvailable;
                                if (IPAddress.Parse(details.Address).Equals(connectTo.Address))
                                {
                                    if (IsClosing)
                                    {
                                        connectedSocket.Shutdown((SocketShutdown)EmbeddedDataReader.ReadInt32(6388));
                                        details.Payload.Clear();
                                        return (SendResult)EmbeddedDataReader.ReadInt32(6392);
                                    }

                                    byte[] replyBuffer = new byte[details.Payload.Capacity];
                                    EndPoint replyFrom = connectTo;
                                    _ = connectedSocket.ReceiveFrom(replyBuffer, SocketFlags.None, ref replyFrom);

                                    if (replyBuffer.Length != 0)
                                    {
                                        returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6400);
                                        // The request list is replaced rather than filled, so the
                                        // reply never mixes with earlier bytes.
                                        details.Payload = new List<byte>(replyBuffer);
                                    }
                                }
                            }
                        }
                        else
                        {
                            returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6404);
                        }

                        connectedSocket.Shutdown((SocketShutdown)EmbeddedDataReader.ReadInt32(6408));
                    }
                    catch (Exception ex)
                    {
                        // Any exception, including a bad address, gives this result and an empty
                        // payload, and is only traced.
                        returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6412);
                        details.Payload.Clear();
                        Log.Trace(() => ex.StackTrace);
                    }

                    return returnCode;
                }
            }

            /// <summary>
            /// Connects, sends the whole payload, waits up to abortTimeout × perTimeout
            /// milliseconds for reply bytes, then reads all available bytes into details.Payload.
            /// </summary>
            private SendResult SendTCP(ref Datagram details, int abortTimeout, int perTimeout)
            {
                SendResult returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6416);

                try
                {
                    EndPoint endPoint = new IPEndPoint(IPAddress.Parse(details.Address), listeningPort);

                    using (Socket clientSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                    {
                        clientSocket.Connect(endPoint);
                        _ = clientSocket.Send(details.Payload.ToArray(), 0, details.Payload.Count, SocketFlags.None);

                        Stopwatch swSendTime = new Stopwatch();

                        // A zero or negative perTimeout is replaced by a default from embedded
                        // data, so the wait limit never comes from a non-positive factor.
                        if (perTimeout <= 0)
                        {
                            perTimeout = EmbeddedDataReader.ReadInt32(6444);
                        }

                        swSendTime.Start();

                        // Example: abortTimeout 5 and perTimeout 200 allow up to 1000 ms, checked
                        // between sleeps, before giving up on a reply.
                        while (swSendTime.ElapsedMilliseconds < (abortTimeout * perTimeout) &&
                                clientSocket.Available <= 0)
                        {
                            Thread.Sleep(EmbeddedDataReader.ReadInt32(6448));
                        }
                        swSendTime.Stop();

                        // The result is set from the stopwatch, not from Available, so a reply
                        // that arrives exactly at the limit still counts as a timeout.
                        if (swSendTime.ElapsedMilliseconds >= (abortTimeout * perTimeout))
                        {
                            returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6456);
                        }

                        // Unless the result equals the value read here, the request bytes are
                        // cleared and replaced by what the peer sent.
                        if (returnCode != (SendResult)EmbeddedDataReader.ReadInt32(6460))
                        {
                            details.Payload.Clear();

                            // Reads repeatedly with a pause between reads so bytes still arriving
                            // are added to the same payload; reading stops once none are waiting
                            // after a pause.
                            while (clientSocket.Available > 0)
                            {
                                int bytesAvailable = clientSocket.Available;
                                byte[] replyBuffer = new byte[bytesAvailable];
                                int bytesReceived = clientSocket.Receive(replyBuffer, 0, bytesAvailable, SocketFlags.None);

                                if (replyBuffer.Length != 0)
                                {
                                    details.Payload.AddRange(replyBuffer);
                                }

                                Thread.Sleep(EmbeddedDataReader.ReadInt32(6476));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Connect, send and receive failures all give this result; the payload may
                    // still hold the request.
                    returnCode = (SendResult)EmbeddedDataReader.ReadInt32(6484);
                    Log.Trace(() => ex.StackTrace);
                }

                return returnCode;
            }
        }
    }
}
