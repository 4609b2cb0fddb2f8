/*
 * Runs a shared collection engine against one SNMP device and turns its output into scanned data,
 * while also offering get and get-next calls with a chosen text encoding. Scan gives this scanner,
 * the shared serialized settings, the device address and a property-group mask to the engine's
 * ExecuteEngine, then logs the outcome as success, partial result or failure. GetEntireColumn and
 * GetSelectiveColumn copy an SNMP table into a DataTable. The first fills one column by walking
 * get-next and returns the row indexes whose values pass a threshold. The second fetches another
 * column only for those rows. The engine and its settings are created lazily once and shared by
 * every scanner instance.
 */
using IXMEBEX.Edge.Common;
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using IXMEBEX.Fallback.Onsite.Common.Models;
using BriroVan.Engine;
using BriroVan.Engine.Data;
using Lextm.SharpSnmpLib;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading;
using PrinterAudit;
namespace PrinterAudit
{
  public sealed class OnsiteSnmpScanner : 
    EmbeddedEngineSnmp<AuditExport.ScanValue>,
    IOnsiteSnmp,
    IDisposable
  {
    /// <summary>
    /// Lazy&lt;T&gt; with no mode argument is thread-safe, so scans started at the same time on
    /// thread-pool tasks all get the same engine instance.
    /// </summary>
    private static readonly Lazy<BriroVanCollectionEngine> LazyEngine = new Lazy<BriroVanCollectionEngine>((Func<BriroVanCollectionEngine>) (() => new BriroVanCollectionEngine()));
    /// <summary>
    /// The settings are serialized once, on first use, from timeouts and a thread limit held in
    /// embedded data, and that string is reused by every scan.
    /// </summary>
    private static readonly Lazy<string> LazyEngineSettings = new Lazy<string>((Func<string>) (() => BriroVanCollectionEngine.Serialize(new EngineParameters()
    {
      ZenviviaAgentTimeout = EmbeddedData.ReadInt32(12583),
      HttpTimeout = EmbeddedData.ReadInt32(12587),
      ThreadsLimit = EmbeddedData.ReadInt32(12591)
    })));
    private const BriroVan.Engine.PropertyGroup AuditedPropertyGroups = BriroVan.Engine.PropertyGroup.Attributes | BriroVan.Engine.PropertyGroup.Meters | BriroVan.Engine.PropertyGroup.Supplies | BriroVan.Engine.PropertyGroup.Status | BriroVan.Engine.PropertyGroup.Alerts | BriroVan.Engine.PropertyGroup.ToshibaData;
    private int timeout;
    /// <summary>
    /// Get and GetNext use this encoding to decode values, so changing it affects all later
    /// requests on this instance.
    /// </summary>
    private Encoding localEncoding = Encoding.UTF8;

    public OnsiteSnmpScanner(
      IAsyncSnmp snmp,
      SnmpDevice device)
      : base(snmp, device, (CollectionEngineType) EmbeddedData.ReadInt32(11107))
    {
    }

    /// <summary>
    /// On any exception this returns null rather than an empty sequence, so callers must handle a
    /// null result.
    /// </summary>
    public override IEnumerable<ScannedData> Scan(CancellationToken cancellationToken)
    {
      try
      {
        this._log.Debug(new AppendedLogger.MessageDelegate(this.GetScanStartMessage));
        BriroVanCollectionEngine engine = OnsiteSnmpScanner.LazyEngine.Value;
        // This scanner is passed to the engine together with the address and a property-group mask
        // read from embedded data, and the call returns one BriroVanData holding both the results
        // and any error.
        BriroVanData auditData = engine.ExecuteEngine(this, OnsiteSnmpScanner.LazyEngineSettings.Value, this.IPAddress.ToString(), (BriroVan.Engine.PropertyGroup)EmbeddedData.ReadInt32(11007), cancellationToken);
        IEnumerable<ScannedData> results = BriroVanExtensions.ToScannedData(auditData);
        // An empty ErrorDetails counts as success. An error with more results than the embedded
        // threshold is logged as a warning, because partial data still comes back. Any other error
        // is logged as an error. In every case results are returned.
        if (string.IsNullOrWhiteSpace(auditData.ErrorDetails))
          this._log.Debug((AppendedLogger.MessageDelegate) (() => string.Format(EncodedStrings.DecodeString(36632), (object) this._device.ServerDeviceId, (object) this.IPAddress, (object) results.Count<ScannedData>())));
        else if (results.Count<ScannedData>() > EmbeddedData.ReadInt32(11011))
          this._log.Warn(string.Format(EncodedStrings.DecodeString(33487), (object) this._device.ServerDeviceId, (object) this.IPAddress, (object) results.Count<ScannedData>(), (object) auditData.ErrorCode, (object) auditData.ErrorDetails));
        else
          this._log.Error(string.Format(EncodedStrings.DecodeString(33623), (object) this._device.ServerDeviceId, (object) this.IPAddress, (object) auditData.ErrorCode, (object) auditData.ErrorDetails));
        return results;
      }
      catch (Exception ex)
      {
        // When trace logging is on, the full exception goes to the trace level. Otherwise only the
        // combined messages are logged as an error.
        string str = string.Format(EncodedStrings.DecodeString(33706), (object) this._device.ServerDeviceId, (object) this.IPAddress, (object) ex.GetMessages((byte) EmbeddedData.ReadInt32(11059)));
        if (this._log.IsTraceEnabled)
          this._log.Trace(str, ex);
        else
          this._log.Error(str);
        return (IEnumerable<ScannedData>) null;
      }
    }

    [Obsolete("Pulse manages SNMP retries and timeout settings")]
    public int Timeout
    {
      get => this.timeout;
      set => this.timeout = value;
    }

    /// <summary>
    /// Each read sends a fresh SNMP get for sysObjectID and compares the reply, as a string, with a
    /// fixed value.
    /// </summary>
    public bool IsZenviviaAgent => this.Get(MibBase.mgmt.mib2.system.sysObjectId.ToStringTrimmed()).Value.ToString().Equals(EncodedStrings.DecodeString(2827));

    public Encoding LocalEncoding
    {
      get => this.localEncoding;
      set => this.localEncoding = value;
    }

    public AuditExport.ScanValue Get(string oid) => this.PulseSnmpGet(new ObjectIdentifier(oid), this.LocalEncoding);

    /// <summary>
    /// The Ex variants add nothing and only forward to Get and GetNext.
    /// </summary>
    public AuditExport.ScanValue GetEx(string oid) => this.Get(oid);

    public AuditExport.ScanValue GetNext(string oid) => this.PulseSnmpGetNext(new ObjectIdentifier(oid), this.LocalEncoding);

    public AuditExport.ScanValue GetNextEx(string oid) => this.GetNext(oid);

    /// <summary>
    /// The new column is typed int only for one fixed column name when valueType is empty or
    /// matches a fixed value, and is string otherwise. Columns.Add is outside the try, so an
    /// existing column with the same name throws to the caller.
    /// </summary>
    public List<int> GetEntireColumn(
      string startOid,
      string prefix,
      ref DataTable metersTable,
      string columnName,
      string valueType,
      CancellationToken cancellationToken)
    {
      List<int> intList = new List<int>();
      Type dataType = typeof (string);
      if (columnName.Equals(EncodedStrings.DecodeString(4649)) && (string.IsNullOrEmpty(valueType) || valueType.Equals(EncodedStrings.DecodeString(33781))))
        dataType = typeof (int);
      DataColumn column = metersTable.Columns.Add(columnName, dataType);
      AuditExport.ScanValue snmpValue;
      string oid = startOid;
      int rowIndex = EmbeddedData.ReadInt32(11063);
      // The walk stops on cancellation, on a null reply, on an OID equal to the start or previous
      // OID (which would mean no progress), or on an OID that no longer contains startOid as a
      // substring.
      while (!cancellationToken.IsCancellationRequested)
      {
        try
        {
          snmpValue = this.GetNextEx(prefix + oid);
          if (snmpValue != null && snmpValue.Value != null && !(startOid == snmpValue.ObjectIdentifier) && !(oid == snmpValue.ObjectIdentifier) && snmpValue.ObjectIdentifier.Contains(startOid))
          {
            rowIndex += EmbeddedData.ReadInt32(11067);
            oid = snmpValue.ObjectIdentifier;
            // A row is appended only when the table is still shorter than rowIndex, so rows
            // created by an earlier column are reused and the columns stay aligned.
            if (metersTable.Rows.Count < rowIndex)
              metersTable.Rows.Add(metersTable.NewRow());
            int result;
            // Numeric values above one embedded threshold have their row index recorded, and
            // values at or below another threshold are stored as DBNull. A non-numeric value
            // written to an int column makes DataTable throw, which ends the walk through the
            // catch.
            if (int.TryParse(snmpValue.Value.ToString(), out result))
            {
              if (result > EmbeddedData.ReadInt32(11071))
                intList.Add(rowIndex);
              metersTable.Rows[rowIndex - EmbeddedData.ReadInt32(11075)][columnName] = result <= EmbeddedData.ReadInt32(11079) ? (object) DBNull.Value : (object) result;
            }
            else
              metersTable.Rows[rowIndex - EmbeddedData.ReadInt32(11083)][columnName] = (object) snmpValue.Value.ToString();
          }
          else
            break;
        }
        catch (Exception ex)
        {
          // Any failure is logged at debug level and stops the walk, and the rows already filled
          // stay in the table.
          this._log.Debug(EncodedStrings.DecodeString(33788) + ex.GetBaseException().Message);
          break;
        }
      }
      // The returned indexes are rowIndex values, not table positions. GetSelectiveColumn expects
      // these same values and subtracts its own offset from them.
      return intList;
    }

    /// <summary>
    /// One get-next finds the first instance OID under startOid. Then, for each selected row, one
    /// OID component (counted from the end) is replaced with the row index and fetched directly.
    /// The rows must already exist, for example from GetEntireColumn.
    /// </summary>
    public void GetSelectiveColumn(
      string startOid,
      string prefix,
      string columnIndex,
      ref DataTable metersTable,
      List<int> selectedRowIndexes,
      CancellationToken cancellationToken)
    {
      string columnName = EncodedStrings.DecodeString(4706) + columnIndex;
      DataColumn column = metersTable.Columns.Add(columnName, typeof (string));
      string oid = startOid;
      try
      {
        AuditExport.ScanValue snmpValue = this.GetNextEx(prefix + oid);
        if (snmpValue != null && snmpValue.Value != null && snmpValue.ObjectIdentifier.Contains(startOid))
        {
          oid = snmpValue.ObjectIdentifier;
          foreach (int selectedRowIndex in selectedRowIndexes)
          {
            if (cancellationToken.IsCancellationRequested)
              break;
            string[] oidParts = oid.Split((char) EmbeddedData.ReadInt32(11095));
            oidParts[oidParts.Length - EmbeddedData.ReadInt32(11099)] = selectedRowIndex.ToString() ?? "";
            oid = string.Join(EncodedStrings.DecodeString(9), oidParts);
            snmpValue = this.GetEx(prefix + oid);
            metersTable.Rows[selectedRowIndex - EmbeddedData.ReadInt32(11103)][column] = (object) snmpValue.Value.ToString();
          }
        }
      }
      catch (Exception ex)
      {
        // Any exception, such as a missing row or a null reply, is logged at debug level and skips
        // the remaining rows, and values already written stay.
        this._log.Debug(EncodedStrings.DecodeString(33835) + ex.GetBaseException().Message);
      }
    }

    /// <summary>
    /// Raw SNMP results are turned into ScanValue by BriroVanExtensions, which uses DecodeText for
    /// text and this scanner's logger.
    /// </summary>
    protected override AuditExport.ScanValue MapToMibResult(
      SnmpResult result,
      Encoding localEncoding,
      bool getNext = false)
    {
      return BriroVanExtensions.ToSnmpValue(result, localEncoding, this._log, getNext, BriroVanExtensions.DecodeText);
    }

    private string GetScanStartMessage() => string.Format(EncodedStrings.DecodeString(33888), (object) this._device.ServerDeviceId, (object) this.IPAddress);
  }
}
