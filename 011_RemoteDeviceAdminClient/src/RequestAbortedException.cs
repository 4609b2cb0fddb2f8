/*
 * An exception that keeps the aborted LoadUrlRequest and uses the abort reason as its message.
 */
using RemoteDeviceAdmin.Common;
using System;

namespace RemoteDeviceAdmin.Client
{
    public class RequestAbortedException : Exception
    {
        public RequestAbortedException(LoadUrlRequest request, string abortReason)
            : base(abortReason)
        {
            Request = request;
        }

        public LoadUrlRequest Request { get; }
    }
}
