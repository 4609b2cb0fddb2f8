/*
 * Produces one scan result holding a network device's endpoint IP address as a string under the id
 * "ipaddress", plus a factory that creates this scan. The Device overload rejects anything that is
 * not a NetworkDevice before delegating to the typed overload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Models;

namespace IXMEBEX.Edge.Engine.Scanning
{
    public class IpAddressScan : IScanRunner
    {
        public Task<IEnumerable<ScannedData>> Execute(Device device, CancellationToken cancellationToken)
        {
            var netDevice = device as NetworkDevice;

            if (netDevice == null)
                throw new ArgumentException("device");

            return Execute(netDevice, cancellationToken);
        }

        public Task<IEnumerable<ScannedData>> Execute(NetworkDevice device, CancellationToken cancellationToken)
        {
            return Task.FromResult(new[] {new ScannedData()
            {
				Data = device.Endpoint.Address.ToString(),
				DataType = "string",
				Id = "ipaddress",
			}
            }.AsEnumerable());
        }
    }

	public class IpAddressScanFactory : IScanRunnerFactory
	{
		public IScanRunner TryParse(string scanInstruction)
		{
			// The match is exact and case-sensitive; any other instruction, including null,
			// returns null so that other factories can be tried.
			if (scanInstruction != "ipaddress")
				return null;

			return new IpAddressScan();
		}
	}
}
