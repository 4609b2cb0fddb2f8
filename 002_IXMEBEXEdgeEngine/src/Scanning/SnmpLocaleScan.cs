/*
 * Reads a printer's current localization over SNMP and reports its language and character set as
 * two ScannedData entries. Execute first fetches the current localization index from the Printer
 * MIB general entry. It then uses that index as the row of the localization table to fetch the
 * language and the character set, each through GetSnmpResult, which turns missing or failed
 * responses into null. Any value that cannot be read falls back to the default set in the
 * constructor.
 */
namespace IXMEBEX.Edge.Engine.Scanning
{
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using System.Threading.Tasks;

    using IXMEBEX.Edge.Common;
    using IXMEBEX.Edge.Common.Communication;
    using IXMEBEX.Edge.Common.Models;
    using IXMEBEX.Edge.Engine.Communication;
    using IXMEBEX.Edge.Engine.Models;

    using Lextm.SharpSnmpLib;

    using NLog;

    using printmib = IXMEBEX.Edge.Common.Communication.MibBase.mgmt.mib2.printmib;

    public class SnmpLocaleScan : SnmpBaseScan
    {
        protected Logger Log = LogManager.GetCurrentClassLogger();

        public SnmpLocaleScan(IAsyncSnmp snmpSocket, SnmpQueuePriority priority = SnmpQueuePriority.Scan)
            : this(snmpSocket, priority, true)
        {
        }

        /// <summary>
        /// With useDefaults false both default properties stay null, so Execute can return null
        /// entries when the device gives no usable value.
        /// </summary>
        public SnmpLocaleScan(IAsyncSnmp snmpSocket, SnmpQueuePriority priority, bool useDefaults)
            : base(snmpSocket, priority)
        {
            if (useDefaults)
            {
                this.DefaultCharacterSet = new ScannedData { Data = 106, DataType = "int", Id = "characterset" }; // Default Character Set = UTF-8
                this.DefaultLanguage = new ScannedData { Data = "en", DataType = "string", Id = "language" }; // Default Language = English
            }
        }

        protected ScannedData DefaultCharacterSet { get; }

        protected ScannedData DefaultLanguage { get; }

        protected override async Task<IEnumerable<ScannedData>> Execute(SnmpDevice device, CancellationToken cancellationToken)
        {
            // Each default is replaced only when its own query yields a usable value, so a failed
            // language read leaves the character set unaffected and vice versa.
            var language = this.DefaultLanguage;
            var characterSet = this.DefaultCharacterSet;

            uint localeTableIndex;

            var currentLocaleResult =
                await this.GetSnmpResult(
                    printmib.prtGeneralEntry.prtGeneralCurrentLocalization,
                    device,
                    nameof(printmib.prtGeneralEntry.prtGeneralCurrentLocalization));
            // The index must parse as a uint and be non-zero. A null response, an unparsable value
            // or 0 keeps both defaults and skips the table queries.
            if (currentLocaleResult == null || currentLocaleResult.Result == null || !uint.TryParse(currentLocaleResult.Result.ToString(), out localeTableIndex) || localeTableIndex == 0)
            {
                this.Log.Debug($"prtGeneralCurrentLocailization value was invalid for {device.IpAddress}. Using locale defaults.");
            }
            else
            {
                // The index selects the table row: a current localization of 2 reads
                // prtLocalizationLanguage.2 and prtLocalizationCharacterSet.2.
                var languageResult =
                    await this.GetSnmpResult(
                        printmib.prtLocalizationEntry.prtLocalizationLanguage.Append(localeTableIndex),
                        device,
                        nameof(printmib.prtLocalizationEntry.prtLocalizationLanguage));

                if (languageResult != null && languageResult.Result != null)
                {
                    language = new ScannedData { Data = languageResult.Result.ToString(), DataType = "string", Id = "language" };
                }

                var containerCharacterSetResult =
                    await this.GetSnmpResult(
                        printmib.prtLocalizationEntry.prtLocalizationCharacterSet.Append(localeTableIndex),
                        device,
                        nameof(printmib.prtLocalizationEntry.prtLocalizationCharacterSet));
                var characterSetValue = containerCharacterSetResult?.Result;
                // Only a boxed int replaces the default character set; null or a result of any
                // other type keeps the default.
                if (characterSetValue is int)
                {
                    var iso = (int)characterSetValue;
                    characterSet = new ScannedData { Data = iso, DataType = "int", Id = "characterset" };
                }
            }

            return new List<ScannedData> { language, characterSet };
        }

        /// <summary>
        /// Returns the device's response for one OID, or null when the response is missing or is an
        /// SnmpErrorResult; description only labels the log messages.
        /// </summary>
        private async Task<SnmpResult> GetSnmpResult(ObjectIdentifier oid, SnmpDevice device, string description)
        {
            SnmpResult getRequestResult = await this.SnmpSocket.Get(device.SnmpEndpoint, oid, this.Priority).Received;
            var errorResult = getRequestResult as SnmpErrorResult;
            if (getRequestResult != null && errorResult == null)
            {
                return getRequestResult;
            }

            // A null response or a NoSuchName error counts as an absent object and is logged at
            // debug level, while any other error is logged as an error; both paths return null.
            if (getRequestResult == null || errorResult.Exception.Message.Equals("NoSuchName"))
            {
                this.Log.Debug($"{description} at {oid} for device {device.IpAddress} does not exist. Using default.");
            }
            else
            {
                this.Log.Error($"{description} SNMP query at {oid} for device {device.IpAddress} resulted in an error. Using default. Error: {errorResult.Exception.Message}");
            }

            return null;
        }
    }
}
