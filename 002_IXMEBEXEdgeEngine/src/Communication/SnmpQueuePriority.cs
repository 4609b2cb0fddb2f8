namespace IXMEBEX.Edge.Engine.Communication
{
    public enum SnmpQueuePriority
    {
        Highest = 50,
        ExtraHigh = 40,
        Configuration = 35,
        Thumbprint = 30,
        Scan = 18,
        LegacyNetworkScanEngine = 19,
        OnsiteNetworkScanEngine = 20,
        Mibwalk = 15,
        DiscoveryDetail = 12,
        Discovery = 10,
        Low = 5,
    }
}
