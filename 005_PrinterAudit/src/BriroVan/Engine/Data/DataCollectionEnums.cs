/*
 * Error codes and device alert severity and training levels, serialized with the collected data.
 */
using System;

namespace BriroVan.Engine.Data
{
  [Serializable]
  [Flags]
  public enum DataCollectionErrors
  {
    NoError = 0,
    InternalError = 1,
    InvalidParameter = 2,
    CannotDecodeParameter = 3,
  }

  [Serializable]
  public enum DeviceAlertSeverityLevels
  {
    /// <summary>
    /// Unspecified is 100, well outside the 1 to 5 range used by the other severities.
    /// </summary>
    Unspecified = 100, // 0x00000064
    Other = 1,
    Critical = 3,
    Warning = 4,
    WarningBinaryChangeEvent = 5,
  }

  [Serializable]
  public enum DeviceAlertTrainingLevels
  {
    Other = 1,
    Unknown = 2,
    Untrained = 3,
    Trained = 4,
    FieldService = 5,
    Management = 6,
    NoInterventionRequired = 7,
  }
}
