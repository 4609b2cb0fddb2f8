/*
 * Declares a contract for objects that expose string key/value pairs through one dictionary.
 */
using System.Collections.Generic;

namespace DataConversion
{
    internal interface IValueSource
    {
        Dictionary<string, string> Values { get; }
    }
}
