using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using RemoteDeviceAdmin.Client;
using RemoteDeviceAdmin.Common;
using RemoteDeviceAdminRelay;
using Xunit;

namespace RemoteDeviceAdmin.Tests
{
    // BeamClient against the relay stand-in on a free local port, serving a small HttpListener target.
    public class BeamClientTests : IDisposable
    {
        static readonly byte[] Page = Enumerable.Range(0, 3 * Constants.MaxBytesPerMessage + 123).Select(i => (byte)(i * 7)).ToArray();
        readonly Relay _relay = new Relay(FreePort(), TimeSpan.FromSeconds(1));
        readonly HttpListener _target = new HttpListener();
        readonly HttpClient _browser = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false });

        public BeamClientTests()
        {
            _relay.Start();
            _target.Prefixes.Add($"http://127.0.0.1:{FreePort()}/");
            _target.Start();
            Task.Run(ServeTarget);
        }

        static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        async Task ServeTarget()
        {
            while (_target.IsListening)
            {
                var ctx = await _target.GetContextAsync();
                _ = Task.Run(async () =>
                {
                    var body = Page;
                    if (ctx.Request.Url.AbsolutePath == "/slow") await Task.Delay(4000);
                    if (ctx.Request.Url.AbsolutePath == "/moved") { ctx.Response.Redirect(_target.Prefixes.First() + "next"); body = new byte[0]; }
                    if (ctx.Request.HttpMethod == "POST")
                    {
                        var ms = new System.IO.MemoryStream();
                        ctx.Request.InputStream.CopyTo(ms);
                        body = ms.ToArray();
                    }
                    try { ctx.Response.OutputStream.Write(body, 0, body.Length); ctx.Response.Close(); } catch (Exception) { }
                });
            }
        }

        Task<BeamClient> Connect() =>
            BeamClient.Create("edge-1", new Uri(_target.Prefixes.First()), new BeamClientOptions { Server = _relay.Url });

        [Fact]
        public async Task Page_is_relayed_in_acknowledged_chunks_of_at_most_MaxBytesPerMessage()
        {
            using (var client = await Connect())
            {
                var packets = new List<Tuple<int, bool>>();
                client.OnPacketSending += (request, httpRequest, httpResponse, bytes, complete) => packets.Add(Tuple.Create(bytes, complete));
                Assert.NotEqual(_relay.Url.Port, client.PublicUrl.Port);

                var body = await _browser.GetByteArrayAsync(new Uri(client.PublicUrl, "/index.html"));

                Assert.Equal(Page, body);
                Assert.Equal(new[] { Constants.MaxBytesPerMessage, Constants.MaxBytesPerMessage, Constants.MaxBytesPerMessage, 123 }, packets.Select(p => p.Item1));
                Assert.Equal(new[] { false, false, false, true }, packets.Select(p => p.Item2));
            }
        }

        [Fact]
        public async Task Request_body_arrives_in_chunks_and_is_sent_to_the_target()
        {
            using (var client = await Connect())
            {
                var chunks = new List<int>();
                client.OnChunkRecieved += (content, message, bytes, complete) => chunks.Add(content.Chunk);
                var upload = Page.Take(2 * Constants.MaxBytesPerMessage + 5).ToArray();

                var response = await _browser.PostAsync(new Uri(client.PublicUrl, "/echo"), new ByteArrayContent(upload));

                Assert.Equal(upload, await response.Content.ReadAsByteArrayAsync());
                Assert.Equal(new[] { 1, 2 }, chunks);
            }
        }

        [Fact]
        public async Task Redirect_to_the_target_is_rewritten_to_a_path_on_the_public_url()
        {
            using (var client = await Connect())
            {
                var response = await _browser.GetAsync(new Uri(client.PublicUrl, "/moved"));

                Assert.Equal(HttpStatusCode.Redirect, response.StatusCode);
                Assert.Equal("/next", response.Headers.Location.OriginalString);
            }
        }

        [Fact]
        public async Task Request_aborted_by_the_relay_ends_with_RequestAbortedException()
        {
            using (var client = await Connect())
            {
                var error = new TaskCompletionSource<Exception>();
                client.OnLoadUrlError += (request, httpRequest, httpResponse, e) => error.TrySetResult(e);

                var response = await _browser.GetAsync(new Uri(client.PublicUrl, "/slow"));

                Assert.Equal(HttpStatusCode.GatewayTimeout, response.StatusCode);
                Assert.IsType<RequestAbortedException>(await error.Task);
            }
        }

        [Fact]
        public async Task Session_ends_on_its_limit_on_inactivity_and_on_cancellation()
        {
            using (var client = await Connect())
            {
                Assert.Equal(BeamSessionEndReason.SessionLimit, await client.WaitAsync(TimeSpan.FromSeconds(0.5), TimeSpan.FromMinutes(1), CancellationToken.None));
                Assert.Equal(BeamSessionEndReason.Inactivity, await client.WaitAsync(TimeSpan.FromMinutes(1), TimeSpan.FromSeconds(0.5), CancellationToken.None));
                Assert.Equal(BeamSessionEndReason.Cancelled, await client.WaitAsync(TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1), new CancellationTokenSource(500).Token));
            }
        }

        public void Dispose()
        {
            _browser.Dispose();
            _target.Close();
            _relay.Dispose();
        }
    }
}
