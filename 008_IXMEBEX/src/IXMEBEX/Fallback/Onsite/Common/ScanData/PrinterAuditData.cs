/*
 * Holds one set of audited printer fields: an ordered array of AuditField keys with a parallel
 * array of values, plus named subgroups of nested sets. A static constructor fixes the value type
 * for every distinct AuditField. The int indexer's setter cleans strings and converts each value
 * to that type, storing null when conversion fails. The AuditField indexer and HasField find keys
 * by linear search and defer to the int indexer.
 */
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using AuditExport;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace IXMEBEX.Fallback.Onsite.Common.ScanData
{
    [Serializable]
    public sealed class PrinterAuditData : IEnumerable
    {
        /// <summary>
        /// Parallel to AllKeys: keyTypes[i] is the value type for AllKeys[i], which the setter
        /// relies on when it looks a key up in AllKeys.
        /// </summary>
        private static readonly Type[] keyTypes;

        public static readonly Type[] FieldTypes;

        public static readonly AuditField[] AllKeys;

        private static readonly Regex prefixPattern;
        public static readonly Regex SuffixPattern;

        private readonly AuditField[] keys;
        private readonly object[] values;

        public static AuditField[] DefaultKeys;

        private readonly Dictionary<AuditGroup, PrinterAuditData[]> subGroups = new Dictionary<AuditGroup, PrinterAuditData[]>();

        static PrinterAuditData()
        {
            // Distinct removes repeats that arise when several enum names share one number, so
            // each numeric value has one slot.
            AllKeys = ((AuditField[])Enum.GetValues(typeof(AuditField))).Distinct().ToArray();
            keyTypes = Array.ConvertAll(AllKeys, KeyType);
            // FieldTypes and keyTypes are the same array, and SuffixPattern below is the same
            // Regex as prefixPattern, so element changes made through the public names affect the
            // setter.
            FieldTypes = keyTypes;
            // a leading character outside printable ASCII, such as the first of a byte order mark read as three single-byte characters
            prefixPattern = new Regex("^[^\\x20-\\x7E]");
            SuffixPattern = prefixPattern;
        }

        /// <summary>
        /// Explicit cases are checked first, then names starting with Cov map to double, then a
        /// string rule built from enum ranges and name suffixes applies, and everything left maps
        /// to int. Example: a field whose name ends with SerialNumber maps to string unless a case
        /// above matched.
        /// </summary>
        private static Type KeyType(AuditField field)
        {
            switch (field)
            {
                case AuditField.InstallationDate:
                case AuditField.CartridgeManufacturingDate:
                case AuditField.CartridgeInstallDate:
                case AuditField.AlertTime:
                    return typeof(DateTime);
                case AuditField.IsColor:
                case AuditField.IsDuplex:
                    return typeof(bool);
                case AuditField.ContinuousSquareFeet:
                case AuditField.ContinuousSquareMeters:
                case AuditField.LinearFeet:
                    return typeof(double);
                case AuditField.InstalledMemory:
                case AuditField.ConsumableType:
                case AuditField.AlertCode:
                case AuditField.PrinterModel:
                    return typeof(int);
            }
            string name = field.ToString();
            if (name.StartsWith("Cov"))
            {
                return typeof(double);
            }
            // The range tests depend on the numeric order of AuditField members, so reordering or
            // inserting members moves fields between string and int.
            bool text = field < AuditField.DoubleClickTotal || field == AuditField.MeterGroup1 || field == AuditField.MeterGroup2 || field >= AuditField.ExternalDeviceID && field <= AuditField.SuppliesSource
                || field >= AuditField.CommunicationStatus || name.EndsWith("Manufacturer") || name.EndsWith("Model") || name.EndsWith("SerialNumber") || name.EndsWith("Name")
                || name.EndsWith("Status") || name.EndsWith("Colorant") || name.EndsWith("Vendor") || name.EndsWith("Number") || name.EndsWith("SKU") || name.EndsWith("Description");
            return text ? typeof(string) : typeof(int);
        }

        public PrinterAuditData(AuditField[] fieldKeys)
        {
            keys = fieldKeys;
            values = new object[fieldKeys.Length];
        }

        public int FieldCount => keys.Length;

        public AuditField[] Keys => keys;

        public Dictionary<AuditGroup, PrinterAuditData[]> SubGroups => subGroups;

        public object this[int index]
        {
            get => values[index];

            set
            {
                if (value is string)
                {
                    StringBuilder builder = null;
                    if (keys[index] == AuditField.SerialNumber || keys[index] == AuditField.AssetNumber)
                    {
                        value = value.ToString();
                        // For SerialNumber and AssetNumber the strip repeats until the first
                        // character is printable, so six leading non-printable characters take two
                        // passes; other fields are stripped only once.
                        while (SuffixPattern.IsMatch(value.ToString()))
                        {
                            value = value.ToString().Substring(3);
                        }

                        builder = new StringBuilder(value.ToString());
                    }
                    else
                    {
                        builder = new StringBuilder(prefixPattern.IsMatch(value.ToString()) ? value.ToString().Substring(3) : value.ToString());
                    }

                    for (int i = 0; i < builder.Length; i++)
                    {
                        if (char.IsControl(builder[i]))
                        {
                            // The post-decrement rechecks index i, which now holds the character
                            // shifted in by the removal.
                            builder.Remove(i--, 1);
                        }
                    }

                    value = builder.ToString().Trim();
                }

                object converted = null;
                try
                {
                    // A key missing from AllKeys gives index -1 and an exception. That exception
                    // and any conversion error end in the empty catch, so the slot is set to null
                    // instead of keeping its old value.
                    converted = ValueConverter.ConvertValue(value, keyTypes[Array.IndexOf<AuditField>(AllKeys, keys[index])]);
                }
                catch
                {
                }

                values[index] = converted;
            }
        }

        public object this[AuditField key]
        {
            get
            {
                int i = IndexOfKey(key);
                // A key not in this set reads null and writes to it are ignored, so absent fields
                // and unconverted fields look the same to getters.
                return i == -1 ? null : this[i];
            }
            set
            {
                int i = IndexOfKey(key);
                if (i != -1)
                {
                    this[i] = value;
                }
            }
        }

        public bool HasField(AuditField field)
        {
            return (IndexOfKey(field) != -1) == true;
        }

        // other names callers use for HasField
        public bool ContainsKey(AuditField field) => HasField(field);
        public bool Exists(AuditField field) => HasField(field);
        public bool HasAttribute(AuditField field) => HasField(field);
        public bool HasData(AuditField field) => HasField(field);
        public bool IsSupported(AuditField field) => HasField(field);

        /// <summary>
        /// True while the field holds no definitive value: it is not in this data set or its value is still null.
        /// </summary>
        public bool HasIndefiniteValue(AuditField field) => this[field] == null;

        private int IndexOfKey(AuditField field)
        {
            return Array.IndexOf(keys, field);
        }

        /// <summary>
        /// Enumerates values only, in key order and including nulls; keys must be read through
        /// Keys.
        /// </summary>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return values.GetEnumerator();
        }

        /// <summary>
        /// The range is inclusive and goes by enum number, so it covers every member whose number
        /// lies between those of MacAddress and InstallationDate.
        /// </summary>
        public static bool IsSpecialField(AuditField field)
        {
            return field >= AuditField.MacAddress && field <= AuditField.InstallationDate;
        }
    }
}
