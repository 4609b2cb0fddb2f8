using IXMEBEX.Edge.Common.Models;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common.Scanning
{
    /// <summary>Runs one scan instruction against a device.</summary>
    public interface IScanRunner
    {
        Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken = default);
    }
}
