/*
 * Holds the result of one collection run: two version strings, the devices found, an error code
 * with details, and the same devices as export items. CopyAuditFields fills any object from an
 * audit set by reflection. It matches each AuditField's enum name to a public field of that name
 * or, failing that, to a writable property.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml.Serialization;
using PrinterAudit;
using AuditExport;
using IXMEBEX.Fallback.Onsite.Common.ScanData;


namespace BriroVan.Engine.Data
{
  [Serializable]
  public class BriroVanData
  {
    /// <summary>
    /// Both version strings are set when an instance is created, not when it is serialized.
    /// </summary>
    [XmlAttribute]
    public string Version = VersionProvider.CurrentVersion().ToString();
    [XmlAttribute]
    public string EngineVersion = typeof (PrinterAuditCollector).Assembly.GetName().Version.ToString();
    public List<ZENVIVIADevice> Devices = new List<ZENVIVIADevice>();
    public DataCollectionErrors ErrorCode;
    public string ErrorDetails = string.Empty;
    public List<ExportDataItem> DevicesAsExportDataItems = new List<ExportDataItem>();

    internal static void CopyAuditFields(
      object auditDataObject,
      PrinterAuditData auditDataSet)
    {
      foreach (AuditField auditField in PrinterAuditData.AllKeys)
      {
        // Fields that are absent or null in the set are skipped, so the target keeps its current
        // value.
        if (auditDataSet.HasField(auditField) && auditDataSet[auditField] != null)
        {
          string name = Enum.GetName(typeof (AuditField), (object) auditField);
          if (!string.IsNullOrEmpty(name))
          {
            // A public field wins; the property lookup runs only when no field has the name.
            FieldInfo field = auditDataObject.GetType().GetField(name);
            if (field != null)
            {
              try
              {
                // Conversion or assignment failures are swallowed, so one bad value leaves that
                // member unchanged and the loop moves on to the next field.
                object value = AuditExport.ValueConverter.ConvertValue(auditDataSet[auditField], field.FieldType);
                field.SetValue(auditDataObject, value);
              }
              catch
              {
              }
            }
            else
            {
              PropertyInfo propertyInfo = auditDataObject.GetType().GetProperty(name);
              if (propertyInfo != null && propertyInfo.CanWrite)
              {
                try
                {
                  object value = AuditExport.ValueConverter.ConvertValue(auditDataSet[auditField], propertyInfo.PropertyType);
                  propertyInfo.SetValue(auditDataObject, value, (object[]) null);
                }
                catch
                {
                }
              }
            }
          }
        }
      }
    }
  }
}
