/*
 * Public-field pair of a data string and a scan time; warning 649 about never-assigned fields is
 * turned off.
 */
using System;

// ReSharper disable InconsistentNaming
#pragma warning disable 649
namespace IXMEBEX.Edge.Common.Models
{
    public class EncodedValue
    {
        public string Data;
        public DateTimeOffset ScanTime;
    }
}
