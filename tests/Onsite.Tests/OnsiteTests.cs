using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Scanning;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Configuration;
using System.Threading.Tasks;
using System.Threading;
using System.Net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using AuditExport;
using BriroVan.Engine;
using DataConversion;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.PELRARIO.Common;
using Lextm.SharpSnmpLib;
using PrinterAudit;
using Xunit;

namespace Onsite.Tests
{
    public class OnsiteTests
    {
        [Fact]
        public void MeterValuesFromTextKeepTheirState()
        {
            Assert.Equal(PFValueState.Enum.NotExist, PFDataValue.CreateMeterFromString(null).valuestate);
            Assert.Equal(PFValueState.Enum.OtherError, PFDataValue.CreateMeterFromString("  ").valuestate);
            Assert.Equal(PFValueState.Enum.OtherError, PFDataValue.CreateMeterFromString("-5", true).valuestate);
            Assert.Equal(PFValueState.Enum.Complete, PFDataValue.CreateMeterFromString("12345").valuestate);
            Assert.Equal(PFValueState.Enum.OtherError, PFDataValue.CreateMeterFromString("n/a").valuestate);
        }

        [Fact]
        public void CollectedValuesBecomeScannedDataByKind()
        {
            var values = new Dictionary<string, PFDataValue>
            {
                ["errors"] = new PFDataValueErrors(PFValueState.Enum.OtherError, new SerializableDictionary<string, string>[0]),
                ["count"] = new NumericDataValue(PFValueState.Enum.Complete, 42),
                ["name"] = PFDataValue.CreateValueFromString("printer"),
            };

            var data = values.ToScannedData().ToDictionary(d => d.Id);

            Assert.Equal("Errors", data["errors"].DataType);
            Assert.Equal("Record", data["count"].DataType);
            Assert.Equal(42, data["count"].Data);
            Assert.Equal("Value", data["name"].DataType);
            Assert.Equal("printer", data["name"].Data);
        }

        [Fact]
        public void SnmpResultsBecomeMibResultsWithTheirState()
        {
            var logger = AppendedLogger.GetLogger("Onsite.Tests");
            var oid = new ObjectIdentifier("1.3.6.1.2.1.1.5.0");

            var timeout = new SnmpErrorResult { RequestedOid = oid, Exception = new SnmpTimeoutException(null, "GET", oid, TimeSpan.FromSeconds(1)) }.ToMibResult(null, logger, false);
            Assert.Equal(PFValueState.Enum.Failed, timeout.ValueState);
            Assert.Equal(string.Empty, timeout.ReturnedValue);

            var missing = new SnmpResult<object> { RequestedOid = oid, ResultType = SnmpType.NoSuchObject }.ToMibResult(null, logger, false);
            Assert.Equal(PFValueState.Enum.Voiding, missing.ValueState);
            Assert.Equal("1.3.6.1.2.1.1.5.0", missing.OidString);

            var counter = new SnmpResult<int> { RequestedOid = oid, ResultType = SnmpType.Integer32, TypedResult = 7 }.ToMibResult(null, logger, false);
            Assert.Equal(PFValueState.Enum.Ignore, counter.ValueState);
            Assert.Equal("7", counter.ReturnedValue);
        }

        [Fact]
        public void ValuesAreRoundedToFourDecimalsBeforeBecomingCounters()
        {
            Assert.Equal(4, AuditExport.ValueConverter.ConvertValue(3.99996, typeof(int)));
            Assert.Equal(42, AuditExport.ValueConverter.ConvertValue("42", typeof(int)));
            Assert.Null(AuditExport.ValueConverter.ConvertValue(null, typeof(int)));
        }

        [Fact]
        public void AuditFieldsAreCleaned()
        {
            var audit = new PrinterAuditData(new[] { AuditField.SerialNumber, AuditField.Model });

            audit[AuditField.SerialNumber] = "\u00EF\u00BB\u00BFAB12\u0001 ";
            audit[AuditField.Model] = " LaserPrinter 9000\r\n";

            Assert.Equal("AB12", audit[AuditField.SerialNumber]);
            Assert.Equal("LaserPrinter 9000", audit[AuditField.Model]);
        }

        [Fact]
        public void AuditExportSerializesFieldsAndSubGroupsByNumber()
        {
            var device = new PrinterAuditData(new[] { AuditField.Model, AuditField.PageCountTotal, AuditField.HostName });
            device[AuditField.Model] = "LaserPrinter 9000";
            device[AuditField.PageCountTotal] = 1234;
            var toner = new PrinterAuditData(new[] { AuditField.ConsumableName, AuditField.ConsumableLevel });
            toner[AuditField.ConsumableName] = "Black Toner";
            toner[AuditField.ConsumableLevel] = 80;
            device.SubGroups[AuditGroup.Consumables] = new[] { toner };

            var writer = new StringWriter();
            new XmlSerializer(typeof(ExportDataItem)).Serialize(writer, AuditExporter.ToExportItem(device));
            var item = (ExportDataItem)new XmlSerializer(typeof(ExportDataItem)).Deserialize(new StringReader(writer.ToString()));

            Assert.Equal(new[] { ((int)AuditField.Model, "LaserPrinter 9000"), ((int)AuditField.PageCountTotal, "1234") }, item.Values.Select(v => (v.Key, v.Value)));
            Assert.Equal((int)AuditGroup.Consumables, item.SubGroups.Single().Key);
            Assert.Equal(new[] { "Black Toner", "80" }, item.SubGroups.Single().Items.Single().Values.Select(v => v.Value));
        }

        [Fact]
        public async Task AnOnsiteScanEndsWhereTheHiddenDataStopsIt()
        {
            // as the engine reaches it: the console passes the fallback assembly to the scan-runner factory
            using (var snmp = new AsyncSnmp(DefaultIxmebexConfig.Default))
            {
                var runner = new ScanRunnerFactory(snmp, WebRequest.DefaultWebProxy, new[] { typeof(OnsiteScanFactory).Assembly }).GetScanRunner("onsite;");
                Assert.IsType<OnsiteScan>(runner);
                var device = new SnmpDevice(SnmpEndpoint.CreateFromProperties(new IPEndPoint(IPAddress.Loopback, 161), new SnmpProperties { Version = SnmpVersion.V1, V1Community = "public" }));
                var log = new NLog.Targets.MemoryTarget { Layout = "${logger}|${exception:format=ToString}" };
                NLog.Config.SimpleConfigurator.ConfigureForTargetLogging(log, NLog.LogLevel.Error);
                Assert.Null(await runner.Execute(device, CancellationToken.None));
                Assert.StartsWith("OnsiteScanRunner|System.TypeInitializationException: The type initializer for 'PrinterAudit.EncodedStrings' threw", Assert.Single(log.Logs));
            }
            var check = Assert.Throws<TypeInitializationException>(() => IntegrityGuard.ThrowIfInvalid());
            Assert.Equal("PrinterAudit.EncodedStrings", ((TypeInitializationException)check.InnerException).TypeName);
        }
    }
}
