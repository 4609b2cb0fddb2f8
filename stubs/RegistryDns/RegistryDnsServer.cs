// DNS registry stand-in: a DNS server over UDP on 127.0.0.1 that answers the engine's registry TXT queries
// (see IxmebexDnsProtocol in 002) from a data file, re-read on each query, plus lines typed on standard input:
//   q.EDGEID.PIN.ZONE              -> TXT "ack=1" and the data lines for every edge and for EDGEID
//                                     (activate= only when PIN is not "-"; action=ID:TYPE until a status came for ID)
//   s.EDGEID.ACTIONID.STATUS.ZONE  -> records the status (printed as "STATUS EDGEID ACTIONID STATUS"), TXT "ack=1"
//   f.EDGEID.EXITCODE.ZONE         -> records the fatal error (printed as "FATAL EDGEID EXITCODE"), TXT "ack=1"
// Any other name is NXDOMAIN; any zone is accepted.
//   usage: mono RegistryDns.exe [port=18053] [dataFile=registry.txt beside the exe]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace RegistryDns
{
    public class RegistryDnsServer : IDisposable
    {
        private readonly UdpClient _udp;
        private readonly string _dataFile;
        private readonly List<string> _typedLines = new List<string>();

        public RegistryDnsServer(int port, string dataFile)
        {
            _dataFile = dataFile;
            _udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
        }

        /// <summary>Every status reported: (EdgeId, action ID, status), oldest first.</summary>
        public List<Tuple<string, string, string>> Statuses { get; } = new List<Tuple<string, string, string>>();

        /// <summary>Every fatal error reported: (EdgeId or "-", exit code).</summary>
        public List<Tuple<string, string>> Fatals { get; } = new List<Tuple<string, string>>();

        public int Queries { get; private set; }

        public void Start() => Task.Run(Serve);

        public void AddLine(string line)
        {
            lock (_typedLines)
                _typedLines.Add(line);
        }

        public void Dispose() => _udp.Close();

        private async Task Serve()
        {
            while (true)
            {
                UdpReceiveResult request;
                try { request = await _udp.ReceiveAsync(); }
                catch (ObjectDisposedException) { return; }
                catch (SocketException) { continue; }
                try
                {
                    var answer = Answer(request.Buffer);
                    if (answer != null)
                        await _udp.SendAsync(answer, answer.Length, request.RemoteEndPoint);
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"bad query from {request.RemoteEndPoint}: {ex.Message}");
                }
            }
        }

        private byte[] Answer(byte[] query)
        {
            if (query.Length < 12 || (query[2] & 0x80) != 0 || (query[4] << 8 | query[5]) != 1)
                return null;
            var labels = new List<string>();
            var pos = 12;
            for (int length; (length = query[pos]) != 0; pos += 1 + length)
                labels.Add(Encoding.UTF8.GetString(query, pos + 1, length));
            var questionEnd = pos + 5;
            var type = query[pos + 1] << 8 | query[pos + 2];
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} query {string.Join(".", labels)} type {type}");

            List<string> values = null;
            if (labels.Count >= 3 && labels[0] == "q")
                values = Lookup(labels[1], labels[2] != "-");
            else if (labels.Count >= 4 && labels[0] == "s")
            {
                lock (Statuses)
                    Statuses.Add(Tuple.Create(labels[1], labels[2], labels[3]));
                Console.WriteLine($"STATUS {labels[1]} {labels[2]} {labels[3]}");
                values = new List<string> { "ack=1" };
            }
            else if (labels.Count >= 3 && labels[0] == "f")
            {
                lock (Fatals)
                    Fatals.Add(Tuple.Create(labels[1], labels[2]));
                Console.WriteLine($"FATAL {labels[1]} {labels[2]}");
                values = new List<string> { "ack=1" };
            }
            if (type != 16 && type != 255 && values != null)
                values.Clear();

            var answer = new List<byte>(query.Take(questionEnd));
            answer[2] = (byte)(0x84 | (query[2] & 0x01));
            answer[3] = (byte)(values == null ? 3 : 0);
            answer[6] = 0;
            answer[7] = (byte)(values?.Count ?? 0);
            answer[8] = answer[9] = answer[10] = answer[11] = 0;
            foreach (var value in values ?? new List<string>())
            {
                var bytes = Encoding.UTF8.GetBytes(value);
                answer.AddRange(new byte[] { 0xC0, 12, 0, 16, 0, 1, 0, 0, 0, 0, 0, (byte)(bytes.Length + 1), (byte)bytes.Length });
                answer.AddRange(bytes);
            }
            return answer.ToArray();
        }

        private List<string> Lookup(string edgeId, bool withPin)
        {
            Queries++;
            List<string> lines;
            lock (_typedLines)
                lines = (File.Exists(_dataFile) ? File.ReadAllLines(_dataFile) : new string[0]).Concat(_typedLines).ToList();
            var values = new List<string> { "ack=1" };
            foreach (var raw in lines.Select(x => x.Trim()).Where(x => x.Length > 0 && !x.StartsWith("#")))
            {
                var line = raw;
                var space = line.IndexOf(' ');
                if (space > 0 && space < line.IndexOf('='))
                {
                    if (!line.Substring(0, space).Equals(edgeId, StringComparison.OrdinalIgnoreCase))
                        continue;
                    line = line.Substring(space + 1).Trim();
                }
                if (line.StartsWith("activate=") && !withPin)
                    continue;
                if (line.StartsWith("action=") && ActionReported(edgeId, line.Substring(7).Split(':')[0]))
                    continue;
                values.Add(line);
            }
            return values;
        }

        private bool ActionReported(string edgeId, string actionId)
        {
            lock (Statuses)
                return Statuses.Any(x => x.Item1.Equals(edgeId, StringComparison.OrdinalIgnoreCase) && x.Item2 == actionId);
        }
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 18053;
            var dataFile = Path.GetFullPath(args.Length > 1 ? args[1]
                : Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), "registry.txt"));
            using (var server = new RegistryDnsServer(port, dataFile))
            {
                server.Start();
                Console.WriteLine($"DNS registry stand-in on udp 127.0.0.1:{port} answering from {dataFile}; RegistrationServer: 127.0.0.1:{port}");
                Console.WriteLine("Type data lines (e.g. action=7:Restart) to add them; stop with Ctrl-C.");
                string line;
                while ((line = Console.ReadLine()) != null)
                    server.AddLine(line);
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            return 0;
        }
    }
}
