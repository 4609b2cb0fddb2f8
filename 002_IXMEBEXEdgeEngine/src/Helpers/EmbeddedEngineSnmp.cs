/*
 * Gives embedded scanning engines blocking SNMP GET, GETNEXT and walk calls against one device,
 * backed by a per-instance result cache. The constructor seeds the cache with values already
 * gathered at discovery, so later GETs for those OIDs need no network traffic. Every request
 * passes through PulseSnmpRequest. It first checks the cache by request kind and OID. On a miss it
 * sends the request at a priority taken from the engine type and waits for the reply. Subclasses
 * turn each raw result into their own T through MapToMibResult.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;

using Lextm.SharpSnmpLib;

using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Edge.Engine.Scanning;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public abstract class EmbeddedEngineSnmp<T> : IDisposable
    {
        /// <summary>
        /// Lets Get and GetNext be picked at run time and then called through one shared call site.
        /// </summary>
        private delegate SnmpRequestResult _snmpRequestDelegate(SnmpEndpoint target, ObjectIdentifier oid, SnmpQueuePriority priority);

        protected readonly AppendedLogger _log;
        protected readonly SnmpDevice _device;

        private readonly CollectionEngineType _engineType;
        private readonly SnmpQueuePriority _queuePriority;
        protected readonly IAsyncSnmp _snmp;

        /// <summary>
        /// Keys come from GetCacheKey, so a GET and a GETNEXT of the same OID are kept apart.
        /// </summary>
        private ConcurrentDictionary<string, SnmpResult> _requestCache = new ConcurrentDictionary<string, SnmpResult>();

        protected EmbeddedEngineSnmp(IAsyncSnmp snmp, SnmpDevice device, CollectionEngineType engineType)
        {
            _engineType = engineType;
            // The priority is fixed once per instance, and every request from this wrapper uses
            // it.
            _queuePriority = GetQueuePriority(_engineType);
            _log = AppendedLogger.GetLogger($"{_engineType}.SnmpWrapper", $" IP[{device.Endpoint.Address}]");

            _snmp = snmp;
            _device = device;

            // Runs after the field initializer has created the cache, so the discovery values
            // become cached GET results before any request is made.
            AddDiscoveryResults(device.DiscoveryInfo);
        }

        public virtual IPAddress IPAddress => _device.Endpoint.Address;

        protected T PulseSnmpGet(ObjectIdentifier oid, Encoding localEncoding = null) => MapToMibResult(PulseSnmpRequest(oid), localEncoding);

        protected T PulseSnmpGetNext(ObjectIdentifier oid, Encoding localEncoding = null)
        {
            return MapToMibResult(PulseSnmpRequest(oid, true), localEncoding, true);
        }

        protected IEnumerable<T> PulseSnmpWalk(ObjectIdentifier rootOid, Encoding localEncoding = null)
        {
            // The walk is lazy, so no request is sent until the caller enumerates it.
            var oid = rootOid;

            while (true)
            {
                var snmpResult = PulseSnmpRequest(oid, true);

                // Stops when the reply is no longer a valid step under rootOid. Each later request
                // starts from the previous response OID.
                if (!SnmpTreeScan.IsValidGetNextResponse(rootOid, oid, snmpResult)) break;

                yield return MapToMibResult(snmpResult, localEncoding, true);
                oid = snmpResult.ResponseOid;
            }
        }

        public void Dispose()
        {
            // Later requests would dereference this null cache, so the instance must not be used
            // after Dispose.
            _requestCache = null;
        }

        public virtual IEnumerable<ScannedData> Scan(CancellationToken cancellationToken) => throw new NotSupportedException(GetType().Name + " does not scan by itself.");

        protected abstract T MapToMibResult(SnmpResult result, Encoding localEncoding, bool getNext = false);

        private void AddCachedGetResult(string result, ObjectIdentifier requestOid, SnmpType resultType = SnmpType.OctetString)
        {
            // Null values and text marked as an SNMP error are not cached.
            if (result == null || result.StartsWith(@"[SnmpError]")) return;

            var converted = DiscoveryDetailHelper.StringToTypedObject(result, resultType.ToString());

            // A null conversion means the text could not be converted to the given type, and
            // nothing is cached.
            if (converted == null) return;

            var cacheResult = default(SnmpResult);

            if (converted is int)
            {
                cacheResult = new SnmpResult<int>
                {
                    TypedResult = (int) converted
                };
            }
            else if (converted is int[])
            {
                cacheResult = new SnmpResult<int[]>
                {
                    TypedResult = (int[]) converted
                };
            }
            else
            {
                cacheResult = new SnmpResult<string>
                {
                    TypedResult = (string) converted
                };
            }

            // Fills in the fields as a real GET reply would have them, with the response OID equal
            // to the requested one.
            cacheResult.RequestedOid = requestOid;
            cacheResult.RequestType = "GET";
            cacheResult.ResponseOid = requestOid;
            cacheResult.ResultType = resultType;

            // TryAdd keeps the first value stored for a key, so a duplicate OID does not overwrite
            // it.
            _requestCache.TryAdd(GetCacheKey(requestOid), cacheResult);
        }

        private void AddDiscoveryResults(DiscoveredSnmpDetails discoveryDetails)
        {
            if (discoveryDetails == null) return;

            AddCachedGetResult(discoveryDetails.HrDeviceDescr, MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceDescr);
            AddCachedGetResult(discoveryDetails.HrDeviceID, MibBase.mgmt.mib2.host.hrDevice.hrDeviceTable.hrDeviceEntry.hrDeviceId, SnmpType.ObjectIdentifier);
            AddCachedGetResult(discoveryDetails.PrtGeneralName, MibBase.mgmt.mib2.printmib.prtGeneralEntry.prtGeneralPrinterName);
            AddCachedGetResult(discoveryDetails.SysDescr, MibBase.mgmt.mib2.system.sysDescr);
            AddCachedGetResult(discoveryDetails.SysName, MibBase.mgmt.mib2.system.sysName);
            AddCachedGetResult(discoveryDetails.SysObjectID, MibBase.mgmt.mib2.system.sysObjectId, SnmpType.ObjectIdentifier);
        }

        /// <summary>
        /// For example, a GETNEXT of 1.3.6.1.2.1.1.1 gets the key "getnext;1.3.6.1.2.1.1.1", while
        /// a GET of the same OID gets "get;1.3.6.1.2.1.1.1".
        /// </summary>
        private static string GetCacheKey(ObjectIdentifier oid, bool getNext = false) => getNext
            ? $@"getnext;{oid}"
            : $@"get;{oid}";

        private static SnmpQueuePriority GetQueuePriority(CollectionEngineType engineType) =>
            engineType switch
            {
                CollectionEngineType.LegacyNetworkScan => SnmpQueuePriority.LegacyNetworkScanEngine,
                CollectionEngineType.OnsiteNetworkScan => SnmpQueuePriority.OnsiteNetworkScanEngine,
                _ => SnmpQueuePriority.Scan
            };

        private SnmpResult PulseSnmpRequest(ObjectIdentifier oid, bool getNext = false)
        {
            var cacheKey = GetCacheKey(oid, getNext);

            if (_requestCache.TryGetValue(cacheKey, out var cacheResult))
            {
                return cacheResult;
            }

            var snmpRequest =
                getNext
                    ? new _snmpRequestDelegate(_snmp.GetNext)
                    : _snmp.Get;

            var snmpResult = snmpRequest(
                _device.SnmpEndpoint,
                oid,
                _queuePriority
            ).Received.ConfigureAwait(false).GetAwaiter().GetResult();

            // Error results are not cached, so a failed OID is queried again on the next call.
            if (!(snmpResult is SnmpErrorResult)) _requestCache.TryAdd(cacheKey, snmpResult);

            if (_log.IsTraceEnabled) _log.Trace($"{_engineType} SNMP Request[{snmpResult.RequestedOid}]/Response[{snmpResult.ResponseOid}]");

            return snmpResult;
        }
    }
}
