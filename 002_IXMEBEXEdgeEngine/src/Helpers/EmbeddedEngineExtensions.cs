using System;
using System.Collections.Generic;
using System.Linq;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Fallback.PELRARIO.Common;
using DC;
using FC;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class EmbeddedEngineExtensions
    {
        public static IEnumerable<ScannedData> ToPulseData(
            this Dictionary<string, PFDataValue> ixmebex4Values
        )
        {
            var result = new List<ScannedData>();
            if (ixmebex4Values == null)
                return result;
            foreach (var item in ixmebex4Values)
            {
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
                    case cb21b8d6dbe5e7b56a24a332c9c193828 pintValue:
                        if (pintValue.cc23d9e6bb4f7c6b81e43aba5b6a0cf45.HasValue)
                        {
                            result.Add(
                                new ScannedData
                                {
                                    Id = item.Key ?? "",
                                    DataType = "Integer",
                                    Data = pintValue.cc23d9e6bb4f7c6b81e43aba5b6a0cf45.Value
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
            foreach (var c in (onsiteValues.DevicesAsExportDataItems ?? Enumerable.Empty<c9d2fe2ba9ec2a546e9965a6e38dd17df>()))
                foreach (var d in c.ToPulseData())
                    yield return d;
        }

        public static IEnumerable<ScannedData> ToPulseData(
            this c9d2fe2ba9ec2a546e9965a6e38dd17df centralDataItem
        )
        {
            foreach (var v in (centralDataItem.c748f13b89c6477fe72b0a5bb0da70b95 ?? Enumerable.Empty<c15681673e27bdea29b692250a466a2d2>()))
                yield return new ScannedData
                {
                    Id = v.ce6952d5f59ff3adf88d5eb02d50a85a2.ToString(),
                    DataType = "OnsiteData",
                    Data = v.c979a4e5734c77ec233ad4cd99b338a6b
                };
            foreach (var c in (centralDataItem.c1b12e446c26763b8d81636c6bd682471 ?? Enumerable.Empty<c77e0e0bd11cbda63ab1bcca4a2541af3>()))
                for (var j = 0; j < (c.c979a4e5734c77ec233ad4cd99b338a6b?.Count ?? 0); j++)
                    foreach (var v in c.c979a4e5734c77ec233ad4cd99b338a6b[j].c748f13b89c6477fe72b0a5bb0da70b95)
                        yield return new ScannedData
                        {
                            Id = $"{c.ce6952d5f59ff3adf88d5eb02d50a85a2}.{j}.{v.ce6952d5f59ff3adf88d5eb02d50a85a2}",
                            DataType = "OnsiteData",
                            Data = v.c979a4e5734c77ec233ad4cd99b338a6b
                        };
        }
    }
}
