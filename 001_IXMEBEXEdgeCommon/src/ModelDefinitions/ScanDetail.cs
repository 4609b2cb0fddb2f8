/*
 * Describes one scan step of a definition: its type, untyped parameters, label, optional interval
 * and mapping strings. ToString returns Label.
 */
using System;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
	public class ScanDetail
	{
		public string Type { get; set; }
		public object Params { get; set; }
		public string Label { get; set; }
		public ScanIntervals? ScanInterval { get; set; }
		public string[] LnseMapping { get; set; }
		public override string ToString() => Label;
	}
}
