namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Base properties of the response.
    /// </summary>
    public abstract class LoadUrlResponse
    {
        public string RequestId { get; set; }
        public bool Complete { get; set; }
    }
}
