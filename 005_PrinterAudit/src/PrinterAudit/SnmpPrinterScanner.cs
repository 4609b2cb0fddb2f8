/*
 * Scans printer IP addresses over SNMP and returns one engine data object listing the devices
 * found. The constructor builds a logger and a collector configured from the engine parameters.
 * Each discover call then replaces the shared device list, runs the collector and converts every
 * collected audit record into an engine device stamped with one UTC time. Records reach the list
 * in one of two ways: through DiscoveryCallback, which filters by the discovery type stored on the
 * instance, or, for a single address in DiscoverAsync, straight from a direct collection task.
 * Since the list and discovery type are instance fields reset per call, one instance should not
 * run two discoveries at once.
 */
namespace PrinterAudit
{
    using IXMEBEX.Fallback.Onsite.Common.ScanData;
    using IXMEBEX.Fallback.Onsite.Common.Helpers;
    using BriroVan.Engine;
    using DataConversion;
    using System;
    using System.Collections.Generic;
    using System.Net;
    using System.Threading;
    using System.Threading.Tasks;
    using IXMEBEX.Fallback.Onsite.Common.Models;
    using EngineData = BriroVan.Engine.Data;
    using AuditExport;

    /// <summary>
    /// Owns the collector it creates, so callers must dispose the scanner to release it.
    /// </summary>
    internal class SnmpPrinterScanner : IDisposable
    {
        #region Private Members

        /// <summary>
        /// Set in the constructor and set again to the same writer inside GetDiscoveryWorker.
        /// </summary>
        private ILogger _logger;

        /// <summary>
        /// Created once in the constructor and reused by every discover call until Dispose.
        /// </summary>
        private PrinterAuditCollector _discoveryWorker;

        /// <summary>
        /// Kept so DiscoverAsync can read ThreadsLimit when choosing between the direct path and
        /// the scan path.
        /// </summary>
        private EngineParameters _engineParameters;

        /// <summary>
        /// Written at the start of each discover call and read by DiscoveryCallback, so it must be
        /// set before the scan begins.
        /// </summary>
        private DiscoveryType _discoveryType;

        /// <summary>
        /// Replaced with an empty list at the start of each discover call; the callback or the
        /// direct path appends to it, and its contents are converted once collection returns.
        /// </summary>
        private List<PrinterAuditData> _devices;

        #endregion

        #region Constructors 

        internal SnmpPrinterScanner(EngineParameters engineParameters, IOnsiteSnmp snmp)
        {
            _engineParameters = engineParameters;
            _logger = new AppendedLogWriter(EncodedStrings.DecodeString(34401), EncodedStrings.DecodeString(34420));
            // This global level is overwritten by the value set in GetDiscoveryWorker, which runs
            // next, so that later value is the one in force after construction.
            LogSettings.MinimumLevel = (LogLevel)EmbeddedData.ReadInt32(11391);

            // Runs after the logger exists because the collector receives it.
            _discoveryWorker = GetDiscoveryWorker(engineParameters, snmp, _logger);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Converts the assembly's CodeBase URI to a local path and cuts it at the last backslash;
        /// for example, C:\Tools\Audit\PrinterAudit.dll gives C:\Tools\Audit. A path with no
        /// backslash makes LastIndexOf return -1, and Substring then throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public string GetExecutingDirectory()
        {
            string dllLocation = new Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath;
            return new System.IO.DirectoryInfo(dllLocation.Substring(0, dllLocation.LastIndexOf(@"\"))).FullName;
        }

        #endregion

        #region Discovery Methods

        private PrinterAuditCollector GetDiscoveryWorker(EngineParameters engineParameters, IOnsiteSnmp snmp, ILogger logger)
        {
            _logger = logger;
            Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> sourceAsDictionary = null;
            SerializableDictionary<string, Zenvivia.Printing.PrinterProcessors.StuffedCartridges.StuffedCartridge> stuffedCartridgeList = null;
            LogSettings.MinimumLevel = (LogLevel)EmbeddedData.ReadInt32(11119);
            var discoveryWorker = new PrinterAuditCollector(snmp, sourceAsDictionary, stuffedCartridgeList, logger);

            // The community is copied only when supplied, so otherwise the collector keeps
            // whatever value it starts with.
            if (engineParameters.SnmpCommunity != null)
                discoveryWorker.Location = engineParameters.SnmpCommunity;

            // Each v3 credential is flattened into seven strings in a fixed order: user name,
            // security level, authentication key, authentication algorithm, privacy key, privacy
            // algorithm, context name. The enum values are stored as integer text.
            if (engineParameters.SnmpV3Credentials != null)
            {
                discoveryWorker.PageMappings = new SerializableDictionary<string, string[]>();
                // Running suffix for the keys; with a start value n, the first two credentials are
                // stored under snmp3n and snmp3(n+1).
                var index = EmbeddedData.ReadInt32(11123);

                foreach (var snmpV3Credential in engineParameters.SnmpV3Credentials)
                {
                    string[] snmpV3CredentialsArray =
                    {
                        snmpV3Credential.SnmpV3Username,
                        ((int) snmpV3Credential.SnmpSecurityLevel).ToString(),
                        snmpV3Credential.SnmpV3AuthenticationKey,
                        ((int) snmpV3Credential.SnmpV3AuthenticationAlgorithm).ToString(),
                        snmpV3Credential.SnmpV3PrivacyKey,
                        ((int) snmpV3Credential.SnmpV3PrivacyAlgorithm).ToString(),
                        snmpV3Credential.SnmpV3ContextName
                    };

                    ((Dictionary<string, string[]>)discoveryWorker.PageMappings)[$"snmp3{index++}"] = snmpV3CredentialsArray;
                }
            }

            // Both thresholds receive the same SNMP timeout value.
            discoveryWorker.CriticalThreshold = discoveryWorker.WarningThreshold = engineParameters.SnmpTimeout;
            discoveryWorker.DnsTimeout = engineParameters.HttpTimeout;
            discoveryWorker.MinimumLevel = engineParameters.ZenviviaAgentTimeout;
            discoveryWorker.Limit = engineParameters.ThreadsLimit;
            return discoveryWorker;
        }

        public void Dispose()
        {
            // The guard makes Dispose a no-op when no collector was built.
            if (_discoveryWorker != null)
                _discoveryWorker.Dispose();
        }

        /// <summary>
        /// Receives the records the collector reports for each address; a null array adds nothing.
        /// With AllDevices, every record is kept. Two other discovery types, selected by embedded
        /// values, keep either records whose chosen audit field has a non-empty value or records
        /// where it is null or empty. Any other type keeps nothing.
        /// </summary>
        private void DiscoveryCallback(IPAddress ipAddress, PrinterAuditData[] printerAuditData)
        {
            if (printerAuditData != null)
            {
                foreach (var device in printerAuditData)
                {
                    if (_discoveryType == DiscoveryType.AllDevices)
                        _devices.Add(device);
                    else
                    {
                        if ((int)_discoveryType == EmbeddedData.ReadInt32(11175) &&
                            device[(IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField)EmbeddedData.ReadInt32(11179)] != null &&
                            !string.IsNullOrEmpty(device[(IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField)EmbeddedData.ReadInt32(11183)].ToString()))
                        {
                            _devices.Add(device);
                        }

                        if ((int)_discoveryType == EmbeddedData.ReadInt32(11187))
                        {
                            if (device[(IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField)EmbeddedData.ReadInt32(11191)] == null ||
                                string.IsNullOrEmpty(device[(IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField)EmbeddedData.ReadInt32(11195)].ToString()))
                            {
                                _devices.Add(device);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Scans with the field set of one fixed group read from embedded data, and filters results
        /// through DiscoveryCallback using the given discovery type.
        /// </summary>
        internal EngineData.BriroVanData Discover(IPAddress[] ipAddresses, PropertyGroup propertyGroup, DiscoveryType discoveryType)
        {
            _discoveryType = discoveryType;

            var auditFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11203)];

            _devices = new List<PrinterAuditData>();

            var ignoreCacheList = new SerializableDictionary<IPAddress, CacheItem>();

            // An empty cache dictionary is passed by reference. Only devices delivered to the
            // callback before ScanAddresses returns appear in the result.
            _discoveryWorker.ScanAddresses(ipAddresses, ref ignoreCacheList, true, auditFields, DiscoveryCallback);

            var data = new EngineData.BriroVanData();

            // One timestamp is shared by every device in this result.
            var time = DateTime.UtcNow;

            data.Devices = new List<EngineData.ZENVIVIADevice>();

            foreach (var device in _devices)
            {
                var zenvivia = new EngineData.ZENVIVIADevice();
                zenvivia.PopulateFromAuditData(device, time);
                data.Devices.Add(zenvivia);
            }

            return data;
        }

        /// <summary>
        /// Blocks until collection finishes, because it waits on Task.Result. It also fills a
        /// second list of export items alongside the engine devices.
        /// </summary>
        internal EngineData.BriroVanData DiscoverAsync(IPAddress[] ipAddresses, PropertyGroup propertyGroup, CancellationToken cancelSource)
        {
            // Uses a fixed discovery type read from embedded data, and not a parameter.
            _discoveryType = (DiscoveryType)EmbeddedData.ReadInt32(11211);

            var auditFields = GetPropertyGroupFields(propertyGroup);

            _devices = new List<PrinterAuditData>();
            // Takes the direct path only when ThreadsLimit is 0 and there is exactly one address.
            // For example, a limit of 0 with two addresses, or a limit of 4 with one address, goes
            // to the scan path.
            if (this._engineParameters.ThreadsLimit == 0 && ipAddresses.Length == 1)
            {
                try
                {
                    CacheItem cachedItem = null;
                    Timer cacheTimer = null;
                    try
                    {
                        // The cached item and timer start as null. Records returned here skip
                        // DiscoveryCallback, so they are added without the discovery-type filter.
                        var genericTask = Task.Run(() => this._discoveryWorker.CollectPrinterAudits(ipAddresses[0],
                            auditFields, ref cachedItem, true, cacheTimer, cancelSource), cancelSource);

                        // Reading Result waits for the task; exceptions thrown inside the task
                        // surface here wrapped in AggregateException.
                        if (genericTask.Result != null)
                        {
                            this._logger.Log((LogLevel)EmbeddedData.ReadInt32(11223), "OnsiteEngine", Array.Empty<object>());
                            foreach (PrinterAuditData printerAuditData in genericTask.Result)
                            {
                                this._devices.Add(printerAuditData);
                            }
                        }
                    }
                    catch (OperationCanceledException)
                    {
                        // Each handler only logs, so the method still returns whatever _devices
                        // holds, possibly nothing, instead of throwing.
                        this._logger.Log((LogLevel)EmbeddedData.ReadInt32(11235), string.Format("{0} {1} task. Token: {2}.", "!!! Tasks stopped for", EncodedStrings.DecodeString(34204), cancelSource), Array.Empty<object>());
                    }
                    catch (AggregateException)
                    {
                        this._logger.Log((LogLevel)EmbeddedData.ReadInt32(11239), string.Format("{0} {1} task. Token: {2}.", "!!! Tasks stopped for", "SingleThreadedReadAndParseData", cancelSource), Array.Empty<object>());
                    }
                    catch (Exception ex2)
                    {
                        this._logger.Log((LogLevel)EmbeddedData.ReadInt32(11243), "!!! Tasks error !!!" + ex2.Message, Array.Empty<object>());
                    }
                }
                catch (Exception)
                {
                }
            }
            else
            {
                var ignoreCacheList =
                    new SerializableDictionary<IPAddress, CacheItem>();
                // Scan path, the same as in Discover but with the field set built from
                // propertyGroup.
                this._discoveryWorker.ScanAddresses(ipAddresses, ref ignoreCacheList, true, auditFields, new QueryResultsHandler(this.DiscoveryCallback));
            }

            var data = new EngineData.BriroVanData();

            var time = DateTime.UtcNow;

            data.Devices = new List<EngineData.ZENVIVIADevice>();
            foreach (var device in _devices)
            {
                var zenvivia = new EngineData.ZENVIVIADevice();
                zenvivia.PopulateFromAuditData(device, time);
                data.Devices.Add(zenvivia);
            }

            // Built from the same _devices in the same order as Devices, so the two lists line up
            // index by index. Each item is also serialized and logged.
            data.DevicesAsExportDataItems = new List<ExportDataItem>();
            foreach (var device in _devices)
            {
                ExportDataItem converted = AuditExporter.ToExportItem(device);
                data.DevicesAsExportDataItems.Add(converted);
                _logger.Log((LogLevel)EmbeddedData.ReadInt32(11251), BriroVanCollectionEngine.Serialize(converted), Array.Empty<object>());
            }

            return data;
        }

        /// <summary>
        /// Starts with the fields of a mandatory group, then adds another group's fields for each
        /// of six bit tests on propertyGroup that match. When no test matches, only the mandatory
        /// fields are returned.
        /// </summary>
        private static IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField[] GetPropertyGroupFields(PropertyGroup propertyGroup)
        {
            IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField[] fields = null;

            // Keyed by field name, so a field that belongs to several selected groups appears
            // once; a repeat assignment overwrites with the same value and the count stays
            // unchanged.
            var unique = new Dictionary<string, IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField>();

            var mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11255)];

            foreach (var auditField in mandatoryFields)
            {
                unique[auditField.ToString()] = auditField;
            }

            // Each test masks propertyGroup and compares the result with an expected value, both
            // read from embedded data.
            if (((int)propertyGroup & EmbeddedData.ReadInt32(11267)) == EmbeddedData.ReadInt32(11271))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11275)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            if (((int)propertyGroup & EmbeddedData.ReadInt32(11287)) == EmbeddedData.ReadInt32(11291))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11295)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            if (((int)propertyGroup & EmbeddedData.ReadInt32(11307)) == EmbeddedData.ReadInt32(11311))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11315)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            if (((int)propertyGroup & EmbeddedData.ReadInt32(11327)) == EmbeddedData.ReadInt32(11331))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11335)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            if (((int)propertyGroup & EmbeddedData.ReadInt32(11347)) == EmbeddedData.ReadInt32(11351))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11355)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            if (((int)propertyGroup & EmbeddedData.ReadInt32(11367)) == EmbeddedData.ReadInt32(11371))
            {
                mandatoryFields = PropertyGroupFieldCache.AuditFieldsByGroup[(PropertyGroup)EmbeddedData.ReadInt32(11375)];

                foreach (var auditField in mandatoryFields)
                {
                    unique[auditField.ToString()] = auditField;
                }
            }

            // The array is sized to the number of unique fields, and CopyTo fills it from index 0.
            fields = new IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField[unique.Count];
            unique.Values.CopyTo(fields, 0);
            return fields;
        }

        #endregion
    }
}
