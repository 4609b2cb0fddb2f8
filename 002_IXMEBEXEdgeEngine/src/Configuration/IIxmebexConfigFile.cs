using System;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.Configuration
{
    public interface IIxmebexConfigFile : IIxmebexConfig, IDisposable
    {
        string Filepath { get; }

        bool IsWritable();

        Task<bool> Modify(Action<HjsonConfig.WritableHjsonConfigWrapper> config);

        Task<bool> Modify(Func<HjsonConfig.WritableHjsonConfigWrapper, Task> config);
    }
}
