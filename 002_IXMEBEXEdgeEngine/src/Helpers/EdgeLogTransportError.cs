/*
 * Holds a file name together with an exception as a plain settable pair.
 */
namespace IXMEBEX.Edge.Engine.Helpers {
    using System;

    public class EdgeLogTransportError {
        public string FileName { get; set; }

        public Exception Exception { get; set; }
    }
}
