namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Cancels a <see cref="LoadUrlRequest"/> that is currently being processed.
    /// </summary>
    /// <remarks>
    /// This event is optional. <see cref="LoadUrlRequest"/> instances are required to finish on
    /// their own, so StackHeaven will never cancel them. Instead, we expect the client to cancel
    /// any request that StackHeaven has timed out.
    /// </remarks>
    public class AbortRequest
    {
        public string RequestId { get; set; }
        public string Reason { get; set; }
    }
}
