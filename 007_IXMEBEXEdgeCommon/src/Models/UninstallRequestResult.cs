using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class UninstallRequestResult
    {
        public UninstallProcessResult ProcessResult { get; set; }

        public UninstallRequestResultCode RequestResult { get; set; }

        public string RequestResultMessage { get; set; }

        public string SoftwareName { get; set; }

        public string Version { get; set; }

        /// <summary>
        /// Context passed in with the original request to get relevant metadata for post-processing, but not passed in through the command line.
        /// </summary>
        public object Context { get; set; }
    }
}
