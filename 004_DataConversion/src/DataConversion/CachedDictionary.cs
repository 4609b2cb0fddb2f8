/*
 * Extends Dictionary with methods that snapshot its keys or values into new lists, so callers get
 * copies detached from the live collections; any exception is logged and an empty list returned.
 */
using IXMEBEX.Edge.Common.Helpers;
using System;
using System.Collections.Generic;

namespace DataConversion
{
	internal class CachedDictionary<TKey, TValue>
		: Dictionary<TKey, TValue>
	{

		private readonly AppendedLogger _logger = AppendedLogger.GetLogger("SafeDictionary");

		public CachedDictionary()
		{
		}

		public CachedDictionary(IDictionary<TKey, TValue> dictionary)
			: base(dictionary)
		{
		}

		public List<TKey> CopyKeys()
		{
			try
			{
				if (Count > 0)
				{
					var list = new List<TKey>();
					// Sized from Count; if entries are added before CopyTo runs, the array is too
					// small, CopyTo throws, and the catch yields an empty list.
					var buffer = new TKey[Count];
					Keys.CopyTo(buffer, 0);
					list.AddRange(buffer);
					return list;
				}
			}
			catch (Exception ex)
			{
				_logger.Error(ex.Message);
				_logger.Trace(() => ex.StackTrace);
			}
			return new List<TKey>();
		}

		public List<TValue> CopyValues()
		{
			try
			{
				if (Count > 0)
				{
					var list = new List<TValue>();
					var buffer = new TValue[Count];
					Values.CopyTo(buffer, 0);
					list.AddRange(buffer);
					return list;
				}
			}
			catch (Exception ex)
			{
				_logger.Error(ex.Message);
				_logger.Trace(() => ex.StackTrace);
			}
			return new List<TValue>();
		}
	}
}
