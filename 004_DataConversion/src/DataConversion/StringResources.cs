/*
 * Stores fixed text values as static string fields, spread across nested classes StringTable01 to
 * StringTable24 inside StringResources, with one more class nested inside StringTable09. Callers
 * read a value through its full path, such as StringResources.StringTable03.DataNull, and get the
 * text held in that field. Nothing in these classes reads, formats or looks anything up. Most
 * initialized fields hold text identical to their own name, and several tables declare fields with
 * no initializer, which read as null. Each field is static and neither const nor readonly, so any
 * code in the assembly can read or overwrite it, and every later reader sees the change.
 */
namespace DataConversion {
/// <summary>
/// The class only groups the tables. It declares one field of its own, and everything else is a
/// nested class. Because StringResources is internal, none of the nested tables can be reached from
/// outside this assembly, even though almost all of their fields are public. Nesting creates no
/// inheritance or shared state between the tables. Each one is a separate type with its own static
/// fields and its own type initialization, so a member is always reached by naming the table it
/// sits in.
/// </summary>
internal class StringResources
{
    /// <summary>
    /// This field has no initializer, so it is null until some code assigns it. Concatenation
    /// treats null as empty, so "x" + Title gives "x". Calling a member on it, such as
    /// Title.Length, throws NullReferenceException. Assigning a string reference is atomic in .NET,
    /// so a reader on another thread sees either the old or the new reference, never a torn value.
    /// However, nothing here orders such a write against other reads.
    /// </summary>
    internal static string Title;

    /// <summary>
    /// Holds result and status texts about partitions, boot banks, image upgrades, bootloader
    /// checksums and downloads, and factory and cellular writes. The runtime runs all of this
    /// class's field initializers when it initializes StringTable01, no later than the first read
    /// of one of its fields. That step is separate from the other tables, so reading here does not
    /// initialize StringTable03. These are fields, not constants, so they cannot be switch case
    /// labels or attribute arguments. Compare them with == or string.Equals, which in C# compare
    /// contents ordinally and case-sensitively.
    /// </summary>
    internal class StringTable01
    {
        /// <summary>
        /// Text001 to Text020 are the only initialized fields in this table whose text differs from
        /// the field name. For example, Text001 yields UserError and Text006 yields UpgradeSuccess.
        /// A reader that logs or matches on the value therefore sees the right-hand text. Renaming
        /// one of these fields changes nothing at run time, while editing its literal changes what
        /// every reader receives and every comparison against it.
        /// </summary>
        public static string Text001 = "UserError";
        public static string Text002 = "DualPartitionNotAvailable";
        public static string Text003 = "DualPartitionNotSuported";
        public static string Text004= "BootBankNotFound";
        public static string Text005 = "RootVolumeNotMounted";
        public static string Text006 = "UpgradeSuccess";
        public static string Text007 = "UpgradeFailed";
        public static string Text008 = "UpgradeImageSaveFailed";
        public static string Text009 = "BootBankLabelFailed";
        public static string Text010 = "UpgradeFailedRemovableMedia";
        public static string Text011 = "UpgradeImageXmlEmpty";
        /// <summary>
        /// Text015 holds ErrorIncorrectFormat and Text018 holds ErrorIncorrectImageFormat. The
        /// second is not the first with an extra word matched by prefix. Equality on strings
        /// compares whole contents, so a test against Text015 returns false for the Text018 value.
        /// </summary>
        public static string Text012 = "UpgradeImageInSynch";
        public static string Text013 = "BootBankUpdateSuccessful";
        public static string Text014 = "ErrorUnMounting";
        public static string Text015 = "ErrorIncorrectFormat";
        public static string Text016 = "FlashingFailedRetryingTheOtherPartition";
        public static string Text017 = "UpgradeFailedOnAlternatePartitionBothTriesAreFailed";
        public static string Text018 = "ErrorIncorrectImageFormat";
        public static string Text019 = "NotApplicable";
        public static string Text020 = "FlashingDoneBootbankSwitched";
        /// <summary>
        /// From this field to the end of the table, every value repeats its field name exactly. A
        /// message text found in output can therefore be traced back by searching the code for an
        /// identifier of the same spelling.
        /// </summary>
        public static string RebootSoonToBootInLatestBootBank = "RebootSoonToBootInLatestBootBank";
        public static string RebootSuccessfulInLatestBootBank = "RebootSuccessfulInLatestBootBank";
        /// <summary>
        /// Field names here are long single identifiers, and any spelling oddities, such as
        /// Succeded below or MacAdress further down, are part of both the identifier and the text.
        /// Correcting the spelling in one place only would make the name and the emitted text
        /// diverge. Correcting the identifier alone also breaks every reference to it in the
        /// assembly.
        /// </summary>
        public static string YoullBeLostIfAnyUpgradeFailedAsNoFallbackWouldBeAvailable = "YoullBeLostIfAnyUpgradeFailedAsNoFallbackWouldBeAvailable";
        public static string BootloaderSimCheckSumNullOrEmpty = "BootloaderSimCheckSumNullOrEmpty";
        public static string BootloaderSimCheckSumNotMatched = "BootloaderSimCheckSumNotMatched";
        public static string BootloaderNetCheckSumNullOrEmpty = "BootloaderNetCheckSumNullOrEmpty";
        public static string BootloaderNetCheckSumNotMatched = "BootloaderNetCheckSumNotMatched";
        public static string InvalidImageFile = "InvalidImageFile";
        public static string MultiBootConfigXmlCorrupt = "MultiBootConfigXmlCorrupt";
        public static string FailedToSwitchToNonRemovableBootModes = "FailedToSwitchToNonRemovableBootModes";
        public static string FailedToSwitchToRemovableBootModes = "FailedToSwitchToRemovableBootModes";
        public static string BootModeSwitchedToLatestBootBank = "BootModeSwitchedToLatestBootBank";
        public static string ForcefulUpgradeInProgressAllPortRestrictionRelaxed = "ForcefulUpgradeInProgressAllPortRestrictionRelaxed";
        public static string ForcefulUpgradeSuccessfulAllPortRestricted = "ForcefulUpgradeSuccessfulAllPortRestricted";
        public static string ForcefulUpgradeFailedPleaseTryUpgradeAgain = "ForcefulUpgradeFailedPleaseTryUpgradeAgain";
        public static string BootloaderUpgradeSucceded = "BootloaderUpgradeSucceded";
        public static string BootloaderUpgradeFailed = "BootloaderUpgradeFailed";
        public static string AnotherUpgradationIsAlreadyInProgress = "AnotherUpgradationIsAlreadyInProgress";
        /// <summary>
        /// The bootloader entries split into SIM-side and Net-side names, for example
        /// BootloaderSimCheckSumNotMatched and BootloaderNetCheckSumNotMatched. These are distinct
        /// fields with distinct texts, so code that reports one side cannot accidentally produce
        /// the other's value through a shared field.
        /// </summary>
        public static string BootloaderSimCheckSumRetrieveFailed = "BootloaderSimCheckSumRetrieveFailed";
        public static string BootloaderNetStatusException = "BootloaderNetStatusException";
        public static string BootloaderWriteSimPwdToLogFault = "BootloaderWriteSimPwdToLogFault";
        public static string BootloaderNetWriteException = "BootloaderNetWriteException";
        public static string BootloaderWriteSimPwdToFlashFault = "BootloaderWriteSimPwdToFlashFault";
        public static string BootloaderWriteConfigParamToLogFault = "BootloaderWriteConfigParamToLogFault";
        public static string BootloaderWriteConfigParamToFlashFault = "BootloaderWriteConfigParamToFlashFault";
        public static string Bootloader_UART3_Init_Fault = "Bootloader_UART3_Init_Fault";
        public static string BootloaderUSBDownloadInitializationFailed = "BootloaderUSBDownloadInitializationFailed";
        public static string BootloaderSimDownload_Success = "BootloaderSimDownload_Success";
        public static string BootloaderSimDownloadTimeFault = "BootloaderSimDownloadTimeFault";
        public static string DownloadStartsNowReadyToReceiveBinaryDataFromTheClient = "DownloadStartsNowReadyToReceiveBinaryDataFromTheClient";
        public static string ReadyToReceiveBinaryDataFromTheClient = "ReadyToReceiveBinaryDataFromTheClient";
        public static string BootloaderPing_SimFirmware_Responsive = "BootloaderPing_SimFirmware_Responsive";
        public static string BootloaderPing_SimFirmware_NotResponsive = "BootloaderPing_SimFirmware_NotResponsive";
        public static string BootloaderSimFirmwareDownloadSuccess = "BootloaderSimFirmwareDownloadSuccess";
        public static string PleaseTryAgain = "PleaseTryAgain";
        public static string FirmwareActivationFailed = "FirmwareActivationFailed";
        public static string ClickOnTheRebootLinkToResetTheDeviceToTheLatestVersion = "ClickOnTheRebootLinkToResetTheDeviceToTheLatestVersion";
        public static string DownGrading = "DownGrading";
        public static string SuccessfullyCommittedTheDelta = "SuccessfullyCommittedTheDelta";
        public static string PartitionRestoreFailed = "PartitionRestoreFailed";
        public static string UnknownFault = "UnknownFault";
        /// <summary>
        /// BootMode is also a prefix of longer names in this table, such as
        /// BootModeSwitchedToLatestBootBank, but C# equality does not match on prefixes. A check
        /// like value == BootMode is true only for the exact text BootMode.
        /// </summary>
        public static string BootMode = "BootMode";
        public static string FactoryDefaultReadError = "FactoryDefaultReadError";
        public static string ModelNameWriteError = "ModelNameWriteError";
        public static string FailedSetCellularRFBand = "FailedSetCellularRFBand";
        public static string FailedSetCellularFrequency = "FailedSetCellularFrequency";
        public static string FailedSetVerboseLogging = "FailedSetVerboseLogging";
        public static string FailedSetAutoConnect = "FailedSetAutoConnect";
        public static string MacAdressSizeMismatchError = "MacAdressSizeMismatchError";
        public static string InvalidNUllMacAddress = "InvalidNUllMacAddress";
        public static string MacAddressWriteError = "MacAddressWriteError";
        /// <summary>
        /// The write-error entries that follow pair up with checks made before a write. For
        /// instance, SerialNumberBanksEmptyError and ProductionDateEmptyError describe empty input,
        /// while SerialNumberWriteError describes a failed write. They remain separate strings, and
        /// choosing which one to report is up to the caller.
        /// </summary>
        public static string SerialNumberBanksEmptyError = "SerialNumberBanksEmptyError";
        public static string ProductionDateEmptyError = "ProductionDateEmptyError";
        public static string SerialNumberWithdateWriteError = "SerialNumberWithdateWriteError";
        public static string SerialNumberWriteError = "SerialNumberWriteError";
        public static string ModemFirmwareWriteError = "ModemFirmwareWriteError";
        public static string FailedVariantRead = "FailedVariantRead";
        public static string FailedSupportedMaskRead = "FailedSupportedMaskRead";
        public static string CurrentDataExhaustionMaskEmptyError = "CurrentDataExhaustionMaskEmptyError";
        public static string IncorrectVariant = "IncorrectVariant";
        public static string NotSupportedMaskRead = "NotSupportedMaskRead";
        public static string NotSupporteDataExhaustionMaskEmptyError = "NotSupporteDataExhaustionMaskEmptyError";
        public static string BandWriteError = "BandWriteError";
        public static string FrequencyWriteError = "FrequencyWriteError";
        public static string VerboseLoggingWriteError = "VerboseLoggingWriteError";
        public static string AutoConnectWriteError= "AutoConnectWriteError";
        public static string CurrentDataExhaustionMaskWriteError = "CurrentDataExhaustionMaskWriteError";
        public static string TimeZoneWriteError = "TimeZoneWriteError";
        public static string EdgeRestartMissing = "EdgeRestartMissing";
        public static string EdgeStopMissing = "EdgeStopMissing";
    }

    /// <summary>
    /// Contains a single field. The literal is interned by the runtime, so every read returns the
    /// same string object unless some code reassigns the field. After a reassignment, all later
    /// readers across the assembly get the new reference.
    /// </summary>
    internal class StringTable02
    {
        public static string CouldNotFindEnvValues="CouldNotFindEnvValues";
    }

    /// <summary>
    /// Collects texts about request parsing, JSON and serialization, reflection lookups,
    /// marshaling, process launch and kill, socket connects and pings. Field names are unique
    /// within this class but repeat across tables, for example Text001 and GwyTunnelTXThreadLoop
    /// elsewhere. Always qualify with StringTable03 rather than relying on a using static directive
    /// that imports several tables. Importing two tables that share a name makes an unqualified
    /// reference ambiguous, and the compiler rejects it.
    /// </summary>
    internal class StringTable03
    {
        public static string CouldNotFindContainerId = "CouldNotFindContainerId";
        /// <summary>
        /// DataEmpty and DataNull are two separate texts, which lets a caller report an empty input
        /// differently from a null one. The class itself makes no such check. It only supplies the
        /// two words.
        /// </summary>
        public static string DataEmpty = "DataEmpty";
        public static string DataNull = "DataNull";
        public static string CouldNotDeserializeObject = "CouldNotDeserializeObject";
        public static string ReceiveTimeout = "ReceiveTimeout";
        public static string InvalidJsonString = "InvalidJsonString";
        public static string IncorrectInOutMode = "IncorrectInOutMode";
        public static string IncorrectParameter = "IncorrectParameter";
        public static string NoDataFoundInJsonRequestString = "NoDataFoundInJsonRequestString";
        public static string InvalidHeaderFormat = "InvalidHeaderFormat";
        public static string CouldNotFindAttributeName = "CouldNotFindAttributeName";
        public static string IncorrectValueEnterd = "IncorrectValueEnterd";
        public static string CouldNotFindCurentModeSettings = "CouldNotFindCurentModeSettings";
        public static string RadiusShouldBeLessThan = "RadiusShouldBeLessThan";
        public static string CouldNotFindBinary = "CouldNotFindBinary";
        /// <summary>
        /// The number is part of the field name and of its text, so the literal contains the
        /// characters 10. Nothing here compares any value against ten, and changing the threshold
        /// elsewhere would leave this text and name as they are.
        /// </summary>
        public static string ValueShouldBeMoreThan10 = "ValueShouldBeMoreThan10";
        public static string IncorrectValue = "IncorrectValue";
        public static string TestFailed = "TestFailed";
        public static string CouldNotParseResult = "CouldNotParseResult";
        public static string CouldNotFindReference = "CouldNotFindReference";
        public static string CouldNotCreateInstance = "CouldNotCreateInstance";
        public static string CouldNotFindResultException = "CouldNotFindResultException";
        public static string CouldNotSerializeResult = "CouldNotSerializeResult";
        public static string CouldNotGetPropertyValue = "CouldNotGetPropertyValue";
        public static string CouldNotFindService = "CouldNotFindService";
        public static string CouldNotFindObject = "CouldNotFindObject";
        public static string CouldNotMarshalStringToIntPtr = "CouldNotMarshalStringToIntPtr";
        public static string CouldNotMarshalStringToIntPtr2 = "CouldNotMarshalStringToIntPtr";
        public static string CouldNotMarshalStringToIntPtr3 = "CouldNotMarshalStringToIntPtr";
        public static string CouldNotMarshalStringToIntPtr4 = "CouldNotMarshalStringToIntPtr";
        public static string CouldNotFindESMResult = "CouldNotFindESMResult";
        public static string CouldNotConvertToPIDResult = "CouldNotConvertToPIDResult";
        public static string UrlFormatIncorrect = "UrlFormatIncorrect";
        public static string InvalidAPI = "InvalidAPI";
        public static string Timeout = "Timeout";
        public static string NoMetroDataAvailable = "NoMetroDataAvailable";
        public static string InvalidInputValue = "InvalidInputValue";
        public static string InvalidYear = "InvalidYear";
        public static string InvalidMonth = "InvalidMonth";
        public static string ValidTimeFormat = "ValidTimeFormat";
        public static string CouldNotFindPLC4TRXServer = "CouldNotFindPLC4TRXServer";
        public static string CouldNotRegister = "CouldNotRegister";
        public static string SearchingForPLC4TRXServer = "SearchingForPLC4TRXServer";
        /// <summary>
        /// The entries from here through ReturningResult read as progress and trace texts for
        /// process control, pings and a socket exchange, rather than errors. They are still plain
        /// strings with no severity attached, so any level used when logging them comes from the
        /// caller.
        /// </summary>
        public static string EnteredLoop = "EnteredLoop";
        public static string ExceptionWhenKillingRemote = "ExceptionWhenKillingRemote";
        public static string CouldNotKillTimedOut = "CouldNotKillTimedOut";
        public static string CouldNotKillAccessDenied = "CouldNotKillAccessDenied";
        public static string CouldNotKillNotFound = "CouldNotKillNotFound";
        public static string CouldNotKill = "CouldNotKill";
        public static string KilledPLC4TRX = "KilledPLC4TRX";
        public static string LookingForExistingPLC4TRX = "LookingForExistingPLC4TRX";
        public static string CouldNotGetProcessesByName = "CouldNotGetProcessesByName";
        public static string CantConstructIntPtrOutOfArrayElements = "CantConstructIntPtrOutOfArrayElements";
        public static string ArrayEmpty = "ArrayEmpty";
        public static string CouldNotLaunchPLC4TRX = "CouldNotLaunchPLC4TRX";
        public static string PingTimeout = "PingTimeout";
        public static string PLC4TRXServerLaunched = "PLC4TRXServerLaunched";
        public static string ReceivedFromQmuxd = "ReceivedFromQmuxd";
        public static string CouldnotConnectToSocket = "CouldnotConnectToSocket";
        public static string PingSent = "PingSent";
        public static string PingReceived = "PingReceived";
        public static string ReceiveMismatch = "ReceiveMismatch";
        public static string QMUXDConnect = "QMUXDConnect";
        public static string QMUXDClose = "QMUXDClose";
        public static string SentForQmuxd = "SentForQmuxd";
        public static string QmuxdReceiveTimeout = "ReceiveTimeout";
        public static string Reply = "Reply";
        public static string UnknownReply = "UnknownReply";
        /// <summary>
        /// NumInst keeps its short spelling as text, so its output is the seven characters NumInst
        /// and nothing longer.
        /// </summary>
        public static string NumInst = "NumInst";
        public static string ReturningResult = "ReturningResult";
        public static string InvalidURL = "InvalidURL";
        public static string ResponseReceived = "ResponseReceived";
        /// <summary>
        /// Holds the five-letter word Empty, not an empty string. So string.IsNullOrEmpty(Empty)
        /// returns false, Empty.Length is 5, and the field is not interchangeable with string.Empty
        /// or "" in comparisons.
        /// </summary>
        public static string Empty="Empty";
    }
    /// <summary>
    /// Holds texts about message validity, environment saves, CRC and checksum failures, and
    /// factory and application partition set, get and erase steps. Many names come in runs that end
    /// in 0 through 4 and then Neg. Each member of a run is its own field with its own text, and
    /// the class offers no lookup by number. To report the variant for a given number, a caller
    /// must name the field directly or keep its own mapping.
    /// </summary>
    internal class StringTable04
    {
        public static string InvalidLen = "InvalidLen";
        public static string InvalidMsg = "InvalidMsg";
        public static string InvalidDDC = "InvalidDDC";
        public static string SaveEnvToSD = "SaveEnvToSD";
        public static string SaveCurrentEnv = "SaveCurrentEnv";
        /// <summary>
        /// InvalidCrc and ECheckSumError are separate texts. Because comparison is by full content,
        /// a handler that tests for one will not also catch the other.
        /// </summary>
        public static string InvalidCrc = "InvalidCrc";
        public static string ECheckSumError = "ECheckSumError";
        public static string EResumeFactorySet = "EResumeFactorySet";
        public static string EResumeFactoryErased = "EResumeFactoryErased";
        public static string ETFFactorySet = "ETFFactorySet";
        /// <summary>
        /// ETFFactorySetFail0 through ETFFactorySetFail4 plus ETFFactorySetFailNeg form one run of
        /// six fields. The numbers belong only to the names and texts, and nothing here computes or
        /// checks them.
        /// </summary>
        public static string ETFFactorySetFail0 = "ETFFactorySetFail0";
        public static string ETFFactorySetFail1 = "ETFFactorySetFail1";
        public static string ETFFactorySetFail2 = "ETFFactorySetFail2";
        public static string ETFFactorySetFail3 = "ETFFactorySetFail3";
        public static string ETFFactorySetFail4 = "ETFFactorySetFail4";
        public static string ETFFactorySetFailNeg = "ETFFactorySetFailNeg";
        public static string ETFFactoryErased = "ETFFactoryErased";
        public static string ETFFactoryEraseFail = "ETFFactoryEraseFail";
        public static string EResumeFactoryEraseFail = "EResumeFactoryEraseFail";
        public static string EResumeFactoryGetFail = "EResumeFactoryGetFail";
        public static string EResumeFactoryGetFail0 = "EResumeFactoryGetFail0";
        public static string EResumeFactoryGetFail1 = "EResumeFactoryGetFail1";
        public static string EResumeFactoryGetFail2 = "EResumeFactoryGetFail2";
        public static string EResumeFactoryGetFail3 = "EResumeFactoryGetFail3";
        public static string EResumeFactoryGetFail4 = "EResumeFactoryGetFail4";
        public static string EResumeFactorySetFail0 = "EResumeFactorySetFail0";
        public static string EResumeFactorySetFail1 = "EResumeFactorySetFail1";
        public static string EResumeFactorySetFail2 = "EResumeFactorySetFail2";
        public static string EResumeFactorySetFail3 = "EResumeFactorySetFail3";
        public static string EResumeFactorySetFail4 = "EResumeFactorySetFail4";
        /// <summary>
        /// This run ends in _Neg with an underscore, while sibling runs such as
        /// ETFFactorySetFailNeg above use Neg alone. The text copies this spelling, so a text
        /// search for one form will not find the other.
        /// </summary>
        public static string EResumeFactorySetFail_Neg = "EResumeFactorySetFail_Neg";
        public static string ETFApplicationPartitionNotSet = "ETFApplicationPartitionNotSet";
        public static string ETFFactoryLastPartitionNotSet = "ETFFactoryLastPartitionNotSet";
        public static string ETFApplicationCorruptPartition = "ETFApplicationCorruptPartition";
        public static string ETFApplicationOkPartition0 = "ETFApplicationOkPartition0";
        public static string ETFApplicationOkPartition1 = "ETFApplicationOkPartition1";
        public static string ETFApplicationOkPartition2 = "ETFApplicationOkPartition2";
        public static string ETFApplicationOkPartition3 = "ETFApplicationOkPartition3";
        public static string ETFApplicationOkPartition4 = "ETFApplicationOkPartition4";
        /// <summary>
        /// ETFTerminator stands alone. The numbered ETFSetFailTerminator fields below are a
        /// different run with different texts, so testing against this field does not match any of
        /// them.
        /// </summary>
        public static string ETFTerminator = "ETFTerminator";
        public static string ETFSetApplicationFail0 = "ETFSetApplicationFail0";
        public static string ETFSetApplicationFail1 = "ETFSetApplicationFail1";
        public static string ETFSetApplicationFail2 = "ETFSetApplicationFail2";
        public static string ETFSetApplicationFail3 = "ETFSetApplicationFail3";
        public static string ETFSetApplicationFail4 = "ETFSetApplicationFail4";
        public static string ETFSetApplicationFailNeg = "ETFSetApplicationFailNeg";
        public static string ETFSetFailTerminator0 = "ETFSetFailTerminator0";
        public static string ETFSetFailTerminator1 = "ETFSetFailTerminator1";
        public static string ETFSetFailTerminator2 = "ETFSetFailTerminator2";
        public static string ETFSetFailTerminator3 = "ETFSetFailTerminator3";
        public static string ETFSetFailTerminator4 = "ETFSetFailTerminator4";
        public static string ETFSetFailTerminatorNeg = "ETFSetFailTerminatorNeg";
        /// <summary>
        /// ETFApplicationEraseFail, with no digit, is a separate field from the numbered
        /// ETFApplicationEraseFail0 to ETFApplicationEraseFailNeg run a few lines below. Its text
        /// carries no digit either, so code choosing between the bare form and a numbered one must
        /// pick the field explicitly.
        /// </summary>
        public static string ETFApplicationEraseFail = "ETFApplicationEraseFail";
        public static string ETFApplicationGetFail0 = "ETFApplicationGetFail0";
        public static string ETFApplicationGetFail1 = "ETFApplicationGetFail1";
        public static string ETFApplicationGetFail2 = "ETFApplicationGetFail2";
        public static string ETFApplicationGetFail3 = "ETFApplicationGetFail3";
        public static string ETFApplicationGetFail4 = "ETFApplicationGetFail4";
        public static string ETFApplicationEraseFail0 = "ETFApplicationEraseFail0";
        public static string ETFApplicationEraseFail1 = "ETFApplicationEraseFail1";
        public static string ETFApplicationEraseFail2 = "ETFApplicationEraseFail2";
        public static string ETFApplicationEraseFail3 = "ETFApplicationEraseFail3";
        public static string ETFApplicationEraseFail4 = "ETFApplicationEraseFail4";
        public static string ETFApplicationEraseFailNeg = "ETFApplicationEraseFailNeg";
    }

    /// <summary>
    /// Holds texts about setting and getting a misc block, running tests, connection changes that
    /// switch or add and remove boot banks, and single-thread test steps. Like the other tables, it
    /// is initialized independently on first use of any of its fields.
    /// </summary>
    internal class StringTable05
    {
        public static string ETFSetMISC_FailLen0 = "ETFSetMISC_FailLen0";
        public static string ETFSetMISC_FailLen1 = "ETFSetMISC_FailLen1";
        public static string ETFSetMISC_FailLen2 = "ETFSetMISC_FailLen2";
        public static string ETFSetMISC_FailLen3 = "ETFSetMISC_FailLen3";
        public static string ETFSetMISC_FailLen4 = "ETFSetMISC_FailLen4";
        public static string ETFSetMISC_FailLenNeg = "ETFSetMISC_FailLenNeg";
        public static string ETFGetMISC_FailLen0 = "ETFGetMISC_FailLen0";
        public static string ETFGetMISC_FailLen1 = "ETFGetMISC_FailLen1";
        public static string ETFGetMISC_FailLen2 = "ETFGetMISC_FailLen2";
        public static string ETFGetMISC_FailLen3 = "ETFGetMISC_FailLen3";
        public static string ETFGetMISC_FailLen4 = "ETFGetMISC_FailLen4";
        public static string ETFGetMISC_FailLenNeg = "ETFGetMISC_FailLenNeg";
        /// <summary>
        /// ETFRunTest_FailNoConn sits apart from the ETFRunTest_FailLen run that follows. It has no
        /// number and is a separate text, so it cannot be reached by choosing a member of that run.
        /// </summary>
        public static string ETFRunTest_FailNoConn = "ETFRunTest_FailNoConn";
        public static string ETFRunTest_FailLen0 = "ETFRunTest_FailLen0";
        public static string ETFRunTest_FailLen1 = "ETFRunTest_FailLen1";
        public static string ETFRunTest_FailLen2 = "ETFRunTest_FailLen2";
        public static string ETFRunTest_FailLen3 = "ETFRunTest_FailLen3";
        public static string ETFRunTest_FailLen4 = "ETFRunTest_FailLen4";
        public static string ETFRunTest_FailLenNeg = "ETFRunTest_FailLenNeg";
        public static string ETFConnChangedSwitchBootBank = "ETFConnChangedSwitchBootBank";
        /// <summary>
        /// The ETFConnChangedRemove and ETFConnChangedAdd runs each stop at 4 and have no Neg
        /// member, unlike most runs in these tables. Code that expects a Neg variant for every run
        /// will not find one here.
        /// </summary>
        public static string ETFConnChangedRemove0 = "ETFConnChangedRemove0";
        public static string ETFConnChangedRemove1 = "ETFConnChangedRemove1";
        public static string ETFConnChangedRemove2 = "ETFConnChangedRemove2";
        public static string ETFConnChangedRemove3 = "ETFConnChangedRemove3";
        public static string ETFConnChangedRemove4 = "ETFConnChangedRemove4";
        public static string ETFConnChangedAdd0 = "ETFConnChangedAdd0";
        public static string ETFConnChangedAdd1 = "ETFConnChangedAdd1";
        public static string ETFConnChangedAdd2 = "ETFConnChangedAdd2";
        public static string ETFConnChangedAdd3 = "ETFConnChangedAdd3";
        public static string ETFConnChangedAdd4 = "ETFConnChangedAdd4";
        public static string ETFConnChangedTestFailedAtMidBootBank = "ETFConnChangedTestFailedAtMidBootBank";
        /// <summary>
        /// ETFGetMISCFailed and ETFGetMISCFailedChkSum differ only by a suffix, and equality
        /// compares whole strings. A comparison against the first returns false for the second
        /// value.
        /// </summary>
        public static string ETFGetMISCFailed = "ETFGetMISCFailed";
        public static string ETFGetMISCFailedChkSum = "ETFGetMISCFailedChkSum";
        public static string ETFSetMISCFailed = "ETFSetMISCFailed";
        /// <summary>
        /// ETFSetMISCFailed is followed by numbered ETFSetMISCFailed0 to 4 with no Neg member. The
        /// bare name and each numbered one are six distinct texts.
        /// </summary>
        public static string ETFSetMISCFailed0 = "ETFSetMISCFailed0";
        public static string ETFSetMISCFailed1 = "ETFSetMISCFailed1";
        public static string ETFSetMISCFailed2 = "ETFSetMISCFailed2";
        public static string ETFSetMISCFailed3 = "ETFSetMISCFailed3";
        public static string ETFSetMISCFailed4 = "ETFSetMISCFailed4";
        public static string ETFRunTestFailedMidBootBank = "ETFRunTestFailedMidBootBank";
        public static string ETFRunTestFailed = "ETFRunTestFailed";
        public static string ETFRunTestPassed = "ETFRunTestPassed";
        public static string ETFRunTestPwrMode = "ETFRunTestPwrMode";
        /// <summary>
        /// The PerformTestSingleThread run has members 0 to 4 plus Neg, six fields in all, each
        /// holding its own name as text.
        /// </summary>
        public static string PerformTestSingleThread0 = "PerformTestSingleThread0";
        public static string PerformTestSingleThread1 = "PerformTestSingleThread1";
        public static string PerformTestSingleThread2 = "PerformTestSingleThread2";
        public static string PerformTestSingleThread3 = "PerformTestSingleThread3";
        public static string PerformTestSingleThread4 = "PerformTestSingleThread4";
        public static string PerformTestSingleThreadNeg = "PerformTestSingleThreadNeg";
    }

    /// <summary>
    /// Holds texts for getting and setting configuration bank arrays and several numbered bib
    /// entries, each grouped into runs of FailLen0 to FailLen4 plus FailLenNeg. The digits inside
    /// names such as ETFGet68BibEntry and ETFGet60BibEntry are part of the identifiers and texts.
    /// Nothing here interprets them, and they do not select anything at run time.
    /// </summary>
    internal class StringTable06
    {
        public static string ETFGetCfgBankAry_FailLen0 = "ETFGetCfgBankAry_FailLen0";
        public static string ETFGetCfgBankAry_FailLen1 = "ETFGetCfgBankAry_FailLen1";
        public static string ETFGetCfgBankAry_FailLen2 = "ETFGetCfgBankAry_FailLen2";
        public static string ETFGetCfgBankAry_FailLen3 = "ETFGetCfgBankAry_FailLen3";
        public static string ETFGetCfgBankAry_FailLen4 = "ETFGetCfgBankAry_FailLen4";
        public static string ETFGetCfgBankAry_FailLenNeg = "ETFGetCfgBankAry_FailLenNeg";
        public static string ETFGet68BibEntry_FailLen0 = "ETFGet68BibEntry_FailLen0";
        public static string ETFGet68BibEntry_FailLen1 = "ETFGet68BibEntry_FailLen1";
        public static string ETFGet68BibEntry_FailLen2 = "ETFGet68BibEntry_FailLen2";
        public static string ETFGet68BibEntry_FailLen3 = "ETFGet68BibEntry_FailLen3";
        public static string ETFGet68BibEntry_FailLen4 = "ETFGet68BibEntry_FailLen4";
        public static string ETFGet68BibEntry_FailLenNeg = "ETFGet68BibEntry_FailLenNeg";
        public static string ETFGet60BibEntry_FailLen0 = "ETFGet60BibEntry_FailLen0";
        public static string ETFGet60BibEntry_FailLen1 = "ETFGet60BibEntry_FailLen1";
        public static string ETFGet60BibEntry_FailLen2 = "ETFGet60BibEntry_FailLen2";
        public static string ETFGet60BibEntry_FailLen3 = "ETFGet60BibEntry_FailLen3";
        public static string ETFGet60BibEntry_FailLen4 = "ETFGet60BibEntry_FailLen4";
        public static string ETFGet60BibEntry_FailLenNeg = "ETFGet60BibEntry_FailLenNeg";
        public static string ETFSet60ConfigBibEntry_FailLen0 = "ETFSet60ConfigBibEntry_FailLen0";
        public static string ETFSet60ConfigBibEntry_FailLen1 = "ETFSet60ConfigBibEntry_FailLen1";
        public static string ETFSet60ConfigBibEntry_FailLen2 = "ETFSet60ConfigBibEntry_FailLen2";
        public static string ETFSet60ConfigBibEntry_FailLen3 = "ETFSet60ConfigBibEntry_FailLen3";
        public static string ETFSet60ConfigBibEntry_FailLen4 = "ETFSet60ConfigBibEntry_FailLen4";
        public static string ETFSet60ConfigBibEntry_FailLenNeg = "ETFSet60ConfigBibEntry_FailLenNeg";
        public static string ETFSetBankAryData_FailLen0 = "ETFSetBankAryData_FailLen0";
        public static string ETFSetBankAryData_FailLen1 = "ETFSetBankAryData_FailLen1";
        public static string ETFSetBankAryData_FailLen2 = "ETFSetBankAryData_FailLen2";
        public static string ETFSetBankAryData_FailLen3 = "ETFSetBankAryData_FailLen3";
        public static string ETFSetBankAryData_FailLen4 = "ETFSetBankAryData_FailLen4";
        public static string ETFSetBankAryData_FailLenNeg = "ETFSetBankAryData_FailLenNeg";
        /// <summary>
        /// ETFGetCfgBankArray and ETFSetBankArrayData are single entries without numbers, placed
        /// between the numbered runs. They are independent texts and do not stand for their runs as
        /// a group.
        /// </summary>
        public static string ETFGetCfgBankArray = "ETFGetCfgBankArray";
        public static string ETFSetBankArrayData = "ETFSetBankArrayData";
        public static string GetBibDataFromBibDataObj = "GetBibDataFromBibDataObj";
        public static string ETFSetBibData_FailLen0 = "ETFSetBibData_FailLen0";
        public static string ETFSetBibData_FailLen1 = "ETFSetBibData_FailLen1";
        public static string ETFSetBibData_FailLen2 = "ETFSetBibData_FailLen2";
        public static string ETFSetBibData_FailLen3 = "ETFSetBibData_FailLen3";
        public static string ETFSetBibData_FailLen4 = "ETFSetBibData_FailLen4";
        public static string ETFSetBibData_FailLenNeg = "ETFSetBibData_FailLenNeg";
        public static string ETFSetFactory4BibEntry_FailLen0 = "ETFSetFactory4BibEntry_FailLen0";
        public static string ETFSetFactory4BibEntry_FailLen1 = "ETFSetFactory4BibEntry_FailLen1";
        public static string ETFSetFactory4BibEntry_FailLen2 = "ETFSetFactory4BibEntry_FailLen2";
        public static string ETFSetFactory4BibEntry_FailLen3 = "ETFSetFactory4BibEntry_FailLen3";
        public static string ETFSetFactory4BibEntry_FailLen4 = "ETFSetFactory4BibEntry_FailLen4";
        public static string ETFSetFactory4BibEntry_FailLenNeg = "ETFSetFactory4BibEntry_FailLenNeg";
        public static string ETFGetFactory4BibEntry_FailLen0 = "ETFGetFactory4BibEntry_FailLen0";
        public static string ETFGetFactory4BibEntry_FailLen1 = "ETFGetFactory4BibEntry_FailLen1";
        public static string ETFGetFactory4BibEntry_FailLen2 = "ETFGetFactory4BibEntry_FailLen2";
        public static string ETFGetFactory4BibEntry_FailLen3 = "ETFGetFactory4BibEntry_FailLen3";
        public static string ETFGetFactory4BibEntry_FailLen4 = "ETFGetFactory4BibEntry_FailLen4";
        public static string ETFGetFactory4BibEntry_FailLenNeg = "ETFGetFactory4BibEntry_FailLenNeg";
        public static string ETFGetFactoryBibEntry_FailLen0 = "ETFGetFactoryBibEntry_FailLen0";
        public static string ETFGetFactoryBibEntry_FailLen1 = "ETFGetFactoryBibEntry_FailLen1";
        public static string ETFGetFactoryBibEntry_FailLen2 = "ETFGetFactoryBibEntry_FailLen2";
        public static string ETFGetFactoryBibEntry_FailLen3 = "ETFGetFactoryBibEntry_FailLen3";
        public static string ETFGetFactoryBibEntry_FailLen4 = "ETFGetFactoryBibEntry_FailLen4";
        public static string ETFGetFactoryBibEntry_FailLenNeg = "ETFGetFactoryBibEntry_FailLenNeg";
        public static string ETFGetFactoryStr1BibEntry_FailLen0 = "ETFGetFactoryStr1BibEntry_FailLen0";
        public static string ETFGetFactoryStr1BibEntry_FailLen1 = "ETFGetFactoryStr1BibEntry_FailLen1";
        public static string ETFGetFactoryStr1BibEntry_FailLen2 = "ETFGetFactoryStr1BibEntry_FailLen2";
        public static string ETFGetFactoryStr1BibEntry_FailLen3 = "ETFGetFactoryStr1BibEntry_FailLen3";
        public static string ETFGetFactoryStr1BibEntry_FailLen4 = "ETFGetFactoryStr1BibEntry_FailLen4";
        public static string ETFGetFactoryStr1BibEntry_FailLenNeg = "ETFGetFactoryStr1BibEntry_FailLenNeg";
        public static string ETFGetFactoryStr2BibEntry_FailLen0 = "ETFGetFactoryStr2BibEntry_FailLen0";
        public static string ETFGetFactoryStr2BibEntry_FailLen1 = "ETFGetFactoryStr2BibEntry_FailLen1";
        public static string ETFGetFactoryStr2BibEntry_FailLen2 = "ETFGetFactoryStr2BibEntry_FailLen2";
        public static string ETFGetFactoryStr2BibEntry_FailLen3 = "ETFGetFactoryStr2BibEntry_FailLen3";
        public static string ETFGetFactoryStr2BibEntry_FailLen4 = "ETFGetFactoryStr2BibEntry_FailLen4";
        public static string ETFGetFactoryStr2BibEntry_FailLenNeg = "ETFGetFactoryStr2BibEntry_FailLenNeg";
        /// <summary>
        /// Unlike its neighbours, this entry names a success rather than a failure. Code that
        /// treats every member of this table as an error text would misreport it.
        /// </summary>
        public static string ETFGet_60_ConfigBibEntry_Success = "ETFGet_60_ConfigBibEntry_Success";
        /// <summary>
        /// The ETFGetCfgBankAryData_FailOBJ run stops at 4 and has no Neg member, so it has five
        /// fields.
        /// </summary>
        public static string ETFGetCfgBankAryData_FailOBJ0 = "ETFGetCfgBankAryData_FailOBJ0";
        public static string ETFGetCfgBankAryData_FailOBJ1 = "ETFGetCfgBankAryData_FailOBJ1";
        public static string ETFGetCfgBankAryData_FailOBJ2 = "ETFGetCfgBankAryData_FailOBJ2";
        public static string ETFGetCfgBankAryData_FailOBJ3 = "ETFGetCfgBankAryData_FailOBJ3";
        public static string ETFGetCfgBankAryData_FailOBJ4 = "ETFGetCfgBankAryData_FailOBJ4";
    }

    /// <summary>
    /// Holds texts for packing types, strings, misc data, structs and a factory bib, and for
    /// converting entry 60 into a configuration object. All of them are failure variants in
    /// numbered runs, and the class keeps them only as text. Reading any one of them initializes
    /// this class alone.
    /// </summary>
    internal class StringTable07
    {
        public static string ETFPackType_Fail0 = "ETFPackType_Fail0";
        public static string ETFPackType_Fail1 = "ETFPackType_Fail1";
        public static string ETFPackType_Fail2 = "ETFPackType_Fail2";
        public static string ETFPackType_Fail3 = "ETFPackType_Fail3";
        public static string ETFPackType_Fail4 = "ETFPackType_Fail4";
        public static string ETFPackType_FailNeg = "ETFPackType_FailNeg";
        public static string ETFPackString_Fail0 = "ETFPackString_Fail0";
        public static string ETFPackString_Fail1 = "ETFPackString_Fail1";
        public static string ETFPackString_Fail2 = "ETFPackString_Fail2";
        public static string ETFPackString_Fail3 = "ETFPackString_Fail3";
        public static string ETFPackString_Fail4 = "ETFPackString_Fail4";
        public static string ETFPackString_FailNeg = "ETFPackString_FailNeg";
        public static string ETFPackMisc_Fail0 = "ETFPackMisc_Fail0";
        public static string ETFPackMisc_Fail1 = "ETFPackMisc_Fail1";
        public static string ETFPackMisc_Fail2 = "ETFPackMisc_Fail2";
        public static string ETFPackMisc_Fail3 = "ETFPackMisc_Fail3";
        public static string ETFPackMisc_Fail4 = "ETFPackMisc_Fail4";
        public static string ETFPackMisc_FailNeg = "ETFPackMisc_FailNeg";
        public static string ETFPackStruct_Fail0 = "ETFPackStruct_Fail0";
        public static string ETFPackStruct_Fail1 = "ETFPackStruct_Fail1";
        public static string ETFPackStruct_Fail2 = "ETFPackStruct_Fail2";
        public static string ETFPackStruct_Fail3 = "ETFPackStruct_Fail3";
        public static string ETFPackStruct_Fail4 = "ETFPackStruct_Fail4";
        public static string ETFPackStruct_FailNeg = "ETFPackStruct_FailNeg";
        public static string ETFPackFactory4Bib_Fail0 = "ETFPackFactory4Bib_Fail0";
        public static string ETFPackFactory4Bib_Fail1 = "ETFPackFactory4Bib_Fail1";
        public static string ETFPackFactory4Bib_Fail2 = "ETFPackFactory4Bib_Fail2";
        public static string ETFPackFactory4Bib_Fail3 = "ETFPackFactory4Bib_Fail3";
        public static string ETFPackFactory4Bib_Fail4 = "ETFPackFactory4Bib_Fail4";
        public static string ETFPackFactory4Bib_FailNeg = "ETFPackFactory4Bib_FailNeg";
        public static string ETFConvert60ToConfigObj_Fail0 = "ETFConvert60ToConfigObj_Fail0";
        public static string ETFConvert60ToConfigObj_Fail1 = "ETFConvert60ToConfigObj_Fail1";
        public static string ETFConvert60ToConfigObj_Fail2 = "ETFConvert60ToConfigObj_Fail2";
        public static string ETFConvert60ToConfigObj_Fail3 = "ETFConvert60ToConfigObj_Fail3";
        public static string ETFConvert60ToConfigObj_Fail4 = "ETFConvert60ToConfigObj_Fail4";
        public static string ETFConvert60ToConfigObj_FailNeg = "ETFConvert60ToConfigObj_FailNeg";
        public static string ETFGetBankArray_Fail0 = "ETFGetBankArray_Fail0";
        public static string ETFGetBankArray_Fail1 = "ETFGetBankArray_Fail1";
        public static string ETFGetBankArray_Fail2 = "ETFGetBankArray_Fail2";
    }

    /// <summary>
    /// Holds texts for reading hardware version and MAC address, saving the environment to SD,
    /// saving the current environment, setting configuration bank arrays, getting and setting OS
    /// time, and setting factory strings. Most entries are numbered failure runs of six members
    /// each.
    /// </summary>
    internal class StringTable08
    {
        public static string ETFGetHWVersion_FailLen0 = "ETFGetHWVersion_FailLen0";
        public static string ETFGetHWVersion_FailLen1 = "ETFGetHWVersion_FailLen1";
        public static string ETFGetHWVersion_FailLen2 = "ETFGetHWVersion_FailLen2";
        public static string ETFGetHWVersion_FailLen3 = "ETFGetHWVersion_FailLen3";
        public static string ETFGetHWVersion_FailLen4 = "ETFGetHWVersion_FailLen4";
        public static string ETFGetHWVersion_FailLenNeg = "ETFGetHWVersion_FailLenNeg";
        public static string ETFGetMacAddress_FailLen0 = "ETFGetMacAddress_FailLen0";
        public static string ETFGetMacAddress_FailLen1 = "ETFGetMacAddress_FailLen1";
        public static string ETFGetMacAddress_FailLen2 = "ETFGetMacAddress_FailLen2";
        public static string ETFGetMacAddress_FailLen3 = "ETFGetMacAddress_FailLen3";
        public static string ETFGetMacAddress_FailLen4 = "ETFGetMacAddress_FailLen4";
        public static string ETFGetMacAddress_FailLenNeg = "ETFGetMacAddress_FailLenNeg";
        public static string ETFSaveEnvToSD_FailLen0 = "ETFSaveEnvToSD_FailLen0";
        public static string ETFSaveEnvToSD_FailLen1 = "ETFSaveEnvToSD_FailLen1";
        public static string ETFSaveEnvToSD_FailLen2 = "ETFSaveEnvToSD_FailLen2";
        public static string ETFSaveEnvToSD_FailLen3 = "ETFSaveEnvToSD_FailLen3";
        public static string ETFSaveEnvToSD_FailLen4 = "ETFSaveEnvToSD_FailLen4";
        public static string ETFSaveEnvToSD_FailLenNeg = "ETFSaveEnvToSD_FailLenNeg";
        /// <summary>
        /// ETFSaveEnvToSD_ChecksumTimeoutError and ETFSaveEnvToSD_ChecksumError are separate texts,
        /// which lets a caller report a timeout differently from a mismatch. Equality does not
        /// treat one as a prefix of the other.
        /// </summary>
        public static string ETFSaveEnvToSD_ChecksumTimeoutError = "ETFSaveEnvToSD_ChecksumTimeoutError";
        public static string ETFSaveEnvToSD_ChecksumError = "ETFSaveEnvToSD_ChecksumError";
        public static string ETFSaveCurrentEnv_FailOBJ0 = "ETFSaveCurrentEnv_FailOBJ0";
        public static string ETFSaveCurrentEnv_FailOBJ1 = "ETFSaveCurrentEnv_FailOBJ1";
        public static string ETFSaveCurrentEnv_FailOBJ2 = "ETFSaveCurrentEnv_FailOBJ2";
        public static string ETFSaveCurrentEnv_FailOBJ3 = "ETFSaveCurrentEnv_FailOBJ3";
        public static string ETFSaveCurrentEnv_FailOBJ4 = "ETFSaveCurrentEnv_FailOBJ4";
        /// <summary>
        /// ETFSaveCurrentEnv_Chck2LenError keeps its abbreviated spelling in the text. A search for
        /// a fuller spelling will not find it.
        /// </summary>
        public static string ETFSaveCurrentEnv_Chck2LenError = "ETFSaveCurrentEnv_Chck2LenError";
        public static string ETFEResumeFactorySettings_FailInvld = "ETFEResumeFactorySettings_FailInvld";
        /// <summary>
        /// CheckETFLen and ETFIntegrity have no Fail or number suffix, so they read as step names
        /// rather than run members. Any such reading is left to whoever uses them.
        /// </summary>
        public static string CheckETFLen = "CheckETFLen";
        public static string ETFIntegrity = "ETFIntegrity";
        public static string ETFSetCfgBankAry_Fail0 = "ETFSetCfgBankAry_Fail0";
        public static string ETFSetCfgBankAry_Fail1 = "ETFSetCfgBankAry_Fail1";
        public static string ETFSetCfgBankAry_Fail2 = "ETFSetCfgBankAry_Fail2";
        public static string ETFSetCfgBankAry_Fail3 = "ETFSetCfgBankAry_Fail3";
        public static string ETFSetCfgBankAry_Fail4 = "ETFSetCfgBankAry_Fail4";
        public static string ETFSetCfgBankAry_FailNeg = "ETFSetCfgBankAry_FailNeg";
        /// <summary>
        /// This run shares its stem with ETFSet60ConfigBibEntry_FailLen0 to FailLenNeg in
        /// StringTable06. The members here end in Fail0 and not FailLen0, so the two runs are
        /// different fields with different texts in different tables.
        /// </summary>
        public static string ETFSet60ConfigBibEntry_Fail0 = "ETFSet60ConfigBibEntry_Fail0";
        public static string ETFSet60ConfigBibEntry_Fail1 = "ETFSet60ConfigBibEntry_Fail1";
        public static string ETFSet60ConfigBibEntry_Fail2 = "ETFSet60ConfigBibEntry_Fail2";
        public static string ETFSet60ConfigBibEntry_Fail3 = "ETFSet60ConfigBibEntry_Fail3";
        public static string ETFSet60ConfigBibEntry_Fail4 = "ETFSet60ConfigBibEntry_Fail4";
        public static string ETFSet60ConfigBibEntry_FailNeg = "ETFSet60ConfigBibEntry_FailNeg";
        public static string ETFGetOSTime_Fail0 = "ETFGetOSTime_Fail0";
        public static string ETFGetOSTime_Fail1 = "ETFGetOSTime_Fail1";
        public static string ETFGetOSTime_Fail2 = "ETFGetOSTime_Fail2";
        public static string ETFGetOSTime_Fail3 = "ETFGetOSTime_Fail3";
        public static string ETFGetOSTime_Fail4 = "ETFGetOSTime_Fail4";
        public static string ETFGetOSTime_FailNeg = "ETFGetOSTime_FailNeg";
        public static string ETFSetOSTime_Fail0 = "ETFSetOSTime_Fail0";
        public static string ETFSetOSTime_Fail1 = "ETFSetOSTime_Fail1";
        public static string ETFSetOSTime_Fail2 = "ETFSetOSTime_Fail2";
        public static string ETFSetOSTime_Fail3 = "ETFSetOSTime_Fail3";
        public static string ETFSetOSTime_Fail4 = "ETFSetOSTime_Fail4";
        public static string ETFSetOSTime_FailNeg = "ETFSetOSTime_FailNeg";
        public static string ETFSetFactoryStr1_Fail0 = "ETFSetFactoryStr1_Fail0";
        public static string ETFSetFactoryStr1_Fail1 = "ETFSetFactoryStr1_Fail1";
        public static string ETFSetFactoryStr1_Fail2 = "ETFSetFactoryStr1_Fail2";
        public static string ETFSetFactoryStr1_Fail3 = "ETFSetFactoryStr1_Fail3";
        public static string ETFSetFactoryStr1_Fail4 = "ETFSetFactoryStr1_Fail4";
        public static string ETFSetFactoryStr1_FailNeg = "ETFSetFactoryStr1_FailNeg";
        public static string ETFSetFactoryStr2_Fail0 = "ETFSetFactoryStr2_Fail0";
        public static string ETFSetFactoryStr2_Fail1 = "ETFSetFactoryStr2_Fail1";
        public static string ETFSetFactoryStr2_Fail2 = "ETFSetFactoryStr2_Fail2";
        public static string ETFSetFactoryStr2_Fail3 = "ETFSetFactoryStr2_Fail3";
        public static string ETFSetFactoryStr2_Fail4 = "ETFSetFactoryStr2_Fail4";
        public static string ETFSetFactoryStr2_FailNeg = "ETFSetFactoryStr2_FailNeg";
        /// <summary>
        /// The ETFGetFactoryStrX_FailLen run starts here with 0 and 1 and continues in
        /// StringTable09 with 2, 3, 4 and Neg. Code that uses the whole run must qualify each
        /// member with the table that holds it. For example,
        /// StringTable08.ETFGetFactoryStrX_FailLen1 and StringTable09.ETFGetFactoryStrX_FailLen2.
        /// </summary>
        public static string ETFGetFactoryStrX_FailLen0 = "ETFGetFactoryStrX_FailLen0";
        public static string ETFGetFactoryStrX_FailLen1 = "ETFGetFactoryStrX_FailLen1";
    }

    /// <summary>
    /// Holds the rest of the factory string get and set runs, the erase and set runs for the
    /// factory config, and a checksum retry timeout text. It also nests StringTable09Subset. Its
    /// own fields are all initialized here, while the nested class's fields are not.
    /// </summary>
    internal class StringTable09
    {
        public static string ETFGetFactoryStrX_FailLen2 = "ETFGetFactoryStrX_FailLen2";
        public static string ETFGetFactoryStrX_FailLen3 = "ETFGetFactoryStrX_FailLen3";
        public static string ETFGetFactoryStrX_FailLen4 = "ETFGetFactoryStrX_FailLen4";
        public static string ETFGetFactoryStrX_FailLenNeg = "ETFGetFactoryStrX_FailLenNeg";
        public static string ETFGetFactoryStr1_FailLen0 = "ETFGetFactoryStr1_FailLen0";
        public static string ETFGetFactoryStr1_FailLen1 = "ETFGetFactoryStr1_FailLen1";
        public static string ETFGetFactoryStr1_FailLen2 = "ETFGetFactoryStr1_FailLen2";
        public static string ETFGetFactoryStr1_FailLen3 = "ETFGetFactoryStr1_FailLen3";
        public static string ETFGetFactoryStr1_FailLen4 = "ETFGetFactoryStr1_FailLen4";
        public static string ETFGetFactoryStr1_FailLenNeg = "ETFGetFactoryStr1_FailLenNeg";
        public static string ETFSetFactoryStrX_FailLen0 = "ETFSetFactoryStrX_FailLen0";
        public static string ETFSetFactoryStrX_FailLen1 = "ETFSetFactoryStrX_FailLen1";
        public static string ETFSetFactoryStrX_FailLen2 = "ETFSetFactoryStrX_FailLen2";
        public static string ETFSetFactoryStrX_FailLen3 = "ETFSetFactoryStrX_FailLen3";
        public static string ETFSetFactoryStrX_FailLen4 = "ETFSetFactoryStrX_FailLen4";
        public static string ETFSetFactoryStrX_FailLenNeg = "ETFSetFactoryStrX_FailLenNeg";
        public static string ETFSetFactoryStr2_FailLen0 = "ETFSetFactoryStr2_FailLen0";
        public static string ETFSetFactoryStr2_FailLen1 = "ETFSetFactoryStr2_FailLen1";
        public static string ETFSetFactoryStr2_FailLen2 = "ETFSetFactoryStr2_FailLen2";
        public static string ETFSetFactoryStr2_FailLen3 = "ETFSetFactoryStr2_FailLen3";
        public static string ETFSetFactoryStr2_FailLen4 = "ETFSetFactoryStr2_FailLen4";
        public static string ETFSetFactoryStr2_FailLenNeg = "ETFSetFactoryStr2_FailLenNeg";
        /// <summary>
        /// ETFSetFactoryStr2_EraseFail names an erase step inside the StringTable09 group for
        /// setting factory string 2. It is a single entry and does not belong to the numbered
        /// ETFSetFactoryStr2_FailLen run above it.
        /// </summary>
        public static string ETFSetFactoryStr2_EraseFail = "ETFSetFactoryStr2_EraseFail";
        public static string ETFEraseEResumeFactoryConfig_FailLen0 = "ETFEraseEResumeFactoryConfig_FailLen0";
        public static string ETFEraseEResumeFactoryConfig_FailLen1 = "ETFEraseEResumeFactoryConfig_FailLen1";
        public static string ETFEraseEResumeFactoryConfig_FailLen2 = "ETFEraseEResumeFactoryConfig_FailLen2";
        public static string ETFEraseEResumeFactoryConfig_FailLen3 = "ETFEraseEResumeFactoryConfig_FailLen3";
        public static string ETFEraseEResumeFactoryConfig_FailLen4 = "ETFEraseEResumeFactoryConfig_FailLen4";
        public static string ETFEraseEResumeFactoryConfig_FailLenNeg = "ETFEraseEResumeFactoryConfig_FailLenNeg";
        public static string ETFSetEResumeFactoryConfig_FailLen0 = "ETFSetEResumeFactoryConfig_FailLen0";
        public static string ETFSetEResumeFactoryConfig_FailLen1 = "ETFSetEResumeFactoryConfig_FailLen1";
        public static string ETFSetEResumeFactoryConfig_FailLen2 = "ETFSetEResumeFactoryConfig_FailLen2";
        public static string ETFSetEResumeFactoryConfig_FailLen3 = "ETFSetEResumeFactoryConfig_FailLen3";
        public static string ETFSetEResumeFactoryConfig_FailLen4 = "ETFSetEResumeFactoryConfig_FailLen4";
        public static string ETFSetEResumeFactoryConfig_FailLenNeg = "ETFSetEResumeFactoryConfig_FailLenNeg";
        /// <summary>
        /// The DDC suffix is kept as written. StringTable11 holds ETFEResume_ChckSmRtryTmeOut
        /// without the suffix, and because string equality compares whole contents, the two never
        /// compare equal.
        /// </summary>
        public static string ETFEResume_ChckSmRtryTmeOutDDC = "ETFEResume_ChckSmRtryTmeOutDDC";

        /// <summary>
        /// Reached as StringResources.StringTable09.StringTable09Subset.Text001. Nesting gives no
        /// inheritance, so these members cannot be read through StringTable09 itself. None of its
        /// five fields has an initializer, so each reads as null until some code assigns it. A
        /// reader that calls a method on an unassigned value throws NullReferenceException, while
        /// string concatenation treats it as empty.
        /// </summary>
        internal class StringTable09Subset
        {
            public static string Text001;
            public static string Text002;
            public static string Text003;
            public static string Text004;
            public static string Text005;
        }
    }

    /// <summary>
    /// All 23 fields, Text001 to Text023, are declared without initializers and start as null. They
    /// share names with Text001 and the following fields of StringTable01, which hold real text, so
    /// the table named in the access decides whether the caller gets a word or null. Assigning them
    /// at run time changes the value for every reader in the assembly, and nothing here
    /// synchronizes such writes with other threads.
    /// </summary>
    internal class StringTable10
    {
        public static string Text001;
        public static string Text002;
        public static string Text003;
        public static string Text004;
        public static string Text005;
        public static string Text006;
        public static string Text007;
        public static string Text008;
        public static string Text009;
        public static string Text010;
        public static string Text011;
        public static string Text012;
        public static string Text013;
        public static string Text014;
        public static string Text015;
        public static string Text016;
        public static string Text017;
        public static string Text018;
        public static string Text019;
        public static string Text020;
        public static string Text021;
        public static string Text022;
        public static string Text023;
    }

    /// <summary>
    /// Holds checksum retry texts, gateway tunnel thread and debug texts, XML factory and config
    /// parse failures, and a few loop and test labels. The XmlConfig and XmlConfig60 runs each run
    /// from FailLen0 to FailLenNeg, and the two are distinct because of the 60 inside the second
    /// name.
    /// </summary>
    internal class StringTable11
    {
        public static string ETFEResume_ChckSmRtryTmeOut = "ETFEResume_ChckSmRtryTmeOut";
        public static string ETFEResume_ChckSmRtryErr = "ETFEResume_ChckSmRtryErr";
        public static string ETFEResumeXrtyTmeOutDDC = "ETFEResumeXrtyTmeOutDDC";
        /// <summary>
        /// This identifier begins with a lowercase b, unlike its neighbours, and the text copies it
        /// exactly. Comparisons are case-sensitive, so a value starting with an uppercase B would
        /// not match.
        /// </summary>
        public static string bIsSimData_DIAG_MODE_Success = "bIsSimData_DIAG_MODE_Success";
        public static string GwyTunnelSubThreadStart = "GwyTunnelSubThreadStart";
        public static string GwyTunnelRxSubThreadLoop = "GwyTunnelRxSubThreadLoop";
        public static string GwyTunnelInUseStop = "GwyTunnelInUseStop";
        public static string GwyTunnelInUseCMStop = "GwyTunnelInUseCMStop";
        public static string GwyTunnelTXThreadStart = "GwyTunnelTXThreadStart";
        /// <summary>
        /// A field of the same name exists in StringTable18 with the same text. A using static
        /// directive that imports both tables makes an unqualified GwyTunnelTXThreadLoop ambiguous,
        /// and the compiler rejects it, so qualify with the table name.
        /// </summary>
        public static string GwyTunnelTXThreadLoop = "GwyTunnelTXThreadLoop";
        public static string GwyTunnelUSBTXThreadStop = "GwyTunnelUSBTXThreadStop";
        public static string GwyTunnelDebugMessage = "GwyTunnelDebugMessage";
        public static string GwyTunnelTXThreadStart_Err = "GwyTunnelTXThreadStart_Err";
        public static string GwyTunnelTXSubThreadLoop_Err = "GwyTunnelTXSubThreadLoop_Err";
        public static string GwyTunnelUSBErr = "GwyTunnelUSBErr";
        public static string GwyTunnelNoBytesToBridge = "GwyTunnelNoBytesToBridge";
        public static string GwyTunnelDebugDumpAPDU = "GwyTunnelDebugDumpAPDU";
        public static string GwyTunnelDebugDumpUSB = "GwyTunnelDebugDumpUSB";
        public static string GwyTunnelSwitchToCMMode = "GwyTunnelSwitchToCMMode";
        public static string ExitingAPDUSubthread = "ExitingAPDUSubthread";
        public static string ExitingGwySubthread = "ExitingGwySubthread";
        public static string GwyTunnelRxDebugAPDU = "GwyTunnelRxDebugAPDU";
        public static string GwyTunnelRxDebugStatus = "GwyTunnelRxDebugStatus";
        public static string GwyTunnelRxDebugUSB = "GwyTunnelRxDebugUSB";
        public static string XmlFactory_FailConfig = "XmlFactory_FailConfig";
        public static string XmlBiB_ErrLen = "XmlBiB_ErrLen";
        public static string XmlBiB_Err = "XmlBiB_Err";
        public static string XmlConfig_FailLen0 = "XmlConfig_FailLen0";
        public static string XmlConfig_FailLen1 = "XmlConfig_FailLen1";
        public static string XmlConfig_FailLen2 = "XmlConfig_FailLen2";
        public static string XmlConfig_FailLen3 = "XmlConfig_FailLen3";
        public static string XmlConfig_FailLen4 = "XmlConfig_FailLen4";
        public static string XmlConfig_FailLenNeg = "XmlConfig_FailLenNeg";
        public static string XmlConfig60_FailLen0 = "XmlConfig60_FailLen0";
        public static string XmlConfig60_FailLen1 = "XmlConfig60_FailLen1";
        public static string XmlConfig60_FailLen2 = "XmlConfig60_FailLen2";
        public static string XmlConfig60_FailLen3 = "XmlConfig60_FailLen3";
        public static string XmlConfig60_FailLen4 = "XmlConfig60_FailLen4";
        public static string XmlConfig60_FailLenNeg = "XmlConfig60_FailLenNeg";
        /// <summary>
        /// The Xxx in this run's name is literal text, not a placeholder that anything fills in.
        /// Each of the six fields yields exactly the spelling shown.
        /// </summary>
        public static string XMLFactory4GetConfigDataXxx_FailLen0 = "XMLFactory4GetConfigDataXxx_FailLen0";
        public static string XMLFactory4GetConfigDataXxx_FailLen1 = "XMLFactory4GetConfigDataXxx_FailLen1";
        public static string XMLFactory4GetConfigDataXxx_FailLen2 = "XMLFactory4GetConfigDataXxx_FailLen2";
        public static string XMLFactory4GetConfigDataXxx_FailLen3 = "XMLFactory4GetConfigDataXxx_FailLen3";
        public static string XMLFactory4GetConfigDataXxx_FailLen4 = "XMLFactory4GetConfigDataXxx_FailLen4";
        public static string XMLFactory4GetConfigDataXxx_FailLenNeg = "XMLFactory4GetConfigDataXxx_FailLenNeg";
        public static string XmlFileManagerError = "XmlFileManagerError";
        public static string XmlConstructor_Error = "XmlConstructor_Error";
        public static string ConfigFileDataParse = "ConfigFileDataParse";
        public static string ConfigFileParseErrorCatchBlock = "ConfigFileParseErrorCatchBlock";
        public static string GwyTunnelDebugFunc = "GwyTunnelDebugFunc";
        public static string EdgeToExchangeSubthread = "EdgeToExchangeSubthread";
        public static string AlwaysPingStart = "AlwaysPingStart";
        public static string ReadAtqBytes = "ReadAtqBytes";
        public static string ReadAtqRunLoop = "ReadAtqRunLoop";
        public static string EthernetTest = "EthernetTest";
    }

    /// <summary>
    /// Contains one field. Its name pairs an erase step with a file-open failure, and it is the
    /// only entry in this table.
    /// </summary>
    internal class StringTable12
    {
        public static string EraseBlock_FailOpenFile = "EraseBlock_FailOpenFile";
    }

    /// <summary>
    /// Holds texts for reading a block and reading bytes. These are separate entries for an
    /// incorrect address, no data, an invalid stream object, a returned error, zero bytes and too
    /// few bytes, so a caller can report each outcome with its own text.
    /// </summary>
    internal class StringTable13
    {
        public static string ReadBlockIncorrectAddress_Fail = "ReadBlockIncorrectAddress_Fail";
        public static string ReadBlockNoDataReturned = "ReadBlockNoDataReturned";
        public static string ReadBlockInvalidStreamObj = "ReadBlockInvalidStreamObj";
        public static string ReadBytesFail = "ReadBytesFail";
        public static string ReadBytesReturnedError = "ReadBytesReturnedError";
        /// <summary>
        /// ReadBytesReturnedZeroBytes and ReadInsufficientBytes are two distinct texts. One names a
        /// read of zero bytes, the other a read that returned fewer bytes than needed, and nothing
        /// here decides which applies.
        /// </summary>
        public static string ReadBytesReturnedZeroBytes = "ReadBytesReturnedZeroBytes";
        public static string ReadInsufficientBytes = "ReadInsufficientBytes";
    }

    /// <summary>
    /// Holds texts for file reads, for length and short-read errors, and for closing a file handle.
    /// It also holds one XML selection text. ReadFromFileFailed and ReadFromFileFail differ only by
    /// their last two letters, and string equality treats them as unrelated values.
    /// </summary>
    internal class StringTable14
    {
        public static string ReadFromFileFailed = "ReadFromFileFailed";
        public static string ReadFromFileInsufficientLength = "ReadFromFileInsufficientLength";
        public static string ReadFromFileFail = "ReadFromFileFail";
        public static string ReadFromFileErrReadingFile = "ReadFromFileErrReadingFile";
        public static string ReadFromFileDidNotOpen = "ReadFromFileDidNotOpen";
        public static string ReadBlockFail = "ReadBlockFail";
        public static string ReadFileLengthError = "ReadFileLengthError";
        public static string ReadFileShortReadError = "ReadFileShortReadError";
        public static string ReadFromFileReturnedError = "ReadFromFileReturnedError";
        public static string ReadFromFileFileClosed = "ReadFromFileFileClosed";
        /// <summary>
        /// SafeCloseFileHandleError and SafeCloseFileHandle are separate fields. The second carries
        /// no error word, so code that matches on the shorter text does not catch the error form.
        /// </summary>
        public static string SafeCloseFileHandleError = "SafeCloseFileHandleError";
        public static string SafeCloseFileHandle = "SafeCloseFileHandle";
        public static string XmlClearSelection = "XmlClearSelection";
    }

    /// <summary>
    /// Holds texts for edge module creation and initialization, connection flaps, network events,
    /// socket timeouts and gateway socket errors. OneGigConnectionFlap and
    /// ExtendedOneGigConnectionFlap are two entries, and the longer one does not contain the
    /// shorter as a separate match.
    /// </summary>
    internal class StringTable15
    {
        public static string EdgeEsmiCreateFail = "EdgeEsmiCreateFail";
        public static string OneGigConnectionFlap = "OneGigConnectionFlap";
        public static string ExtendedOneGigConnectionFlap = "ExtendedOneGigConnectionFlap";
        public static string EdgeEsmiInitializedSuccess = "EdgeEsmiInitializedSuccess";
        public static string EdgeEsmiInitializedFail = "EdgeEsmiInitializedFail";
        public static string NetworkConnectionEvent = "NetworkConnectionEvent";
        public static string CreateSocketTimeout = "CreateSocketTimeout";
        public static string EGateMSocketError = "EGateMSocketError";
        public static string EGateMUnexpectedError = "EGateMUnexpectedError";
        public static string EGateMMessageError = "EGateMMessageError";
        public static string EdgeErrorEventReceived = "EdgeErrorEventReceived";
    }

    /// <summary>
    /// Holds timing, parsing, thread loop and start event texts for an ATQ and SNMP path, plus one
    /// factory config failure. Every value here equals its field name.
    /// </summary>
    internal class StringTable16
    {
        public static string AtqBypassTime = "AtqBypassTime";
        public static string AtqBytesParsed = "AtqBytesParsed";
        public static string AtqMatchedInsertSendPass = "AtqMatchedInsertSendPass";
        public static string AtqPackageThreadLoop = "AtqPackageThreadLoop";
        public static string AtqSnmpRxThreadLoop = "AtqSnmpRxThreadLoop";
        public static string AtqSnmprestartTime = "AtqSnmprestartTime";
        public static string AtqStartEvent = "AtqStartEvent";
        public static string AtqTimeout = "AtqTimeout";
        public static string EgwFactoryConfig_Fail = "EgwFactoryConfig_Fail";
    }

    /// <summary>
    /// Holds environment checksum, read, write and index texts, start and end texts for an SNMP
    /// receive thread, a content location label and a fallback server exception text. EnvReadFail
    /// and EnvReadFail1 are two separate values.
    /// </summary>
    internal class StringTable17
    {
        public static string EnvCheckSum = "EnvCheckSum";
        public static string EnvWriteFail = "EnvWriteFail";
        public static string EnvReadFail1 = "EnvReadFail1";
        public static string EnvEnvIdxAssign = "EnvEnvIdxAssign";
        public static string EnvErr = "EnvErr";
        public static string EnvReadFail = "EnvReadFail";
        public static string AtqSnmpRxThreadStart = "AtqSnmpRxThreadStart";
        public static string AtqSnmpRxThreadEnd = "AtqSnmpRxThreadEnd";
        /// <summary>
        /// ContentLocation here holds ContentLocation, while StringTable19 has ContentLocation_KEY
        /// with the _KEY suffix in its text. A lookup that uses one text will not find an entry
        /// stored under the other.
        /// </summary>
        public static string ContentLocation = "ContentLocation";
        public static string FallbackServerException = "FallbackServerException";
    }

    /// <summary>
    /// Holds texts for listing files and SD card state, tunnel and exchange thread and socket
    /// steps, image details, metro date operations, account file presence, factory save results,
    /// reboot flow and engineering mode loops. It is the largest of the status tables after
    /// StringTable01, and each value equals its field name.
    /// </summary>
    internal class StringTable18
    {
        public static string FilesListFromLocationStarts = "FilesListFromLocationStarts";
        public static string SdCardException = "SdCardException";
        /// <summary>
        /// DIR_NOT_FOUND and EN_SD_NOT_PRESENT keep their uppercase and underscore form in the
        /// text. Equality in C# is case-sensitive, so "dir_not_found" compares unequal to this
        /// field.
        /// </summary>
        public static string DIR_NOT_FOUND = "DIR_NOT_FOUND";
        public static string EN_SD_NOT_PRESENT = "EN_SD_NOT_PRESENT";
        public static string InitDone = "InitDone";
        public static string GwyTunnelThreadsStop = "GwyTunnelThreadsStop";
        public static string GwyTunnelTXThreadLoop = "GwyTunnelTXThreadLoop";
        public static string GwyTunnelRXThreadLoop = "GwyTunnelRXThreadLoop";
        public static string HandleForceRoute = "HandleForceRoute";
        public static string ImageVersion = "ImageVersion";
        public static string ImageBank = "ImageBank";
        public static string ImageFilename = "ImageFilename";
        public static string S24UpgradeImageSmurf = "S24UpgradeImageSmurf";
        public static string SetMetroDatePassed = "SetMetroDatePassed";
        public static string SetMetroDateFailed = "SetMetroDateFailed";
        public static string OperationSetMetroDate = "OperationSetMetroDate";
        /// <summary>
        /// DATE and TIME are uppercase in both name and text, so string == returns false against
        /// "Date" or "time". A case-insensitive match needs an explicit comparison such as
        /// StringComparison.OrdinalIgnoreCase.
        /// </summary>
        public static string DATE = "DATE";
        public static string TIME = "TIME";
        public static string AccountFileIsPresent = "AccountFileIsPresent";
        public static string AccountFileNotPresent = "AccountFileNotPresent";
        public static string ExchangeSocketCreate = "ExchangeSocketCreate";
        public static string ExchangeSocketClose = "ExchangeSocketClose";
        public static string ExchangeSocketListen = "ExchangeSocketListen";
        public static string ExchangeThreadsStop = "ExchangeThreadsStop";
        public static string WriteStatusToFile = "WriteStatusToFile";
        public static string ImproperParamsToGetSerialFrame = "ImproperParamsToGetSerialFrame";
        public static string MultiBoot = "MultiBoot";
        public static string UpgradeFailedMediaRemoved = "UpgradeFailedMediaRemoved";
        public static string DualPartitionUpgradeOn = "DualPartitionUpgradeOn";
        public static string SaveCurrentEnvSuccess = "SaveCurrentEnvSuccess";
        public static string WriteEnvToSD = "WriteEnvToSD";
        public static string SdkDiagnosticsReadyCommunicationSuccessfull = "SdkDiagnosticsReadyCommunicationSuccessfull";
        public static string ReceivedSetSmurfDownloadResponse = "ReceivedSetSmurfDownloadResponse";
        public static string IAM = "IAM";
        public static string SmurfReBootSuccessful = "SmurfReBootSuccessful";
        public static string Reboot = "Reboot";
        public static string ModelNameException = "ModelNameException";
        public static string InvalidModelNameObject = "InvalidModelNameObject";
        public static string SaveToFactoryFailed = "SaveToFactoryFailed";
        public static string SaveToFactorySucceeded = "SaveToFactorySucceeded";
        /// <summary>
        /// FACTORY_DEFAULT_WRITE_CONSTANT is an ordinary static field despite its name. It is not a
        /// C# const, and any code in the assembly can reassign it.
        /// </summary>
        public static string FACTORY_DEFAULT_WRITE_CONSTANT = "FACTORY_DEFAULT_WRITE_CONSTANT";
        public static string InitiateReboot = "InitiateReboot";
        public static string ProcessComplete = "ProcessComplete";
        public static string InitFlashCardDonePowerUp = "InitFlashCardDonePowerUp";
        public static string InitFlashCardDoneConfigChange = "InitFlashCardDoneConfigChange";
        /// <summary>
        /// ProcessInitiateRebootRequired and ProcessInitiateRebootNotRequiredWarning are separate
        /// texts, which lets a caller report either outcome. Nothing here decides whether a reboot
        /// is needed.
        /// </summary>
        public static string ProcessInitiateRebootRequired = "ProcessInitiateRebootRequired";
        public static string ProcessInitiateRebootNotRequiredWarning = "ProcessInitiateRebootNotRequiredWarning";
        public static string ProcessDIAG_MODE_SetNowComplete = "ProcessDIAG_MODE_SetNowComplete";
        public static string EngineeringModeDone = "EngineeringModeDone";
        public static string EngineeringModeMetaLoop = "EngineeringModeMetaLoop";
        public static string EngineeringModeEqmLoop = "EngineeringModeEqmLoop";
    }

    /// <summary>
    /// Holds the names of network, WAN, DNS and NTP, cellular, SIM, port mode, DHCP, FIPS and
    /// data-exhaustion settings, along with some fault log and default config labels. Each value
    /// equals its field name. If these texts are used as keys in a store, matching is exact and
    /// case-sensitive, so IMEI and IMEINo are different keys.
    /// </summary>
    internal class StringTable19
    {
        public static string InitiateRebootRequestFromMP_NO_OP = "InitiateRebootRequestFromMP_NO_OP";
        public static string ImpReboot = "ImpReboot";
        public static string TriggerReboot = "TriggerReboot";
        public static string Hostname = "Hostname";
        public static string WANConnected = "WANConnected";
        public static string WANIP = "WANIP";
        public static string WANSubnetMask = "WANSubnetMask";
        public static string WANDefaultGateway = "WANDefaultGateway";
        public static string WANAddressingType = "WANAddressingType";
        public static string WANDNSPrimary = "WANDNSPrimary";
        public static string WANDNSSecondary = "WANDNSSecondary";
        public static string IMEI = "IMEI";
        public static string IMEINo = "IMEINo";
        public static string IMEIErrorCode = "IMEIErrorCode";
        public static string IPAddressKey = "IPAddressKey";
        public static string LocalGateway = "LocalGateway";
        public static string Netmask = "Netmask";
        /// <summary>
        /// PortC1Mode to PortC4Mode, and DHCPPortC1 to DHCPPortC4 below, are four separate fields
        /// each. No method builds a name from a port number, so a caller must pick the field for
        /// each port directly.
        /// </summary>
        public static string PortC1Mode = "PortC1Mode";
        public static string PortC2Mode = "PortC2Mode";
        public static string PortC3Mode = "PortC3Mode";
        public static string PortC4Mode = "PortC4Mode";
        public static string PrimaryDNSServer = "PrimaryDNSServer";
        public static string PrimaryNTPServer = "PrimaryNTPServer";
        public static string SecondaryDNSServer = "SecondaryDNSServer";
        public static string SecondaryNTPServer = "SecondaryNTPServer";
        /// <summary>
        /// SimICCID, SimICCIDCode, SimICCIDErrorCode and SimICCIDSimFaultCode share a stem but are
        /// four distinct texts. A prefix check on SimICCID would match all four, while equality
        /// matches only one.
        /// </summary>
        public static string SimICCID = "SimICCID";
        public static string SimICCIDCode = "SimICCIDCode";
        public static string SimICCIDErrorCode = "SimICCIDErrorCode";
        public static string SimICCIDSimFaultCode = "SimICCIDSimFaultCode";
        public static string UseNTP = "UseNTP";
        public static string ContentLocation_KEY = "ContentLocation_KEY";
        public static string CountryCode = "CountryCode";
        public static string Apn = "Apn";
        public static string AutoConnect = "AutoConnect";
        public static string BandPreference = "BandPreference";
        public static string CellularEnable = "CellularEnable";
        public static string CellularFrequency = "CellularFrequency";
        public static string CorruptedConfigDataFaultLog = "CorruptedConfigDataFaultLog";
        public static string Debug = "Debug";
        public static string ConfigDataCorruptedAndRestoredToFactory = "ConfigDataCorruptedAndRestoredToFactory";
        public static string DefaultRestoredToFactoryDefault = "DefaultRestoredToFactoryDefault";
        public static string DefaultConfigDataFaultLog = "DefaultConfigDataFaultLog";
        public static string DefaultConfigFeedbackConfig = "DefaultConfigFeedbackConfig";
        public static string DefaultConfigData = "DefaultConfigData";
        public static string DHCPPortC1 = "DHCPPortC1";
        public static string DHCPPortC2 = "DHCPPortC2";
        public static string DHCPPortC3 = "DHCPPortC3";
        public static string DHCPPortC4 = "DHCPPortC4";
        public static string DHCPServer = "DHCPServer";
        public static string DHCPServerEndIP = "DHCPServerEndIP";
        public static string DHCPServerLeaseTime = "DHCPServerLeaseTime";
        public static string DHCPServerStartIP = "DHCPServerStartIP";
        public static string EnableDHCPPool = "EnableDHCPPool";
        public static string FIPSMode = "FIPSMode";
        public static string DataExhaustionAction = "DataExhaustionAction";
        public static string DataExhaustionDisabled = "DataExhaustionDisabled";
        public static string DataExhaustionRadius = "DataExhaustionRadius";
        /// <summary>
        /// DataCurrentExhaustionMask and DataLastExhaustionMask differ by one word. StringTable01
        /// has CurrentDataExhaustionMaskEmptyError and CurrentDataExhaustionMaskWriteError, which
        /// put Current at the front, so these are not the same text.
        /// </summary>
        public static string DataCurrentExhaustionMask = "DataCurrentExhaustionMask";
        public static string DataLastExhaustionMask = "DataLastExhaustionMask";
        public static string DataExhaustionMonth = "DataExhaustionMonth";
        public static string DataExhaustionThreshold = "DataExhaustionThreshold";
        public static string DataExhaustionTimeoutToRestore = "DataExhaustionTimeoutToRestore";
        public static string NetworkProviderFlags = "NetworkProviderFlags";
        public static string InstalledFirmwareVersion = "InstalledFirmwareVersion";
    }

    /// <summary>
    /// Declares eight fields, Text001 to Text008, all without initializers, so each is null until
    /// some code assigns it. Reading one before that assignment gives null, not an empty string.
    /// </summary>
    internal class StringTable20
    {
        public static string Text001;
        public static string Text002;
        public static string Text003;
        public static string Text004;
        public static string Text005;
        public static string Text006;
        public static string Text007;
        public static string Text008;
    }

    /// <summary>
    /// Declares fourteen fields, Text001 to Text014, none initialized, so each starts as null.
    /// Their names repeat those in StringTable01, StringTable10 and the other Text-numbered tables,
    /// so always qualify them with StringTable21.
    /// </summary>
    internal class StringTable21
    {
        public static string Text001;
        public static string Text002;
        public static string Text003;
        public static string Text004;
        public static string Text005;
        public static string Text006;
        public static string Text007;
        public static string Text008;
        public static string Text009;
        public static string Text010;
        public static string Text011;
        public static string Text012;
        public static string Text013;
        public static string Text014;
    }

    /// <summary>
    /// Declares thirteen fields, Text001 to Text013, none initialized. Until assigned they read as
    /// null, and calling a method on one then throws NullReferenceException.
    /// </summary>
    internal class StringTable22
    {
        public static string Text001;
        public static string Text002;
        public static string Text003;
        public static string Text004;
        public static string Text005;
        public static string Text006;
        public static string Text007;
        public static string Text008;
        public static string Text009;
        public static string Text010;
        public static string Text011;
        public static string Text012;
        public static string Text013;
    }

    /// <summary>
    /// Declares twelve fields, Text001 to Text012, none initialized, so each reads as null until
    /// code in the assembly assigns a value.
    /// </summary>
    internal class StringTable23
    {
        public static string Text001;
        public static string Text002;
        public static string Text003;
        public static string Text004;
        public static string Text005;
        public static string Text006;
        public static string Text007;
        public static string Text008;
        public static string Text009;
        public static string Text010;
        public static string Text011;
        public static string Text012;
    }

    /// <summary>
    /// Holds names that mostly add a Current prefix to settings named in StringTable19. For
    /// example, FIPSMode there and CurrentFIPSMode here, or DataExhaustionAction and
    /// CurrentDataExhaustionAction. The texts differ by that prefix, so an exact match on the
    /// shorter text does not find the Current entry.
    /// </summary>
    internal class StringTable24
    {
        public static string CurrentConfigData = "CurrentConfigData";
        public static string CurrentFIPSMode = "CurrentFIPSMode";
        public static string CurrentDataExhaustionAction = "CurrentDataExhaustionAction";
        public static string CurrentDataExhaustionConfigChangeDetection = "CurrentDataExhaustionConfigChangeDetection";
        public static string CurrentDataExhaustionDisabled = "CurrentDataExhaustionDisabled";
        /// <summary>
        /// The DaysBefore, DaysBeforeRadius and DaysAfter entries, the two ChangeDetection entries
        /// and CurrentImageUpgradationPending have no unprefixed counterpart in StringTable19.
        /// There is no shorter name for them to pair with.
        /// </summary>
        public static string CurrentDataExhaustionDaysBefore = "CurrentDataExhaustionDaysBefore";
        public static string CurrentDataExhaustionDaysBeforeRadius = "CurrentDataExhaustionDaysBeforeRadius";
        public static string CurrentDataExhaustionDaysAfter = "CurrentDataExhaustionDaysAfter";
        public static string CurrentDataExhaustionMonth = "CurrentDataExhaustionMonth";
        public static string CurrentDataExhaustionThreshold = "CurrentDataExhaustionThreshold";
        public static string CurrentDataExhaustionTimeoutToRestore = "CurrentDataExhaustionTimeoutToRestore";
        public static string CurrentDataExhaustionPolicyChangeDetection = "CurrentDataExhaustionPolicyChangeDetection";
        public static string CurrentNetworkProviderFlags = "CurrentNetworkProviderFlags";
        public static string CurrentInstalledFirmwareVersion = "CurrentInstalledFirmwareVersion";
        public static string CurrentImageUpgradationPending = "CurrentImageUpgradationPending";
    }
}
}
