/*
 * Holds one scanned value: the raw data object, its type name and its id. Equality and hashing use
 * all three.
 */
using System;


namespace IXMEBEX.Edge.Common.Models
{
	public class ScannedData
	{
		public object Data { get; set; }

		public string DataType { get; set; }

		public string Id { get; set; }

		public override bool Equals(object obj)
		{
			// An object of any other type, subclasses included, is unequal. A null obj passes this
			// check and is then rejected by the null test after the cast.
			if (obj != null && obj.GetType() != typeof(ScannedData))
			{
				return false;
			}

			var scannedData = (ScannedData)obj;

			if (scannedData == null)
			{
				return false;
			}

			return Equals(Data, scannedData.Data) &&
			       string.Equals(DataType, scannedData.DataType) &&
			       string.Equals(Id, scannedData.Id);
		}

		public override int GetHashCode()
		{
			unchecked
			{
				return (((Data != null ? Data.GetHashCode() : 0) * 397) ^
				       (DataType != null ? DataType.GetHashCode() : 0)) * 397 ^
				       (Id != null ? Id.GetHashCode() : 0);
			}
		}

		/// <summary>
		/// Prints the id, the type in braces, then the data, e.g. "id = {Integer}42".
		/// </summary>
		public override string ToString()
		{
			return $"{Id} = {{{DataType}}}{Data}";
		}
	}
}
