/*
 * Identifies SNMP devices at an endpoint. A single sysDescr query acts as a probe, then a fixed
 * set of identification queries runs, and later a set of capability checks; the class also runs
 * scan instructions supplied by the server. Every query goes through ScanAsync, which gets a scan
 * runner per instruction id from the factory, gives SNMP runners discovery priority and flattens
 * their output into a string dictionary. Failures are stored as typed strings built from DataType
 * "SnmpError", and callers treat values starting with "[SnmpError]" as missing.
 * CheckMibWalkCriteria reads device.DiscoveryInfo, so it needs a device already filled in by
 * InitialQueryAsync.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Models;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Communication
{
    public class SnmpDiscoveryRunner
    {
        private readonly Scanning.ScanRunnerFactory _scanRunnerFactory;
        public SnmpDiscoveryRunner(Scanning.ScanRunnerFactory scanRunnerFactory)
        {
            _scanRunnerFactory = scanRunnerFactory;
        }

        /// <summary>
        /// Each id here is read back by exactly the same string in InitialQueryAsync, so an edited
        /// id must be edited there too or the dictionary indexer throws. "snmplocale" stores its
        /// data under the "language" and "characterset" keys, not under its own id.
        /// </summary>
        private static readonly IEnumerable<ScanInstruction> DefaultScanInstructions = new ScanInstruction[] {
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.system.sysName.ToStringTrimmed()),
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.system.sysObjectId.ToStringTrimmed()),
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtGeneralEntry.prtGeneralPrinterName.ToStringTrimmed()),
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceId.ToStringTrimmed()),
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceDescr.ToStringTrimmed()),
            new ScanInstruction("snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.privateEnterprise.ToStringTrimmed()),
            new ScanInstruction("snmplocale"),
        };

        /// <summary>
        /// The ids here are the keys CheckMibWalkCriteria reads from the scan result, so both
        /// places must change together.
        /// </summary>
        private static readonly IEnumerable<ScanInstruction> MibWalkCriteriaInstructions = new ScanInstruction[]
        {
            new ScanInstruction("snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.interfaces.ifTable.ifEntry.ifPhysAddress.ToStringTrimmed()),
            new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtMarkerEntry.prtMarkerLifeCount.ToStringTrimmed()),
            new ScanInstruction("snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtMarkerSuppliesEntry.prtMarkerSuppliesDescription.ToStringTrimmed())
        };

        /// <summary>
        /// Tries each credential set in order, awaiting one before starting the next, and returns
        /// the first device found. Returns null if none answers or the sequence is empty.
        /// </summary>
        public async Task<Models.SnmpDevice> InitialQueryAsync(Logger log, IPEndPoint ipEndpoint, IEnumerable<ISnmpProperties> snmpProperties)
        {
            foreach (ISnmpProperties property in snmpProperties)
            {
                var result = await InitialQueryAsync(log, ipEndpoint, property).ConfigureAwait(false);
                if (result != null)
                {
                    return result;
                }
            }

            return null;
        }

        public async Task<Models.SnmpDevice> InitialQueryAsync(Logger log, IPEndPoint ipEndpoint, ISnmpProperties snmpProperties)
        {
            var snmpEndpoint = SnmpEndpoint.CreateFromProperties(ipEndpoint, snmpProperties);
            log.Debug($"Discovery: Scanning {snmpEndpoint} using {snmpProperties}..");
            var device = new Models.SnmpDevice(snmpEndpoint);

            // The one-instruction sysDescr scan costs a single query, so endpoints that give no
            // answer or an error are dropped before the larger identification scan. ScanAsync
            // always stores an entry for the instruction, so FirstOrDefault yields that entry,
            // whose value may be null.
            var preQueryResult = await ScanAsync(device, new[] { new ScanInstruction("snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.system.sysDescr.ToStringTrimmed()) }).ConfigureAwait(false);
            var sysDescr = preQueryResult.FirstOrDefault();
            if (string.IsNullOrWhiteSpace(sysDescr.Value) || sysDescr.Value.StartsWith("[SnmpError]"))
            {
                log.Trace($"Discovery: {snmpEndpoint} Unable to determine sysDescr: {sysDescr.Value}");
                log.Debug($"Discovery: No result for {snmpEndpoint}");
                return null;
            }

            log.Debug($"Discovery: Found {snmpEndpoint} sysDescr: {sysDescr.Value}. Continuing to interrogate");

            var result = await ScanAsync(device, DefaultScanInstructions).ConfigureAwait(false);

            // The enterprise numbers come from an snmpindex value whose entries ScanAsync joined
            // with '/'. Non-numeric pieces are dropped, so "9/abc/11" becomes {9, 11}.
            device.DiscoveryInfo = new DiscoveredSnmpDetails
            {
                SysDescr = sysDescr.Value,
                SysName = result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.system.sysName.ToStringTrimmed()],
                SysObjectID = result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.system.sysObjectId.ToStringTrimmed()],
                PrtGeneralName = result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtGeneralEntry.prtGeneralPrinterName.ToStringTrimmed()],
                HrDeviceDescr = result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceDescr.ToStringTrimmed()],
                HrDeviceID = result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceId.ToStringTrimmed()],
                EnterpriseNumbers = result["snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.privateEnterprise.ToStringTrimmed()].Split('/')
                    .Where(x => !string.IsNullOrWhiteSpace(x) && uint.TryParse(x, out _))
                    .Select(uint.Parse)
                    .ToArray(),
                LocaleLanguage = result["language"],
                LocaleCharacterSet = int.Parse(result["characterset"])
            };
            log.Debug($"Discovery: Found device at {snmpEndpoint}: {Environment.NewLine}{device.DiscoveryInfo.ToString(true)}");

            return device;
        }

        /// <summary>
        /// Each flag records whether a capability answered with usable data. Localization needs a
        /// non-empty language and a non-zero character set. PrivateMib needs at least one parsed
        /// enterprise number.
        /// </summary>
        public async Task CheckMibWalkCriteria(Models.SnmpDevice device)
        {
            var result = await ScanAsync(device, MibWalkCriteriaInstructions).ConfigureAwait(false);

            device.WalkCriteria = new MibWalkCriteria()
            {
                SysDescription = !device.DiscoveryInfo.SysDescr.IsNullOrEmpty(),
                InterfaceTable = HasScanValue(result["snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.interfaces.ifTable.ifEntry.ifPhysAddress.ToStringTrimmed()]),
                Localization = !string.IsNullOrEmpty(device.DiscoveryInfo.LocaleLanguage) && device.DiscoveryInfo.LocaleCharacterSet != 0,
                MarkerLifeCount = HasScanValue(result["snmp;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtMarkerEntry.prtMarkerLifeCount.ToStringTrimmed()]),
                MarkerSupplies = HasScanValue(result["snmpindex;" + IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib.prtMarkerSuppliesEntry.prtMarkerSuppliesDescription.ToStringTrimmed()]),
                PrivateMib = device.DiscoveryInfo.EnterpriseNumbers?.Any() == true
            };
        }

        /// <summary>
        /// False for null, empty, or a value starting with "[SnmpError]", the marker ScanAsync's
        /// error entries are checked against.
        /// </summary>
        private static bool HasScanValue(string value)
        {
            return !string.IsNullOrEmpty(value) && !value.StartsWith("[SnmpError]");
        }

        /// <summary>
        /// A null device or null instruction list is logged and answered with an empty dictionary,
        /// not an exception. Otherwise the scan results are copied into a plain Dictionary. Its
        /// keys are not always the instruction ids: tree nodes and locale parts get their own keys.
        /// </summary>
        public async Task<Dictionary<string, string>> AdditionalQueryAsync(Logger log, Models.SnmpDevice device, IEnumerable<ScanInstruction> scanInstructions)
        {
            var result = new Dictionary<string, string>();
            if (device == null)
            {
                log.Error("Warning: Server requested additional scan instructions for a null device. Ignoring server request.");
                return result;
            }
            if (scanInstructions == null)
            {
                log.Warn($"Warning: Server sent request additional info with null scan instructions for IP {device.IpAddress}. Ignoring server request.");
                return result;
            }

            var queryResult = await ScanAsync(device, scanInstructions).ConfigureAwait(false);

            return queryResult.ToDictionary(kvp => kvp.Key, kvp => kvp.Value);
        }

        protected async Task<ConcurrentDictionary<string, string>> ScanAsync(Models.SnmpDevice device, IEnumerable<ScanInstruction> scanInstructions)
        {
            // Instructions run one at a time in the given order. When two instructions write the
            // same key, the later one wins through AddOrUpdate.
            var results = new ConcurrentDictionary<string, string>();
            foreach (var scanInstruction in scanInstructions)
            {
                // An unknown id gives a null runner. The exception thrown for it is caught below
                // and stored as an error entry, so one bad instruction does not stop the rest.
                var scanRunner = _scanRunnerFactory.GetScanRunner(scanInstruction.Id);
                try
                {
                    if (scanRunner == null)
                        throw new Exception("Unsupported scan instruction");

                    // The priority is set on the runner instance the factory returns before it
                    // executes.
                    if (scanRunner is Scanning.ISnmpScanRunner snmpScanRunner) snmpScanRunner.Priority = SnmpQueuePriority.Discovery;

                    var scanResult = (await scanRunner.Execute(device).ConfigureAwait(false))?.ToList();
                    if (scanResult == null || scanResult.Count == 0)
                    {
                        results.AddOrUpdate(scanInstruction.Id.StartsWith("snmptree;") ? scanInstruction.Id + ".0" : scanInstruction.Id, default(string), (identifier, value) => null);
                        continue;
                    }

                    if (scanInstruction.Id.StartsWith("snmpindex;"))
                    {
                        // Indexed results become one '/'-joined string, e.g. data 9, 11 and 23
                        // give "9/11/23". InitialQueryAsync splits enterprise numbers back out of
                        // this form.
                        string delimitedResult = string.Join("/", scanResult.Select(x => x.Data));
                        results.AddOrUpdate(scanInstruction.Id, delimitedResult, (identifier, value) => delimitedResult);
                    }
                    else if (scanInstruction.Id.Equals("snmplocale"))
                    {
                        // The locale scan is split into two separate keys. A sub-entry missing
                        // from the runner's output is stored as null.
                        string characterSet = scanResult.FirstOrDefault(x => x.Id == "characterset")?.Data.ToString();
                        results.AddOrUpdate("characterset", characterSet, (identifer, value) => characterSet);

                        string language = scanResult.FirstOrDefault(x => x.Id == "language")?.Data.ToString();
                        results.AddOrUpdate("language", language, (identifer, value) => language);
                    }
                    else if (scanInstruction.Id.StartsWith("snmptree;"))
                    {
                        if (scanResult != null)
                        {
                            foreach (ScannedData treeResult in scanResult)
                            {
                                string singleResult = treeResult.ToTypedString();
                                results.AddOrUpdate("snmptree;" + treeResult.Id.Trim('.'), singleResult, (identifier, value) => singleResult);
                            }
                        }
                    }
                    else
                    {
                        // For plain ids only the first returned item is kept, converted with
                        // ToTypedString.
                        string singleResult = (scanResult?.FirstOrDefault()).ToTypedString();
                        results.AddOrUpdate(scanInstruction.Id, singleResult, (identifier, value) => singleResult);
                    }
                }
                catch (Exception ex)
                {
                    // An exception becomes an error entry: a ScannedData with DataType "SnmpError"
                    // and the exception message. Its key follows the same ".0" rule for tree ids
                    // as the empty-result case.
                    var scannedData = new ScannedData { Id = scanInstruction.Id.StartsWith("snmptree;") ? scanInstruction.Id + ".0" : scanInstruction.Id, DataType = "SnmpError", Data = ex.Message };
                    var errMessage = scannedData.ToTypedString();
                    results.AddOrUpdate(scannedData.Id, errMessage, (identifier, value) => errMessage);
                }
            }

            // The result holds one entry per instruction, except locale and tree instructions,
            // which write their own keys on success.
            return results;
        }
    }
}
