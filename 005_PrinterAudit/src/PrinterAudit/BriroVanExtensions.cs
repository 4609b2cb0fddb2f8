using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Models;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;

namespace PrinterAudit
{
    public static class BriroVanExtensions
    {
        public static IEnumerable<ScannedData> ToScannedData(this BriroVan.Engine.Data.BriroVanData auditData)
        {
            foreach (var item in (auditData.DevicesAsExportDataItems ?? Enumerable.Empty<AuditExport.ExportDataItem>()))
            {
                foreach (var result in item.ToScannedData())
                {
                    yield return result;
                }
            }
        }

        public static IEnumerable<ScannedData> ToScannedData(this AuditExport.ExportDataItem dataItem)
        {

            foreach (var reading in (dataItem.Values ?? Enumerable.Empty<AuditExport.FieldPair>()))
            {
                yield return new ScannedData()
                {
                    Id = reading.Key.ToString(),
                    DataType = "standard",
                    Data = reading.Value,
                };
            }

            foreach (var group in (dataItem.SubGroups ?? Enumerable.Empty<AuditExport.ChildPair>()))
            {
                for (int i = 0; i < group.Items?.Count; i++)
                {
                    foreach (var groupReading in (group.Items[i].Values ?? Enumerable.Empty<AuditExport.FieldPair>()))
                    {
                        yield return new ScannedData()
                        {
                            Id = string.Format("{0}_{1}_{2}", group.Key, i, groupReading.Key),
                            DataType = "standard",
                            Data = groupReading.Value,
                        };
                    }
                }
            }
        }

        internal static string DecodeText(byte[] data, Encoding encoding)
        {
            if (data == null)
            {
                return null;
            }

            if (data.Length >= 4 && data[0] == 0xEF && data[1] == 0xBB)
            {
                int offset = data.Length >= 8 && data[5] == 0xEF && data[6] == 0xBB ? 8 : 5;
                return encoding.GetString(data.Skip(offset).ToArray());
            }

            return encoding.GetString(data);
        }
    }
}
