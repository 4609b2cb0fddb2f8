/*
 * Wraps a UdpClient bound to an OS-chosen port on all interfaces and runs one long-lived
 * background loop that keeps receiving datagrams until disposed. Each received packet is handed to
 * OnReceive subscribers on a thread-pool task, so handlers may run concurrently and in any order.
 * Send writes a whole datagram or throws IncompleteSendException. The cancellation source is
 * shared between the receive loop and Dispose, which cancels it to stop the loop before closing
 * the socket.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using NLog;

namespace IXMEBEX.Edge.Engine.Communication
{
    public class AsyncUdpSocket : IDisposable
    {
        private static readonly Logger Logger = LogManager.GetLogger("UDP");
        protected UdpClient Client { get; set; }
        /// <summary>
        /// Cancelled by Dispose; its token guards the wait inside the receive loop and is also
        /// passed to StartNew.
        /// </summary>
        protected CancellationTokenSource Cancellation { get; set; }

        public AsyncUdpSocket() : this(AddressFamily.InterNetwork) { }
        public AsyncUdpSocket(AddressFamily addressFamily)
        {
            // The token source must exist before the loop starts, since the loop reads
            // Cancellation.Token on every pass.
            Cancellation = new CancellationTokenSource();
            Client = CreateUdpClient(addressFamily);
            Logger.Trace(() => $"{addressFamily} Listening on {LocalEndPoint}");

            // LongRunning asks for a dedicated thread, as this loop blocks in WaitAny for its
            // whole life.
            Task.Factory.StartNew(
                () =>
                {
                    while (true)
                    {
                        Task<UdpReceiveResult> receiveTask;
                        try
                        {
                            receiveTask = Client.ReceiveAsync();
                            // WaitAny does not throw when the receive faults; that fault is read
                            // from the task below. It throws OperationCanceledException once
                            // Dispose cancels the token, which ends the loop.
                            Task.WaitAny(new Task[] { receiveTask }, Cancellation.Token);
                        }
                        catch (OperationCanceledException)
                        {
                            Logger.Trace(() => "Receiving canceled, listening stopped");
                            return;
                        }
                        catch (SocketException ex)
                        {
                            // Socket errors are only logged and the loop goes on listening.
                            Logger.Debug(() => $"Received exception: {ex.Message}");
                            continue;
                        }
                        catch (AggregateException ex)
                        {
                            Logger.Debug(() => $"Received exception: {ex.InnerException.Message}");
                            continue;
                        }
                        catch (Exception ex)
                        {
                            // Any other exception ends the loop for good, so no further packets
                            // are received.
                            Logger.Debug(() => $"Received exception unhandled: {ex}");
                            return;
                        }

                        if (receiveTask.IsFaulted)
                        {
                            Logger.Debug(() => $"Received faulted: {receiveTask.Exception?.Message}");
                            continue;
                        }

                        if (receiveTask.Status == TaskStatus.RanToCompletion)
                        {
                            var packet = receiveTask.Result;
                            Logger.Trace(()=> $"Received {packet.Buffer.Length} bytes from {packet.RemoteEndPoint}");
                            // Handlers run on a separate pool task so a slow subscriber does not
                            // hold up the next receive; an exception thrown by a handler stays
                            // inside that task.
                            Task.Run(() => OnReceive?.Invoke(this, packet));
                            continue;
                        }

                        if (receiveTask.IsCanceled)
                        {
                            Logger.Debug("Received cancellation");
                            return;
                        }
                    }// while
                }, Cancellation.Token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <summary>
        /// Binding to port 0 lets the OS pick a free port; this reads the port actually assigned.
        /// </summary>
        public IPEndPoint LocalEndPoint => (IPEndPoint) Client.Client.LocalEndPoint;

        public virtual event EventHandler<UdpReceiveResult> OnReceive;
        public virtual async Task<bool> Send(IPEndPoint ipEndPoint, byte[] data)
        {
            var sent = await Client.SendAsync(data, data.Length, ipEndPoint);
            Logger.Trace(()=>$"Sent {sent} of {data.Length} bytes to {ipEndPoint}");
            // Returns true only when the full length was sent; any shorter count throws, so the
            // method has no false result.
            if (sent != data.Length)
                throw new IncompleteSendException(sent, data.Length, ipEndPoint);
            return true;
        }

        public virtual void Dispose()
        {
            // Cancelling before closing lets the loop exit through its cancellation path; the
            // token source is disposed last, after both.
            Cancellation.Cancel();
            Client.Close();
            Cancellation.Dispose();
        }

        public class IncompleteSendException : Exception
        {
            public IncompleteSendException(int bytesSent, int bytesTotal, IPEndPoint endpoint) : base(
                $"Only {bytesSent} of {bytesTotal} bytes were sent to {endpoint}")
            {
                BytesSent = bytesSent;
                BytesTotal = bytesTotal;
                Endpoint = endpoint;
            }

            public int BytesSent { get; }
            public int BytesTotal { get; }
            public IPEndPoint Endpoint { get; }
        }

        #region Helpers

        protected static UdpClient CreateUdpClient(AddressFamily addressFamily)
        {
            // Only IPv4 and IPv6 are accepted, and both bind to the wildcard address with port 0.
            switch (addressFamily)
            {
                case AddressFamily.InterNetwork:
                    return new UdpClient(new IPEndPoint(IPAddress.Any, 0));
                case AddressFamily.InterNetworkV6:
                    return new UdpClient(new IPEndPoint(IPAddress.IPv6Any, 0));
                default:
                    throw new ArgumentOutOfRangeException(nameof(addressFamily), "Unsupported address family");
            }
        }
        #endregion
    }
}
