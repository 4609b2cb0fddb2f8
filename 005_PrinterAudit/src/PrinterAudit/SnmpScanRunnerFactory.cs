/*
 * Maps scan instructions to runners: any instruction with a fixed prefix gets a new SnmpScanRunner
 * that shares this factory's IAsyncSnmp, and any other instruction gets null.
 */
using IXMEBEX.Edge.Common.Communication;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Scanning;
using IXMEBEX.Edge.Engine.Communication;
using IXMEBEX.Edge.Engine.Scanning;
using PrinterAudit;
namespace PrinterAudit
{
  public class SnmpScanRunnerFactory : IScanRunnerFactory
  {
    private readonly IAsyncSnmp snmp;

    public SnmpScanRunnerFactory(IAsyncSnmp snmp) => this.snmp = snmp;

    /// <summary>
    /// A null instruction throws NullReferenceException, and string StartsWith compares using the
    /// current culture.
    /// </summary>
    public IScanRunner TryParse(string scanInstruction) => !scanInstruction.StartsWith(EncodedStrings.DecodeString(33472)) ? (IScanRunner) null : (IScanRunner) new SnmpScanRunner(this.snmp);
  }
}
