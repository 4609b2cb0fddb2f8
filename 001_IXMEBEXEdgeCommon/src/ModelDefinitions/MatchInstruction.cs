/*
 * Holds one match rule of a model definition: an id, an operation, a type, a comparison value and
 * the octet string encoding, which JSON carries as the enum member's name.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace IXMEBEX.Edge.Common.ModelDefinitions
{
	public class MatchInstruction
	{
		public string Id { get; set; }
		public MatchInstructionOperation Oper { get; set; }
		public MatchInstructionType Type { get; set; }
		public string Value { get; set; }

		[JsonConverter(typeof(StringEnumConverter))]
		public OctetStringEncoding OctetStringDataEncoding { get; set; } = OctetStringEncoding.Utf8;

		/// <summary>
		/// The parameterless constructor lets JSON deserialization create the object and then set
		/// its properties.
		/// </summary>
		public MatchInstruction() { }

		public MatchInstruction(
			string scanInstruction,
			MatchInstructionType type,
			MatchInstructionOperation operation,
			string value,
			OctetStringEncoding encoding = OctetStringEncoding.Utf8)
		{
			Id = scanInstruction;
			OctetStringDataEncoding = encoding;
			Oper = operation;
			Type = type;
			Value = value;
		}

		/// <summary>
		/// Equality compares Oper, Type, Id and Value, with ordinal string comparison;
		/// OctetStringDataEncoding is not compared.
		/// </summary>
		public override bool Equals(object obj)
		{
			var instruction = obj as MatchInstruction;
			if (instruction == null)
			{
				return false;
			}

			return Oper == instruction.Oper
				&& Type == instruction.Type
				&& string.Equals(Id, instruction.Id)
				&& string.Equals(Value, instruction.Value);
		}

		/// <summary>
		/// Mixes the five fields in by repeated multiply-and-add from a fixed seed; the default
		/// string comparer hashes a null Id or Value as 0.
		/// </summary>
		public override int GetHashCode()
		{
			var hashCode = -1462398368;
			hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(Id);
			hashCode = hashCode * -1521134295 + Oper.GetHashCode();
			hashCode = hashCode * -1521134295 + Type.GetHashCode();
			hashCode = hashCode * -1521134295 + OctetStringDataEncoding.GetHashCode();
			hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(Value);
			return hashCode;
		}
	}
}
