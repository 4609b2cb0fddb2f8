using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using Mono.Unix;

namespace IXMEBEX.Edge.Engine.PlatformSpecific
{
	/// <summary>
	/// Implementation of Raspberry Pi-specific Linux functionality
	/// </summary>
	[PlatformSpecific(typeof(IHostPlatform), OsPlatformName.LinuxRaspberryPi)]
	public class RaspberryPiHostPlatform : LinuxSystemdHostPlatform
	{
		protected const string HardwareSerialPrefix = "SRP1";

		public RaspberryPiHostPlatform(NLog.Logger logger) : base(logger)
		{
		}

		/// <summary>
		/// The location of the Raspberry Pi serial number.
		/// (If the Pi's serial has been modified from the default, it won't be reflected here)
		/// </summary>
		protected static readonly string SerialFile = Path.Combine(UnixRootDirectory, "sys", "block", "mmcblk0", "device", "serial");

		public override string ToString()
		{
			return "Linux (RaspberryPi)";
		}

		public override OsPlatformName OsPlatformName => OsPlatformName.LinuxRaspberryPi;

		public static bool IsRaspberryPi
		{
			get
			{
				// This method is a bit of a hack to determine
				// whether we're running on Linux on a Raspberry Pi.
				// Are we running on Linux on an ARM processor?
				// And is there a serial device for us to rely on?

				// We could alternatively look at https://www.raspberrypi.org/documentation/hardware/raspberrypi/cpu/raspberry_pi_models.adoc
				// and/or see whether a file named Uapi.txt exists under /proc/device-tree

				return
					Environment.OSVersion.Platform == PlatformID.Unix &&
					GetProcessorArchitecture().StartsWith("arm") &&
					File.Exists(SerialFile);
			}
		}

		public override IxmebexHostInfo.EnvironmentInfo GetEnvironmentInfo()
		{
			var envInfo = base.GetEnvironmentInfo();
			if (RaspberryPiModelInfo.TryParse(CpuInfo.Instance?.Revision, out var modelInfo))
			{
				envInfo.CPU = modelInfo.Processor;
				envInfo.Hardware = modelInfo.ToString();
			}

			return envInfo;
		}


		public override string GetHardwareSerial()
		{
			try
			{
				var serial = File.ReadAllText(SerialFile).IfRegexMatch("0x([a-fA-F0-9]{8})", (s, match) => HardwareSerialPrefix + match.Groups[1].Value.ToUpperInvariant(), s => null);

				if (serial == null)
				{
					Logger.Warn("Unable to parse RaspberryPi serial number (got: " + serial + ")");
					return null;
				}

				return serial;
			}
			catch (Exception e)
			{
				Logger.Warn("Error loading RaspberryPi serial from " + SerialFile + ": " + e.Message);
				return null;
			}
		}

		public override string GenerateEdgeId(string seed)
		{
			return GenerateEdgeId(seed, GetHardwareSerial());
		}

		public static string GenerateEdgeId(string seed, string hardwareSerial)
		{
			return (seed + "-" + hardwareSerial).ToSHA256();
		}

		public override string GetSeed()
		{
			var mac = GetNetworkInfo(null)
				.MAC?
				// Get rid of any non-alphanumberic characters
				.RegexReplace("[^a-f0-9]", "", RegexOptions.IgnoreCase);
			// Filter out "bad" last octet (e.g. bad values seen on older Pi 4s)
			return mac != null && mac.Length == 12 && !mac.EndsWith("000000") ? mac : null;
		}

		/// <summary>
		/// Override the user line because for Raspberry Pi we quite possibly will be running as root (although it doesn't have to be)
		/// </summary>
		/// <returns></returns>
		protected override string GetUserLine(NLog.Logger log, string prefix)
		{
			var realUser = UnixUserInfo.GetRealUser();
			if (realUser?.UserId == 0)
			{
				var user = realUser.UserName ?? realUser.UserId.ToString();
				log.Info("Running service on Raspberry Pi as user " + user);
				return prefix + user;
			}

			return base.GetUserLine(log, prefix);
		}

		/// <summary>
		/// Retrieve a list of configuration files we want to have the HostSettingsWatcher pay attention to, in the order of preference.
		/// For Raspberry Pi we use different formats in order to present friendlier options to less technical users.
		/// </summary>
		/// <returns></returns>
		public override IEnumerable<RuntimeFilePath> GetPreferredConfigFilePaths()
		{
			foreach (var path in base.GetPreferredConfigFilePaths())
				yield return path;

			// Raspberry Pi users aren't quite as technical as the average MCP user is, so we want to give them
			// friendlier file absolute paths to go with, for simplicity's sake.

			yield return new RuntimeFilePath(new[] { UnixRootDirectory, "boot" }, "ixmebex.config");
			yield return new RuntimeFilePath(new[] { UnixRootDirectory, "boot" }, "dcapulse.config").SetAllowCreate(false); // Lowest priority
		}

		public class RaspberryPiModelInfo
		{
			/// <summary>
			/// Some Linux systems (but not all!) define /proc/cpuinfo "Revision" as a constant to uniquely identify their version.
			/// This function parses this using information from https://www.raspberrypi.org/documentation/hardware/raspberrypi/revision-codes/README.md
			/// </summary>
			/// <param name="revisionHexString"></param>
			/// <param name="result"></param>
			/// <returns></returns>
			public static bool TryParse(string revisionHexString, out RaspberryPiModelInfo result)
			{
				result = null;

				if (string.IsNullOrWhiteSpace(revisionHexString) || revisionHexString.TrimStart('0').Length > 8)
					return false;

				// https://www.raspberrypi.org/documentation/hardware/raspberrypi/revision-codes/README.md

				var revision = Convert.ToInt64(revisionHexString, 16);
				var boardRevision = (revision & 0b1111L);
				var model = ((revision >> 4) & 0b1111_1111L);
				var processor = (revision >> 12) & 0b1111;
				var memorySize = (revision >> 20) & 0b111;
				var isNewFormat = ((revision >> 23) & 0b1) == 1;

				if (isNewFormat)
				{
					// https://www.raspberrypi.com/documentation/computers/raspberry-pi.html#new-style-revision-codes
					result = new RaspberryPiModelInfo();

					switch (model)
					{
						case 0x00: result.Model = "A"; break;
						case 0x01: result.Model = "B"; break;
						case 0x02: result.Model = "A+"; break;
						case 0x03: result.Model = "B+"; break;
						case 0x04: result.Model = "2B"; break;
						case 0x06: result.Model = "CM1"; break;
						case 0x08: result.Model = "3B"; break;
						case 0x09: result.Model = "Zero"; break;
						case 0x0a: result.Model = "CM3"; break;
						case 0x0c: result.Model = "Zero W"; break;
						case 0x0d: result.Model = "3B+"; break;
						case 0x0e: result.Model = "3A+"; break;
						case 0x10: result.Model = "CM3+"; break;
						case 0x11: result.Model = "4B"; break;
						case 0x13: result.Model = "400"; break;
						case 0x14: result.Model = "CM4"; break;
						default: result = null; return false;
					}

					switch (memorySize)
					{
						case 0x00: result.Memory = "256MB"; break;
						case 0x01: result.Memory = "512MB"; break;
						case 0x02: result.Memory = "1GB"; break;
						case 0x03: result.Memory = "2GB"; break;
						case 0x04: result.Memory = "4GB"; break;
						case 0x05: result.Memory = "8GB"; break;
					}

					switch (processor)
					{
						case 0x00: result.Processor = "BCM2835"; break;
						case 0x01: result.Processor = "BCM2836"; break;
						case 0x02: result.Processor = "BCM2837"; break;
						case 0x03: result.Processor = "BCM2711"; break;
					}

					switch (boardRevision)
					{
						case 0x00: result.BoardRevision = "1.0"; break;
						case 0x01: result.BoardRevision = "1.1"; break;
						case 0x02: result.BoardRevision = "1.2"; break;
						case 0x03: result.BoardRevision = "1.3"; break;
						case 0x04: result.BoardRevision = "1.4"; break;
					}
				}
				else
				{
					// Strip out signed bit and reserved memory value
					var originalDeviceIdentifier = (revision & 0xffffff);
					switch (originalDeviceIdentifier)
					{
						case 0x02:
						case 0x03:
							result = new RaspberryPiModelInfo { Model          = "B", BoardRevision = "1.0", Memory = "256MB", Processor = "BCM2835" };
							break;
						case 0x04:
						case 0x05:
						case 0x06:
							result = new RaspberryPiModelInfo { Model          = "B", BoardRevision = "2.0", Memory = "256MB", Processor = "BCM2835" };
							break;
						case 0x07:
						case 0x08:
						case 0x09:
							result = new RaspberryPiModelInfo { Model          = "A", BoardRevision = "2.0", Memory = "256MB", Processor = "BCM2835" };
							break;
						case 0x0d:
						case 0x0e:
						case 0x0f:
							result = new RaspberryPiModelInfo { Model          = "B", BoardRevision = "2.0", Memory = "512MB", Processor = "BCM2835" };
							break;
						case 0x10:
						case 0x13:
							result = new RaspberryPiModelInfo { Model          = "B+", BoardRevision = "1.2", Memory = "512MB", Processor = "BCM2835" };
							break;
						case 0x11:
						case 0x14:
							result = new RaspberryPiModelInfo { Model          = "CM1", BoardRevision = "1.0", Memory = "512MB", Processor = "BCM2835" };
							break;
						case 0x12:
							result = new RaspberryPiModelInfo { Model          = "A+", BoardRevision = "1.1", Memory = "256MB", Processor = "BCM2835" };
							break;
						case 0x15:
							result = new RaspberryPiModelInfo { Model          = "A+", BoardRevision = "1.1", Memory = "256MB/512MB", Processor = "BCM2835" };
							break;
					}
				}

				return result != null;
			}

			public string Model { get; protected set; }
			public string Processor { get; protected set; }
			public string BoardRevision { get; protected set; }
			public string Memory { get; protected set; }

			public override string ToString()
			{
				return Model != null ? "Raspberry Pi " + Model + (Memory != null || BoardRevision != null ? " (" + (Memory + (BoardRevision != null ? " v" + BoardRevision : "")).Trim() + ")" : "") : null;
			}
		}
	}
}
