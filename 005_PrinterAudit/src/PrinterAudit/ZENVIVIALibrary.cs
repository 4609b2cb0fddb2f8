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
  }

  public enum ProbeKind
  {
    Standard = 1,
    Extended = 2,
  }
}
