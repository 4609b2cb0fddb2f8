/*
 * Declares the Windows SendARP call, which looks up the MAC address for an IPv4 address.
 */
using System.Runtime.InteropServices;

namespace DataConversion
{
	internal class ArpNative
	{
		[DllImport("iphlpapi.dll", EntryPoint = "SendARP", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern int SendARP(uint destinationIp, uint sourceIp, byte[] macAddress, ref int macAddressLength);

		public static int LastResult;
	}
}
