/*
 * Builds a SimpleInjector container that finds every IScanRunnerFactory in the given extra
 * assemblies and in this engine's assembly, and supplies them the shared SNMP socket and web
 * proxy. It then turns a scan instruction into a runner by asking each factory in turn.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Reflection;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using SimpleInjector;

namespace IXMEBEX.Edge.Engine.Scanning
{
	public class ScanRunnerFactory
	{
		protected IEnumerable<IScanRunnerFactory> ScanRunnerFactories { get; }

		public ScanRunnerFactory(IAsyncSnmp snmpSocket, IWebProxy proxy, IEnumerable<Assembly> extraAssemblies)
		{
			var container = new Container();
			container.Options.ResolveUnregisteredConcreteTypes = true; // factories may take concrete helpers such as SnmpWrapperFactory
			container.Options.DefaultLifestyle = Lifestyle.Singleton; // such a helper lives as long as the singleton factories holding it

			container.Register(() => snmpSocket, Lifestyle.Singleton);
			container.Register(() => proxy, Lifestyle.Singleton);
			container.Collection.Register<IScanRunnerFactory>(extraAssemblies.Concat(new[] { typeof(ScanRunnerFactory).Assembly }), Lifestyle.Singleton);

			// Materialized once with ToList, so the singleton factories are created here and
			// reused by every GetScanRunner call.
			ScanRunnerFactories = container.GetAllInstances<IScanRunnerFactory>().ToList();
		}

		public IScanRunner GetScanRunner(string scanInstruction)
		{
			// TryParse runs lazily, in order, until one factory returns a runner; if none
			// recognizes the instruction the result is null.
			return ScanRunnerFactories
				.Select(f => new
				             {
					             factory = f,
					             runner = f.TryParse(scanInstruction),
				             })
				.Where(a => a.runner != null)
				.Select(a => a.runner)
				.FirstOrDefault();
		}
	}
}
