/*
 * Names a context, software and version to uninstall; ToString returns the object serialized as
 * JSON by Newtonsoft.
 */
using Newtonsoft.Json;
using System;

namespace IXMEBEX.Edge.Common.Models
{
    public class ManagedSoftwareUninstallRequest
    {
        public string Context { get; set; }
        public string Software { get; set; }
        public string Version { get; set; }

        public override string ToString()
        {
            return JsonConvert.SerializeObject(this);
        }
    }
}
