/*
 * Builds one device record from a PrinterAuditData set captured at a given scan time.
 * PopulateFromAuditData first copies same-named members through BriroVanData.CopyAuditFields, then
 * handles a few fields explicitly and loads a DeviceStatus. It then walks every top-level key,
 * turning meter and coverage values into entries stamped with that time. Finally it walks the
 * sub-groups to load supply and alert entries. DeviceStatus is kept only when its loader reports
 * data; otherwise it is set to null, which the nullable XmlElement writes as a nil element.
 */
using PrinterAudit;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Xml.Serialization;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace BriroVan.Engine.Data
{
  [Serializable]
  public class ZENVIVIADevice
  {
    /// <summary>
    /// String members start empty rather than null, so members the audit set does not fill stay
    /// empty.
    /// </summary>
    public string Manufacturer = string.Empty;
    public string Model = string.Empty;
    public string SerialNumber = string.Empty;
    public string SKU = string.Empty;
    public string MacAddress = string.Empty;
    public string IPAddress = string.Empty;
    public string LocalID = string.Empty;
    public string HostName = string.Empty;
    public string AssetNumber = string.Empty;
    public string Location = string.Empty;
    public string Description = string.Empty;
    public string FirmwareVersion = string.Empty;
    public string ServiceContact = string.Empty;
    public string FirmwareVersion2 = string.Empty;
    public string FirmwareVersion3 = string.Empty;
    public string FirmwareVersion4 = string.Empty;
    /// <summary>
    /// These have no initializer; when the set does not fill them they keep false, 0 and
    /// DateTime.MinValue.
    /// </summary>
    public bool ColorCapable;
    public int InstalledMemory;
    public DateTime InstallationDate;
    [XmlElement("DeviceStatus", IsNullable = true)]
    public ZENVIVIADeviceStatus DeviceStatus;
    public List<ZENVIVIAMeter> ZENVIVIAMeters = new List<ZENVIVIAMeter>();
    public List<ZENVIVIACoverage> ZENVIVIACoverages = new List<ZENVIVIACoverage>();
    public List<ZENVIVIASupply> ZENVIVIASupplies = new List<ZENVIVIASupply>();
    public List<ZENVIVIAAlertEntry> ZENVIVIAAlertEntries = new List<ZENVIVIAAlertEntry>();

    internal void PopulateFromAuditData(
      PrinterAuditData auditDataSet,
      DateTime scanTime)
    {
      // This runs first so that the explicit assignments below override whatever the reflective
      // copy wrote to the same members.
      BriroVanData.CopyAuditFields((object) this, auditDataSet);
      // IPAddress is replaced by the value's string form only when the field exists and is
      // non-null.
      if (auditDataSet.HasField((AuditField) EmbeddedData.ReadInt32(12183)))
      {
        if (auditDataSet[(AuditField) EmbeddedData.ReadInt32(12187)] != null)
          this.IPAddress = auditDataSet[(AuditField) EmbeddedData.ReadInt32(12191)].ToString();
      }
      if (auditDataSet.HasField((AuditField) EmbeddedData.ReadInt32(12195)))
      {
        DateTime result;
        // The value is cast to DateTime for the MinValue test, then parsed again from its string
        // form; a MinValue or unparsable value leaves InstallationDate untouched.
        if (auditDataSet[(AuditField) EmbeddedData.ReadInt32(12199)] != null && (DateTime) auditDataSet[(AuditField) EmbeddedData.ReadInt32(12203)] != DateTime.MinValue && DateTime.TryParse(auditDataSet[(AuditField) EmbeddedData.ReadInt32(12207)].ToString(), out result))
          this.InstallationDate = result;
      }
      // The condition requires the value to be true, so this only ever sets true and never clears
      // a value copied earlier.
      if (auditDataSet.HasField((AuditField) EmbeddedData.ReadInt32(12211)) && auditDataSet[(AuditField) EmbeddedData.ReadInt32(12215)] != null && (bool) auditDataSet[(AuditField) EmbeddedData.ReadInt32(12219)])
        this.ColorCapable = (bool) auditDataSet[(AuditField) EmbeddedData.ReadInt32(12223)];
      // The status is created before the key walk, but whether it is kept is decided only at the
      // end.
      this.DeviceStatus = new ZENVIVIADeviceStatus();
      bool hasDeviceStatus = this.DeviceStatus.LoadDeviceStatus(auditDataSet, scanTime);
      foreach (AuditField key in auditDataSet.Keys)
      {
        string name = Enum.GetName(typeof (AuditField), (object) key);
        string meterName = string.Empty;
        string coverageName = string.Empty;
        // A key is a meter or a coverage when its AuditField name is also a member name of
        // ZENVIVIAMeterNames or ZENVIVIACoverageNames; for example, a key named CovSumBlack gives
        // the coverageName "CovSumBlack".
        if (Enum.IsDefined(typeof (ZENVIVIAMeterNames), (object) name))
        {
          ZENVIVIAMeterNames zenviviaMeterNames = (ZENVIVIAMeterNames) Enum.Parse(typeof (ZENVIVIAMeterNames), name);
          meterName = zenviviaMeterNames.ToString();
        }
        if (Enum.IsDefined(typeof (ZENVIVIACoverageNames), (object) name))
        {
          ZENVIVIACoverageNames zenviviaCoverageNames = (ZENVIVIACoverageNames) Enum.Parse(typeof (ZENVIVIACoverageNames), name);
          coverageName = zenviviaCoverageNames.ToString();
        }
        // A null value becomes an empty string, which every parse below rejects, so no entry is
        // added.
        string valueText = auditDataSet[key] == null ? string.Empty : auditDataSet[key].ToString();
        // A new NumberFormatInfo has culture-independent defaults; only its decimal separator is
        // adjusted, and only for meter and coverage keys, so the other branches parse with those
        // defaults.
        NumberFormatInfo numberFormatInfo = new NumberFormatInfo();
        if (!string.IsNullOrEmpty(meterName) || !string.IsNullOrEmpty(coverageName))
        {
          // The separator starts as the current thread culture's currency decimal separator. It is
          // then swapped to the other of two decoded separators when the culture uses one of them
          // and valueText's character positions meet the index bounds read from EmbeddedData.
          CultureInfo currentCulture = Thread.CurrentThread.CurrentCulture;
          numberFormatInfo.NumberDecimalSeparator = currentCulture.NumberFormat.CurrencyDecimalSeparator;
          if (currentCulture.NumberFormat.CurrencyDecimalSeparator == EncodedStrings.DecodeString(9) && valueText.IndexOf((char) EmbeddedData.ReadInt32(12231)) < EmbeddedData.ReadInt32(12235) && valueText.IndexOf((char) EmbeddedData.ReadInt32(12239)) > EmbeddedData.ReadInt32(12243))
            numberFormatInfo.NumberDecimalSeparator = EncodedStrings.DecodeString(15208);
          else if (currentCulture.NumberFormat.CurrencyDecimalSeparator == EncodedStrings.DecodeString(15208) && valueText.IndexOf((char) EmbeddedData.ReadInt32(12247)) < EmbeddedData.ReadInt32(12251) && valueText.IndexOf((char) EmbeddedData.ReadInt32(12255)) > EmbeddedData.ReadInt32(12259))
            numberFormatInfo.NumberDecimalSeparator = EncodedStrings.DecodeString(9);
        }
        // Meters take precedence: a name defined in both enums yields only a meter.
        if (!string.IsNullOrEmpty(meterName))
        {
          double result;
          // The adjusted format is tried first, then the current culture's default parse; a value
          // that neither accepts adds no meter.
          if (double.TryParse(valueText, (NumberStyles) EmbeddedData.ReadInt32(12271), (IFormatProvider) numberFormatInfo, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) Enum.Parse(typeof (ZENVIVIAMeterNames), meterName), result));
          else if (double.TryParse(valueText, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) Enum.Parse(typeof (ZENVIVIAMeterNames), meterName), result));
        }
        else if (!string.IsNullOrEmpty(coverageName))
        {
          double result;
          if (double.TryParse(valueText, (NumberStyles) EmbeddedData.ReadInt32(12283), (IFormatProvider) numberFormatInfo, out result))
            this.ZENVIVIACoverages.Add(new ZENVIVIACoverage(scanTime, (ZENVIVIACoverageNames) Enum.Parse(typeof (ZENVIVIACoverageNames), coverageName), result));
          else if (double.TryParse(valueText, out result))
            this.ZENVIVIACoverages.Add(new ZENVIVIACoverage(scanTime, (ZENVIVIACoverageNames) Enum.Parse(typeof (ZENVIVIACoverageNames), coverageName), result));
        }
        else if ((int) key == EmbeddedData.ReadInt32(12287) || (int) key == EmbeddedData.ReadInt32(12291) || (int) key == EmbeddedData.ReadInt32(12295))
        {
          double result;
          if (double.TryParse(valueText, (NumberStyles) EmbeddedData.ReadInt32(12307), (IFormatProvider) numberFormatInfo, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) key, result));
          else if (double.TryParse(valueText, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) key, result));
        }
        else if ((int) key == EmbeddedData.ReadInt32(12311) || (int) key == EmbeddedData.ReadInt32(12315))
        {
          double result;
          if (double.TryParse(valueText, (NumberStyles) EmbeddedData.ReadInt32(12327), (IFormatProvider) numberFormatInfo, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) key, result));
          else if (double.TryParse(valueText, out result))
            this.ZENVIVIAMeters.Add(new ZENVIVIAMeter(scanTime, (ZENVIVIAMeterNames) key, result));
        }
      }
      // Sub-groups are matched by values read from EmbeddedData: one yields supplies, the other
      // alerts, and any other group is ignored.
      foreach (AuditGroup key in auditDataSet.SubGroups.Keys)
      {
        if ((int) key == EmbeddedData.ReadInt32(12335))
        {
          foreach (PrinterAuditData entryData in auditDataSet.SubGroups[key])
          {
            // Rows whose key field is null are skipped and add no supply.
            if (entryData[(AuditField) EmbeddedData.ReadInt32(12343)] != null)
            {
              ZENVIVIASupply zenviviaSupply = new ZENVIVIASupply();
              zenviviaSupply.LoadSupplyData(entryData, scanTime);
              this.ZENVIVIASupplies.Add(zenviviaSupply);
            }
          }
        }
        else if ((int) key == EmbeddedData.ReadInt32(12351))
        {
          foreach (PrinterAuditData entryData in auditDataSet.SubGroups[key])
          {
            // Rows whose key field is null are skipped and add no alert entry.
            if (entryData[(AuditField) EmbeddedData.ReadInt32(12359)] != null)
            {
              ZENVIVIAAlertEntry zenviviaAlertEntry = new ZENVIVIAAlertEntry();
              zenviviaAlertEntry.LoadAlertData(entryData, scanTime);
              this.ZENVIVIAAlertEntries.Add(zenviviaAlertEntry);
            }
          }
        }
      }
      // When LoadDeviceStatus reported false, the status is discarded so that it serializes as
      // nil.
      if (hasDeviceStatus)
        return;
      this.DeviceStatus = null;
    }
  }
}
