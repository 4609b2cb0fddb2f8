/*
 * What the engine's local web interface answers and the tray program reads back.
 */
using IXMEBEX.Edge.Engine.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;

namespace IXMEBEX.Edge.Common.Models.Web
{
    /// <summary>The overview at "/".</summary>
    public class Status
    {
        public string Version { get; set; }
        public GlobalStatus GlobalStatus { get; set; }
        public string DiscoveryCurrentStatus { get; set; }
        public string EdgeId { get; set; }
        public string Pin { get; set; }
        public bool HasActivation { get; set; }
        public int NumDevices { get; set; }
        public string IncludeEndpoints { get; set; }
        public string ExcludeEndpoints { get; set; }
    }

    /// <summary>The host information at "/hostinfo".</summary>
    public class HostInfoWrapper
    {
        [JsonProperty("host")]
        public IxmebexHostInfo HostInfo { get; set; }
    }

    /// <summary>The configuration at "/config": the file's path and the config with secrets censored.</summary>
    public class Config
    {
        public string Filepath { get; set; }
        [JsonProperty("config")]
        public Dictionary<string, object> Values { get; set; }
    }

    /// <summary>One device at "/devices/{id}" and in an ad-hoc scan's device.json.</summary>
    public class DeviceSnapshot
    {
        public string ServerDeviceId { get; set; }
        public string Key { get; set; }
        public IPEndPoint Endpoint { get; set; }
        public IPAddress IpAddress { get; set; }
        public string SnmpProfile { get; set; }
        public string Thumbprint { get; set; }
        public DeviceStatus? DeviceState { get; set; }
        public DiscoveredSnmpDetails DiscoveryInfo { get; set; }
        public CollectionEngineType CollectionEngine { get; set; }
        public object IntervalTimes { get; set; }
        public List<DataViewModel> Data { get; set; }
        public string Source { get; set; }

        public class DataViewModel
        {
            public string ScanInstructionId { get; set; }
            public DateTimeOffset? LastUpdated { get; set; }
            public ScanIntervals ScanIntervalType { get; set; }
            public string Id { get; set; }
            public string DataType { get; set; }
            public string Data { get; set; }
        }
    }
}
