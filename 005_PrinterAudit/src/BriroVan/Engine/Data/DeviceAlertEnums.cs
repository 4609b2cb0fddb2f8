using System;

namespace BriroVan.Engine.Data
{
  // Printer-MIB (RFC 3805) PrtAlertGroupTC; None where a device gives none.
  [Serializable]
  public enum DeviceAlertGroups
  {
      None = 0, Other = 1, HostResourcesMIBStorageTable = 3, HostResourcesMIBDeviceTable = 4, GeneralPrinter = 5, Cover = 6,
      Localization = 7, Input = 8, Output = 9, Marker = 10, MarkerSupplies = 11, MarkerColorant = 12, MediaPath = 13, Channel = 14,
      Interpreter = 15, ConsoleDisplayBuffer = 16, ConsoleLights = 17, Alert = 18, FinDevice = 30, FinSupply = 31,
      FinSupplyMediaInput = 32, FinAttributeTable = 33
  }

  // Printer-MIB (RFC 3805) PrtAlertCodeTC; None where a device gives none.
  [Serializable]
  public enum DeviceAlertCodes
  {
      None = 0, Other = 1, Unknown = 2, CoverOpen = 3, CoverClosed = 4, InterlockOpen = 5, InterlockClosed = 6,
      ConfigurationChange = 7, Jam = 8, SubunitMissing = 9, SubunitLifeAlmostOver = 10, SubunitLifeOver = 11,
      SubunitAlmostEmpty = 12, SubunitEmpty = 13, SubunitAlmostFull = 14, SubunitFull = 15, SubunitNearLimit = 16,
      SubunitAtLimit = 17, SubunitOpened = 18, SubunitClosed = 19, SubunitTurnedOn = 20, SubunitTurnedOff = 21, SubunitOffline = 22,
      SubunitPowerSaver = 23, SubunitWarmingUp = 24, SubunitAdded = 25, SubunitRemoved = 26, SubunitResourceAdded = 27,
      SubunitResourceRemoved = 28, SubunitRecoverableFailure = 29, SubunitUnrecoverableFailure = 30,
      SubunitRecoverableStorageError = 31, SubunitUnrecoverableStorageError = 32, SubunitMotorFailure = 33,
      SubunitMemoryExhausted = 34, SubunitUnderTemperature = 35, SubunitOverTemperature = 36, SubunitTimingFailure = 37,
      SubunitThermistorFailure = 38, DoorOpen = 501, DoorClosed = 502, PowerUp = 503, PowerDown = 504, PrinterNMSReset = 505,
      PrinterManualReset = 506, PrinterReadyToPrint = 507, InputMediaTrayMissing = 801, InputMediaSizeChange = 802,
      InputMediaWeightChange = 803, InputMediaTypeChange = 804, InputMediaColorChange = 805, InputMediaFormPartsChange = 806,
      InputMediaSupplyLow = 807, InputMediaSupplyEmpty = 808, InputManualInputRequest = 809, InputTrayPositionFailure = 810,
      InputTrayElevationFailure = 811, InputCannotFeedSizeSelected = 812, OutputMediaTrayMissing = 901,
      OutputMediaTrayAlmostFull = 902, OutputMediaTrayFull = 903, OutputMailboxSelectFailure = 904,
      MarkerFuserUnderTemperature = 1001, MarkerFuserOverTemperature = 1002, MarkerFuserTimingFailure = 1003,
      MarkerFuserThermistorFailure = 1004, MarkerAdjustingPrintQuality = 1005, MarkerTonerEmpty = 1101, MarkerInkEmpty = 1102,
      MarkerPrintRibbonEmpty = 1103, MarkerTonerAlmostEmpty = 1104, MarkerInkAlmostEmpty = 1105,
      MarkerPrintRibbonAlmostEmpty = 1106, MarkerWasteTonerReceptacleAlmostFull = 1107, MarkerWasteInkReceptacleAlmostFull = 1108,
      MarkerWasteTonerReceptacleFull = 1109, MarkerWasteInkReceptacleFull = 1110, MarkerOpcLifeAlmostOver = 1111,
      MarkerOpcLifeOver = 1112, MarkerDeveloperAlmostEmpty = 1113, MarkerDeveloperEmpty = 1114, MarkerTonerCartridgeMissing = 1115,
      MediaPathMediaTrayMissing = 1301, MediaPathMediaTrayAlmostFull = 1302, MediaPathMediaTrayFull = 1303,
      MediaPathCannotDuplexMediaSelected = 1304, InterpreterMemoryIncrease = 1501, InterpreterMemoryDecrease = 1502,
      InterpreterCartridgeAdded = 1503, InterpreterCartridgeDeleted = 1504, InterpreterResourceAdded = 1505,
      InterpreterResourceDeleted = 1506, InterpreterResourceUnavailable = 1507, InterpreterComplexPageEncountered = 1509,
      AlertRemovalOfBinaryChangeEntry = 1801
  }
}
