namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Indicates an error condition with a request.
    /// </summary>
    public class LoadUrlResponseError: LoadUrlResponse
    {
        public string ErrorMessage { get; set; }
    }
}
