using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using NLog;

namespace IXMEBEX.Edge.Engine.Helpers.Dns
{
    /// <summary>
    /// The DNS registry protocol. Each question is a DNS TXT query (UDP) for a name under the registry's zone, sent to the
    /// servers of the last <see cref="RegistrationDnsServersChanged"/> in turn (Primary, then Fallback):
    ///   q.EDGEID.PIN.ZONE                  the registry's answer for this edge (PIN "-" when there is none to activate with)
    ///   s.EDGEID.ACTIONID.STATUS.ZONE      an action's <see cref="RegistryActions.ExpectedActionStatus"/>
    ///   f.EDGEID.EXITCODE.ZONE             a fatal error the engine stops with (EDGEID "-" when unknown)
    /// Each TXT string of the answer is one key=value: ack=1, hub=URL, activate=URL, update=URL, pin=PIN, action=ID:TYPE,
    /// error=CODE:TEXT (all but ack, update and pin may repeat); NXDOMAIN is an answer without values.
    /// The zone is the host of RegistrationServer; a "host:port" RegistrationServer also names the registry's DNS server.
    /// </summary>
    public class IxmebexDnsProtocol
    {
        private static readonly Random QueryIds = new Random();
        private IReadOnlyList<IPEndPoint> _servers = new IPEndPoint[0];

        public IxmebexDnsProtocol(IIxmebexConfig config, MessageBus bus)
        {
            Config = config;
            bus.Subscribe<RegistrationDnsServersChanged>(changed =>
                _servers = (changed.Primary ?? new IPEndPoint[0]).Concat(changed.Fallback ?? new IPEndPoint[0]).ToList());
        }

        protected IIxmebexConfig Config { get; }

        public string RegistrationServer => Config.RegistrationServer.DefaultIfNullOrWhitespace(DefaultIxmebexConfig.RegistrationServer);

        /// <summary>The registry's zone and, for "host:port", the port of its own DNS server.</summary>
        public static string SplitServer(string registrationServer, out int? port)
        {
            var colon = registrationServer.LastIndexOf(':');
            port = colon > 0 && int.TryParse(registrationServer.Substring(colon + 1), out var p) ? p : (int?)null;
            return port.HasValue ? registrationServer.Substring(0, colon) : registrationServer;
        }

        public Task<DnsRegistryResponse> Query(ILogger logger, string edgeId, string pin)
            => Ask(logger, "q", edgeId, string.IsNullOrWhiteSpace(pin) ? "-" : pin);

        public async Task<bool> Status(ILogger logger, string edgeId, string actionId, string status)
            => (await Ask(logger, "s", edgeId, actionId, status).ConfigureAwait(false)).Ack;

        public async Task<bool> Fatal(ILogger logger, string edgeId, ExitCode exitCode)
            => (await Ask(logger, "f", string.IsNullOrWhiteSpace(edgeId) ? "-" : edgeId, ((int)exitCode).ToString()).ConfigureAwait(false)).Ack;

        private async Task<DnsRegistryResponse> Ask(ILogger logger, params string[] labels)
        {
            var name = labels.Concat(SplitServer(RegistrationServer, out _).Split('.').Where(x => x.Length > 0)).ToArray();
            var timeout = Config.DnsTimeout ?? DefaultIxmebexConfig.DnsTimeout;
            Exception failure = new InvalidOperationException("No DNS server known for the registry " + RegistrationServer);
            foreach (var server in _servers)
            {
                try
                {
                    var values = await QueryTxt(server, name, timeout).ConfigureAwait(false);
                    logger.Trace(() => $"Registry {server} answered {string.Join(".", name)}: {string.Join(" ", values)}");
                    return Parse(values);
                }
                catch (Exception ex)
                {
                    logger.Debug($"Registry query {string.Join(".", name)} to {server} failed: {ex.Message}");
                    failure = ex;
                }
            }
            throw failure;
        }

        internal static DnsRegistryResponse Parse(IEnumerable<string> values)
        {
            var response = new DnsRegistryResponse();
            foreach (var value in values)
            {
                var equals = value.IndexOf('=');
                if (equals < 0)
                    continue;
                var text = value.Substring(equals + 1).Trim();
                switch (value.Substring(0, equals).Trim().ToLowerInvariant())
                {
                    case "ack": response.Ack = text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase); break;
                    case "hub": response.HubUrls.Add(text); break;
                    case "activate": response.ActivateUrls.Add(text); break;
                    case "update": response.UpdateUrl = text; break;
                    case "pin": response.Pin = text; break;
                    case "action": AddNumbered(response.Actions, text); break;
                    case "error": AddNumbered(response.Errors, text); break;
                }
            }
            return response;
        }

        private static void AddNumbered(Dictionary<int, string> values, string text)
        {
            var colon = text.IndexOf(':');
            if (colon > 0 && int.TryParse(text.Substring(0, colon), out var number))
                values[number] = text.Substring(colon + 1).Trim();
        }

        private static async Task<List<string>> QueryTxt(IPEndPoint server, string[] labels, int timeout)
        {
            int id;
            lock (QueryIds)
                id = QueryIds.Next(ushort.MaxValue);
            var query = new List<byte> { (byte)(id >> 8), (byte)id, 0x01, 0x00, 0, 1, 0, 0, 0, 0, 0, 0 };
            foreach (var label in labels)
            {
                var bytes = Encoding.UTF8.GetBytes(label);
                if (bytes.Length == 0 || bytes.Length > 63)
                    throw new ArgumentException($"'{label}' cannot be a DNS label");
                query.Add((byte)bytes.Length);
                query.AddRange(bytes);
            }
            query.AddRange(new byte[] { 0, 0, 16, 0, 1 });

            using (var udp = new UdpClient(server.AddressFamily))
            {
                await udp.SendAsync(query.ToArray(), query.Count, server).ConfigureAwait(false);
                var deadline = Task.Delay(timeout);
                while (true)
                {
                    var receive = udp.ReceiveAsync();
                    if (await Task.WhenAny(receive, deadline).ConfigureAwait(false) != receive)
                        throw new TimeoutException($"No answer within {timeout} ms");
                    var answer = receive.Result.Buffer;
                    if (answer.Length >= 12 && answer[0] == query[0] && answer[1] == query[1] && (answer[2] & 0x80) != 0)
                        return ReadTxt(answer);
                }
            }
        }

        private static List<string> ReadTxt(byte[] message)
        {
            var values = new List<string>();
            var rcode = message[3] & 0x0F;
            if (rcode == 3)
                return values;
            if (rcode != 0)
                throw new Exception($"DNS error code {rcode}");

            int questions = message[4] << 8 | message[5], answers = message[6] << 8 | message[7], pos = 12;
            for (var i = 0; i < questions; i++)
                pos = SkipName(message, pos) + 4;
            for (var i = 0; i < answers; i++)
            {
                pos = SkipName(message, pos);
                int type = message[pos] << 8 | message[pos + 1], length = message[pos + 8] << 8 | message[pos + 9];
                pos += 10;
                if (type == 16)
                    for (var p = pos; p < pos + length; p += 1 + message[p])
                        values.Add(Encoding.UTF8.GetString(message, p + 1, message[p]));
                pos += length;
            }
            return values;
        }

        private static int SkipName(byte[] message, int pos)
        {
            while (message[pos] != 0)
            {
                if ((message[pos] & 0xC0) == 0xC0)
                    return pos + 2;
                pos += 1 + message[pos];
            }
            return pos + 1;
        }
    }
}
