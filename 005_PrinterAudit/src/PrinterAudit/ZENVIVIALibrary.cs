/*
 * Log levels from None to Trace with alias names, plus the probe kinds.
 */
namespace PrinterAudit
{
  public enum LogLevel
  {
    None,
    Fatal,
    Error,
    Warning,
    Info,
    Debug,
    Trace,
    // other names callers use
    DEBUG = Debug,
    INFO = Info,
    Informational = Info,
    Events = Info,
    ERROR = Error,
    Errors = Error,
    Critical = Fatal,
    Verbose = Debug,
    All = Trace,
    Off = None,
  }

  public enum ProbeKind
  {
    Standard = 1,
    Extended = 2,
  }
}
