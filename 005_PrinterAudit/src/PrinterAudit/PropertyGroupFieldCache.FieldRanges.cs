using System;
using System.Collections.Generic;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using BriroVan.Engine;

namespace PrinterAudit
{
    // Fills the table of audit fields per property group with ranges of the audit fields.
    internal sealed partial class PropertyGroupFieldCache
    {
        private static void InitializePropertyGroupFields()
        {
            propertyGroupFields[PropertyGroup.Identity] = new[] { AuditField.IPAddress, AuditField.LocalID, AuditField.HostName, AuditField.MacAddress, AuditField.Manufacturer, AuditField.Model, AuditField.SerialNumber, AuditField.ProductID1, AuditField.ProductID2, AuditField.MIBFile };
            propertyGroupFields[PropertyGroup.Attributes] = Range(AuditField.Description, AuditField.InstallationDate, AuditField.FirmwareVersion2, AuditField.FirmwareVersion4, AuditField.IsColor, AuditField.IsDuplex, AuditField.InputManufacturer, AuditField.OutputStatus);
            propertyGroupFields[PropertyGroup.Meters] = Range(AuditField.DoubleClickTotal, AuditField.PageCountXeroxLevel3, AuditField.PowerActive, AuditField.PowerSleep2, AuditField.UsagePagesAccent, AuditField.PageCountColorUsageOther);
            propertyGroupFields[PropertyGroup.Supplies] = Range(AuditField.ConsumableType, AuditField.CartridgePrintedPages);
            propertyGroupFields[PropertyGroup.Status] = new[] { AuditField.ConsoleMessage, AuditField.PrinterStatus, AuditField.PrinterError };
            propertyGroupFields[PropertyGroup.Alerts] = Range(AuditField.AlertAllEvents, AuditField.AlertTime);
            propertyGroupFields[PropertyGroup.ToshibaData] = new[] { AuditField.ToshibaData };
        }

        // The named fields from each first to each second bound of the pairs given.
        private static AuditField[] Range(params AuditField[] bounds)
        {
            return Array.FindAll(PrinterAuditData.AllKeys, field =>
            {
                for (int i = 0; i + 1 < bounds.Length; i += 2)
                {
                    if (field >= bounds[i] && field <= bounds[i + 1] && field != AuditField.ConsoleMessage && field != AuditField.PrinterStatus && field != AuditField.PrinterError)
                        return true;
                }
                return false;
            });
        }
    }
}
