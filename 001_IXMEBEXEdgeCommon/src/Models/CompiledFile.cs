/*
 * Output record for a compiled definition source file, carrying version data, identity, status,
 * scan steps, match rules and encoding overrides.
 */
using System;
using IXMEBEX.Edge.Common.ModelDefinitions;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Collections.Generic;
using System.Reflection;

namespace IXMEBEX.Edge.Common.Models
{
	public class CompiledFile
	{
		public CompiledFile() { }

		/// <summary>
		/// Both arguments must contain a non-blank character, or ArgumentNullException is thrown.
		/// Id is the path with every ".json" removed, so "printers/x.json" becomes "printers/x".
		/// CompilerVersion is read from the executing assembly.
		/// </summary>
		public CompiledFile(string teamCityBuild, string relativeSourcePath)
		{
			if (string.IsNullOrWhiteSpace(teamCityBuild))
			{
				throw new ArgumentNullException(nameof(teamCityBuild));
			}

			if (string.IsNullOrWhiteSpace(relativeSourcePath))
			{
				throw new ArgumentNullException(nameof(relativeSourcePath));
			}

			Id = relativeSourcePath.Replace(".json", "");

			Scan = new List<ScanDetail>();

			Version = new DefinitionVersion
			{
				BuildVersion = teamCityBuild,
				CompilerVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
			};
		}

		public DefinitionVersion Version { get; set; }

		public string Id { get; set; }
		public string Name { get; set; }
		public string Model { get; set; }
		/// <summary>
		/// Status is written to JSON as its name.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public MdfStatus Status { get; set; }
		public IEnumerable<ScanDetail> Scan { get; set; }
		public IEnumerable<MatchInstruction> Match { get; set; }
		public Dictionary<string, string> EncodingOverride { get; set; }
	}
}
