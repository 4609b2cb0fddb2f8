/*
 * Holds the scanned values for one datapoint, the time they were taken and the SNMP timeout state;
 * Json.NET reads and writes it through the protected setters. SetRawValue is the update path. A
 * clean result replaces Values and ScanTime, while a result containing an SNMP timeout only
 * records LatestValues and the timeout time, so the last good data stays in Values. Both time
 * setters reject unset dates.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Models
{
    public class DataValue
    {
        private DateTimeOffset _scanTime;
        private DateTimeOffset? _lastSnmpTimeout;

        [JsonProperty]
        public string Id { get; protected set; }

        [JsonProperty]
        public DateTimeOffset ScanTime
        {
            get => _scanTime;
            protected set
            {
                // Runs on construction, updates and deserialization alike, so a missing time fails
                // at once with ArgumentOutOfRangeException.
                CheckDateTimeOffset($"{nameof(ScanTime)}", value);
                _scanTime = value;
            }
        }

        [JsonProperty]
        public IEnumerable<ScannedData> Values { get; protected set; }

        [JsonProperty]
        public DateTimeOffset? LastSnmpTimeout
        {
            get => _lastSnmpTimeout;
            protected set
            {
                // A null assignment is ignored, so once a timeout time is set it can be moved but
                // never cleared.
                if (!value.HasValue) return;

                CheckDateTimeOffset($"{nameof(LastSnmpTimeout)}", value.Value);

                _lastSnmpTimeout = value;
            }
        }

        [JsonProperty]
        public bool IsSnmpTimeout { get; protected set; }

        [JsonProperty]
        public IEnumerable<ScannedData> LatestValues { get; protected set; }

        [Obsolete("Empty constructor for deserialization support only")]
        [JsonConstructor]
        protected DataValue()
        {
        }

        public DataValue(string id, object data, string dataType, DateTimeOffset scanTime)
            : this(id, new[]
            {
                new ScannedData
                {
                    Id = id,
                    Data = data,
                    DataType = dataType
                }
            }, scanTime)
        {
        }

        /// <summary>
        /// A default scanTime means none was given, and the current UTC time is used instead, which
        /// keeps the ScanTime check from throwing.
        /// </summary>
        public DataValue(string id, IEnumerable<ScannedData> scannedData = null,
            DateTimeOffset scanTime = default)
        {
            Id = id;
            Values = scannedData;
            ScanTime = !scanTime.Equals(default) ? scanTime : DateTimeOffset.UtcNow;
        }

        public void ApplyTimeOffset(TimeSpan offset)
        {
            // Goes through the checked setter, so an offset that lands at year 1 or earlier
            // throws.
            ScanTime = ScanTime.Add(offset);
        }

        public DataValue SetRawValue(IEnumerable<ScannedData> values, DateTimeOffset scanTime)
        {
            // Null means no new data: only the time advances, and while a timeout is in force the
            // timeout time advances with it.
            if (values == null)
            {
                ScanTime = scanTime;
                if (IsSnmpTimeout)
                {
                    LastSnmpTimeout = scanTime;
                }
            }
            else
            {
                // LatestValues always holds the most recent raw result, even a timed-out one.
                LatestValues = values;
                if (values.Any(x => x.IsSnmpTimeout()))
                {
                    IsSnmpTimeout = true;
                    LastSnmpTimeout = scanTime;
                }
                else
                {
                    // A clean result clears the flag but keeps LastSnmpTimeout as a record of the
                    // last timeout.
                    Values = values;
                    ScanTime = scanTime;
                    IsSnmpTimeout = false;
                }
            }

            return this;
        }

        public override string ToString()
        {
            if (Values == null) return $"[{Id}](null)";

            switch (Values.Count())
            {
                case 0:
                    return $"[{Id}](no data)";
                case 1:
                    return $"[{Id}]{Values.First()}";
                default:
                    var message = Values.Select(x => $" * {x}").Join(Environment.NewLine);
                    return $"[{Id}]{message}";
            }
        }

        public override bool Equals(object obj)
        {
            // Only exact DataValue instances can be equal, so a subclass never equals one; a null
            // obj passes this test and is rejected after the cast.
            if (obj != null && obj.GetType() != typeof(DataValue)) return false;
            var other = (DataValue)obj;

            if (other == null) return false;

            // Values are compared item by item when both are present, while LatestValues uses
            // plain Equals.
            if (string.Equals(Id, other.Id) && ScanTime.Equals(other.ScanTime) &&
                (Values == null || other.Values == null ? Equals(Values, other.Values) : Values.SequenceEqual(other.Values)) &&
                LastSnmpTimeout.Equals(other.LastSnmpTimeout) && IsSnmpTimeout.Equals(other.IsSnmpTimeout) &&
                Equals(LatestValues, other.LatestValues)) return true;
            return false;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = Id != null ? Id.GetHashCode() : 0;
                hashCode = (hashCode * 397) ^ ScanTime.GetHashCode();
                hashCode = (hashCode * 397) ^ (Values != null ? Values.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ LastSnmpTimeout.GetHashCode();
                hashCode = (hashCode * 397) ^ IsSnmpTimeout.GetHashCode();
                hashCode = (hashCode * 397) ^ (LatestValues != null ? LatestValues.GetHashCode() : 0);

                return hashCode;
            }
        }

        private void CheckDateTimeOffset(string propertyName, DateTimeOffset value)
        {
            // Year 1 or earlier covers DateTimeOffset.MinValue and the dates near it, all treated
            // as unset.
            if (value.Equals(default) || value.Year <= 1)
            {
                throw new ArgumentOutOfRangeException(nameof(value),
                    $"Invalid {propertyName} used with data ({value})");
            }
        }
    }
}
