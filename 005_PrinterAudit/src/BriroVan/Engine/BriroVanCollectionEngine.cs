using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Xml.Serialization;
using BriroVan.Engine.Data;
using IXMEBEX.Fallback.Onsite.Common.Models;
using PrinterAudit;

namespace BriroVan.Engine
{
    /// <summary>
    /// The settings of one run of the collection engine, passed to it serialized.
    /// </summary>
    [Serializable]
    public class EngineParameters
    {
        public int ZenviviaAgentTimeout;
        public int HttpTimeout;
        public int SnmpTimeout;
        public int ThreadsLimit;
        public string SnmpCommunity;
        public List<SnmpV3Credentials> SnmpV3Credentials;
    }

    /// <summary>
    /// The onsite collection engine: audits one device over the given SNMP session and returns what it read.
    /// </summary>
    public class BriroVanCollectionEngine
    {
        public BriroVanData ExecuteEngine(IOnsiteSnmp snmp, string engineParameters, string ipAddress, PropertyGroup propertyGroups, CancellationToken cancellationToken = default)
        {
            EngineParameters parameters = (EngineParameters)new XmlSerializer(typeof(EngineParameters)).Deserialize(new StringReader(engineParameters));
            using (SnmpPrinterScanner scanner = new SnmpPrinterScanner(parameters, snmp))
            {
                return scanner.DiscoverAsync(new[] { IPAddress.Parse(ipAddress) }, propertyGroups, cancellationToken);
            }
        }

        public static string Serialize<T>(T value)
        {
            using (StringWriter writer = new StringWriter())
            {
                new XmlSerializer(typeof(T)).Serialize(writer, value);
                return writer.ToString();
            }
        }
    }
}
