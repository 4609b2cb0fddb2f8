/*
 * Flattens engine value maps and export data items into sequences of ScannedData records, each
 * carrying an id, a type label and a payload. The dictionary overload builds a complete list up
 * front and labels each entry by its runtime type. The BriroVanData overload streams every device
 * export item through the ExportDataItem overload. That overload yields the item's own values
 * first, then every value of every subgroup item under a composite id. Null collections at the top
 * levels produce an empty result rather than an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Fallback.PELRARIO.Common;
using DataConversion;
using AuditExport;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class EmbeddedEngineExtensions
    {
        public static IEnumerable<ScannedData> ToPulseData(
            this Dictionary<string, PFDataValue> ixmebex4Values
        )
        {
            var result = new List<ScannedData>();
            // A null map gives back an empty list, never null, so callers can enumerate the result
            // directly.
            if (ixmebex4Values == null)
                return result;
            foreach (var item in ixmebex4Values)
            {
                // The error type is tested first. Any value that is neither an error nor numeric
                // falls to the default branch and is labelled "String" using its raw value member.
                switch (item.Value)
                {
                    case PFDataValueErrors perrorValue:
                        result.Add(
                            new ScannedData
                            {
                                Id = item.Key ?? "",
                                DataType = "Errors",
                                Data = perrorValue.value
                            }
                        );
                        break;
                    case NumericDataValue pintValue:
                        // A numeric entry without a value still produces a record, with null Data,
                        // so its key is not dropped from the output.
                        if (pintValue.NumericValue.HasValue)
                        {
                            result.Add(
                                new ScannedData
                                {
                                    Id = item.Key ?? "",
                                    DataType = "Integer",
                                    Data = pintValue.NumericValue.Value
                                }
                            );
                        }
                        else
                        {
                            result.Add(
                                new ScannedData
                                {
                                    Id = item.Key ?? "",
                                    DataType = "Integer",
                                    Data = null
                                }
                            );
                        }

                        break;
                    default:
                        result.Add(
                            new ScannedData
                            {
                                Id = item.Key ?? "",
                                DataType = "String",
                                Data = item.Value.value
                            }
                        );
                        break;
                }
            }
            return result;
        }

        public static IEnumerable<ScannedData> ToPulseData(
            this BriroVan.Engine.Data.BriroVanData onsiteValues
        )
        {
            // This is a lazy iterator, so nothing is read from the device items until the caller
            // enumerates the result.
            foreach (var c in (onsiteValues.DevicesAsExportDataItems ?? Enumerable.Empty<ExportDataItem>()))
                foreach (var d in c.ToPulseData())
                    yield return d;
        }

        public static IEnumerable<ScannedData> ToPulseData(
            this ExportDataItem centralDataItem
        )
        {
            foreach (var v in (centralDataItem.Values ?? Enumerable.Empty<FieldPair>()))
                yield return new ScannedData
                {
                    Id = v.Key.ToString(),
                    DataType = "OnsiteData",
                    Data = v.Value
                };
            // Subgroup ids join the subgroup key, the item index and the value key with dots. For
            // example, subgroup "A", its second item and value key "x" give "A.1.x". A null Items
            // list counts as zero items.
            foreach (var c in (centralDataItem.SubGroups ?? Enumerable.Empty<ChildPair>()))
                for (var j = 0; j < (c.Items?.Count ?? 0); j++)
                    foreach (var v in c.Items[j].Values)
                        yield return new ScannedData
                        {
                            Id = $"{c.Key}.{j}.{v.Key}",
                            DataType = "OnsiteData",
                            Data = v.Value
                        };
        }
    }
}
