namespace IXMEBEX.Edge.Engine.Communication
{
    public enum SnmpQueuePriority
    {
        Thumbprint = 30,
        Scan = 18,
        LegacyNetworkScanEngine = 19,
        OnsiteNetworkScanEngine = 20,
        Mibwalk = 15,
        DiscoveryDetail = 12,
        Discovery = 10,
    }
}
