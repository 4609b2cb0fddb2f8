/*
 * Turns a PrinterAuditData tree into XML-serializable objects. ToExportItem copies each non-null
 * field as a FieldPair of numeric key and text, then recurses into every subgroup and wraps the
 * results in a ChildPair keyed by the group's number. ExportDataItem holds both lists, and a list
 * stays null when there is nothing to add. The parameterless constructors let XmlSerializer create
 * these classes.
 */
using System;
using System.Collections.Generic;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using System.Xml.Serialization;

namespace AuditExport
{
    public class AuditExporter
    {
        public static ExportDataItem ToExportItem(PrinterAuditData auditData)
        {
            ExportDataItem item = new ExportDataItem();

            for (int i = 0; i < auditData.FieldCount; i++)
            {
                object value = auditData[i];
                // Unset slots and values that could not be converted are null, so they produce no
                // pair at all.
                if (value == null)
                {
                    continue;
                }

                // The list is created only for the first kept value, so an item with no values
                // keeps a null list and XmlSerializer writes no Values element.
                if (item.Values == null)
                {
                    item.Values = new List<FieldPair>();
                }

                string text = value is DateTime
                    ? ((DateTime)value).ToString(c88adbdd30f4188a037e7890722bd5aab.c85148a9403e6ab94c72458cb0bc361bf(85))
                    : value.ToString();

                item.Values.Add(new FieldPair((int)Convert.ToInt16(auditData.Keys[i]), text));
            }

            foreach (KeyValuePair<AuditGroup, PrinterAuditData[]> pair in auditData.SubGroups)
            {
                List<ExportDataItem> children = new List<ExportDataItem>();
                foreach (PrinterAuditData child in pair.Value)
                {
                    // Recursion mirrors the nesting: each child data set becomes its own
                    // ExportDataItem, in the same order as the source array.
                    children.Add(ToExportItem(child));
                }

                if (item.SubGroups == null)
                {
                    item.SubGroups = new List<ChildPair>();
                }
                item.SubGroups.Add(new ChildPair((int)Convert.ToInt16(pair.Key), children));
            }
            return item;
        }
    }

    [XmlRoot("ChildPair")]
    public sealed class ChildPair
    {
        [XmlAttribute("Key")]
        public int Key;

        [XmlElement("Value")]
        public List<ExportDataItem> Items;

        public ChildPair()
        {
        }

        public ChildPair(int key, List<ExportDataItem> items)
        {
            this.Key = key;
            this.Items = items;
        }

        public ChildPair(AuditGroup key, List<ExportDataItem> items) : this((int)(byte)key, items)
        {
        }
    }

    [XmlRoot("ExportDataItem")]
    public sealed class ExportDataItem
    {
        [XmlElement("Values")]
        public List<FieldPair> Values;

        [XmlElement("SubGroups")]
        public List<ChildPair> SubGroups;

        public ExportDataItem()
        {
        }
    }
}
