using System.Net;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;
using IXMEBEXEdgeEngine.Tests;
using Xunit;

namespace IXMEBEX.Edge.Engine.Tests
{
    /// <summary>Runs stubs/snmpd/start.sh (snmpd on udp:127.0.0.1:161, needs root) and builds the engine's SNMP objects as EdgeEngine does.</summary>
    public class SnmpStandIn
    {
        public static readonly IPEndPoint Agent = new IPEndPoint(IPAddress.Loopback, 161);

        public SnmpStandIn()
        {
            Run("start");
            Snmp = new AsyncSnmp(new EffectiveIxmebexConfig(new IxmebexConfig { SnmpTimeout = 1000, SnmpRetries = 1 }, DefaultIxmebexConfig.Default));
            Scans = new ScanRunnerFactory(Snmp, WebRequest.DefaultWebProxy, new System.Reflection.Assembly[0]);
        }

        public AsyncSnmp Snmp { get; }
        public ScanRunnerFactory Scans { get; }

        public static SnmpDevice Device(int port = 161) =>
            new SnmpDevice(SnmpEndpoint.CreateFromProperties(new IPEndPoint(IPAddress.Loopback, port),
                new SnmpProperties { Version = SnmpVersion.V1, V1Community = "public" }));

        public static void Run(string verb)
        {
            using (var process = StandIn.Start("snmpd/start.sh", verb, null))
            {
                process.WaitForExit();
                Assert.True(verb != "start" || process.ExitCode == 0, "snmpd stand-in did not start (stubs/snmpd/start.sh needs root and the snmpd package)");
            }
        }
    }

    [CollectionDefinition("snmpd")]
    public class SnmpdCollection : ICollectionFixture<SnmpStandIn> { }
}
