/*
 * Declares the flag groups of device properties, the discovery scopes, the logging contract and
 * the callback raised with a changed scan value.
 */
using System;
using AuditExport;

namespace BriroVan.Engine
{
  /// <summary>
  /// The values are distinct bits, so groups combine with bitwise OR; for example, Identity |
  /// Meters gives 5.
  /// </summary>
  [Serializable]
  [Flags]
  public enum PropertyGroup
  {
    Identity = 1,
    Attributes = 2,
    Meters = 4,
    Supplies = 8,
    Status = 16, // 0x00000010
    Alerts = 32, // 0x00000020
    ToshibaData = 256, // 0x00000100
  }

  [Serializable]
  public enum DiscoveryType
  {
    AllDevices,
    NetworkedDevices,
    LocalDevices,
  }
}

namespace PrinterAudit
{
  public interface ILogger
  {
    LogLevel GetLevel();

    void Log(
      LogLevel level,
      string message,
      params object[] args);

    void LogException(Exception exception);
  }

  public delegate void VariableChangedHandler(ScanValue variable);
}
