/*
 * Rewrites the consumable level in a printer audit for cartridges that pass IsValidConsumable,
 * keeping one StuffedCartridge record per cartridge fingerprint in a dictionary supplied by the
 * caller. For each indexed consumable it reads a cartridge code over SNMP, trying up to three
 * times with longer timeouts. It derives a colorant type either from the code's last three
 * characters, through a two-way character map, or from a cartridge table parsed from an embedded
 * CSV resource. Across scans a record first rescales the reported level to a larger capacity, then
 * fixes a per-page drop rate once enough pages have printed, and later projects the level from
 * that rate. The constructor must build both maps before any processing.
 */
using DataConversion;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using Zenvivia.Printing.PrinterProcessors.StuffedCartridges;
using AuditExport;
using AuditField = IXMEBEX.Fallback.Onsite.Common.ScanData.AuditField;
using AuditGroup = IXMEBEX.Fallback.Onsite.Common.ScanData.AuditGroup;
using PrinterAuditData = IXMEBEX.Fallback.Onsite.Common.ScanData.PrinterAuditData;

namespace PrinterAudit
{
    /// <summary>
    /// Cleans smart consumables data for stuffed cartridges
    /// </summary>
    partial class CartridgeWriter
    {
        private ILogger EventLogger;
        /// <summary>
        /// Records keyed by the fingerprint from AuditFingerprint. This holds the caller's
        /// dictionary reference, so records added or removed here are still there on later calls
        /// and scans.
        /// </summary>
        private SerializableDictionary<string, StuffedCartridge> stuffedCartridges;
        /// <summary>
        /// Character map built by InitHpMap, where each key's value maps back to that key.
        /// UnHexValue reads it while LookUpColorant decodes the cartridge code.
        /// </summary>
        private Dictionary<string, string> map;
        /// <summary>
        /// Cartridge ID to ScanSession, where Offset holds the row's max capacity and Limit its
        /// colorant ID, as filled by InitPrinterMap.
        /// </summary>
        private Dictionary<string, ScanSession> printerMap;
        /// <summary>
        /// Models found here take their max capacity from printerMap and use a fixed page threshold
        /// in PassedOverprintThreshold.
        /// </summary>
        private List<int> enterprisePrinterModelList;
        private string HP_LEVEL_PERCENTAGE_OID = "1.3.6.1.4.1.2385.1.1.6.1.36.1.1.23.{0}.5.2.1.2";
        
        public CartridgeWriter(
            SerializableDictionary<string, StuffedCartridge> stuffedCartridges,
            List<int> enterpriseModels,
            ILogger logger)
        {
            // Assigned before the maps are built because InitPrinterMap logs bad rows and resource
            // failures through this logger.
            this.EventLogger = logger;

            this.stuffedCartridges = stuffedCartridges;

            this.map = InitHpMap();
            this.printerMap = InitPrinterMap();

            this.enterprisePrinterModelList = enterpriseModels;
        }

        /// <summary>
        /// Override the data provided in the PrinterAuditData with specific data for HP SmartConsumables
        /// </summary>
        /// <param name="onsite"></param>
        /// <param name="ipAddress"></param>
        /// <param name="printer"></param>
        public void ProcessAuditGroups(IOnsiteSnmp onsite, string ipAddress, PrinterAuditData printer)
        {
            try
            {
                PrinterAuditData[] subEntities;
                // Only the IndexedEntity sub-group is walked. A printer without it, or with a null
                // array, is left unchanged.
                if (printer.SubGroups.TryGetValue(AuditGroup.IndexedEntity, out subEntities))
                {
                    if (subEntities != null)
                    {
                        foreach (var subEntity in subEntities)
                        {
                            // Each consumable is handled in its own try/catch, so one bad entry
                            // does not stop the rest.
                            ProcessAuditEntitiesForOIDS(onsite, ipAddress, printer, subEntity);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                this.EventLogger.Log(LogLevel.ERROR, "StuffedCarProcessor.cs Process() ERROR: " + e.ToString());
            }
        }

        /// <summary>
        /// Reads the level and cartridge code and resolves the colorant type. Only when
        /// IsValidConsumable accepts the consumable does it rename the entry and then create or
        /// update its record. Any exception skips just this consumable.
        /// </summary>
        private void ProcessAuditEntitiesForOIDS(IOnsiteSnmp onsite, string ipAddress,
            PrinterAuditData printer, PrinterAuditData consumable)
        {
            try
            {
                //continue only when the required fields are present
                if (!consumable.ContainsKey(AuditField.PrinterModel) ||
                    !consumable.ContainsKey(AuditField.ConsumableType) ||
                    !consumable.ContainsKey(AuditField.ConsumableLevel))
                    return;

                // Unboxing cast: a model stored as anything but an int throws and is caught below.
                int printerModel = (int)consumable[AuditField.PrinterModel];
                // Throws when neither PercentLevel nor a usable Level/Max pair exists, which skips
                // this consumable through the catch.
                double levelPercentage = GetLevelPercentage(consumable);
                // For example, model 10 formats the template with 12, so the OID ends
                // "...23.12.5.2.1.2".
                String colorantStr = GetColorantString(onsite, string.Format(HP_LEVEL_PERCENTAGE_OID, printerModel + 2));
                int consumableType = LookUpColorant(colorantStr, consumable);

                if (CheckIfValidCartridge(colorantStr, consumable, printer))
                {
                    consumable[AuditField.ConsumableName] = "Stuffed";
                    // A zero type leaves the audit's original ConsumableType in place.
                    if (consumableType != 0)
                    {
                        consumable[AuditField.ConsumableType] = consumableType;
                    }

                    // A null result means no record was created because the level was at or above
                    // the threshold, so there is nothing to update.
                    StuffedCartridge sc = CreateSmartConsumable(printer, consumable, levelPercentage,
                        colorantStr, consumableType, onsite, ipAddress, printerModel);
                    if (sc != null)
                        UpdateSmartConsumable(sc, printer, consumable, levelPercentage, printerModel);
                }

            }
            catch (Exception e)
            {
                this.EventLogger.Log(LogLevel.ERROR, "StuffedCarProcessor.cs ProcessAuditEntitiesForOIDS() ERROR: " + e.ToString());
            }
        }

        /// <summary>
        /// Created a factory method to create a new checker if the printer uses smart consumables for stuffed cartridges
        /// </summary>
        private StuffedCartridge CreateSmartConsumable(
            PrinterAuditData audit,
            PrinterAuditData consumable,
            double levelPercentage,
            string uniqueIDStr,
            int colorantType,
            IOnsiteSnmp onsite,
            string ipAddress,
            int printerModel)
        {
            // The same printer and consumable give the same key on each scan, which is how a
            // cartridge is followed from scan to scan.
            string uniqueConsumableId = new AuditFingerprint(audit, consumable).ComputeFingerprint();

            //if CreateSmartCartridge exists then return it
            StuffedCartridge sc = GetExistingSmartCartridge(uniqueConsumableId);
            if (sc != null)
                return sc;

            //check if the new part is going to be used
            if (CheckIfNewSmartConsumableShouldBeUsed(levelPercentage))
            {
                //Create a new smart consumable
                sc = CreateNewSmartConsumable(uniqueConsumableId, audit, consumable, colorantType,
                    levelPercentage, printerModel);

                // Stored in the shared dictionary so the next scan finds it through
                // GetExistingSmartCartridge.
                this.stuffedCartridges[uniqueConsumableId] = sc;
                return sc;
            }

            return null;
        }

        /// <summary>
        /// Assign consumbale / smart consumable fields for valid data.
        /// </summary>
        /// <param name="sc"></param>
        /// <param name="audit"></param>
        /// <param name="consumable"></param>
        /// <param name="levelPercentage"></param>
        /// <param name="printerModel"></param>
        private void UpdateSmartConsumable(StuffedCartridge sc, PrinterAuditData audit, PrinterAuditData consumable,
            double levelPercentage, int printerModel)
        {
            // A missing page count is treated as 0.
            int pageCount = consumable[AuditField.PageCountTotal] != null ?
                    (int)consumable[AuditField.PageCountTotal] : 0;

            double actualPercentage = -1;
            // In the Overprint phase the reported level is rescaled to the larger capacity. For
            // example, level 0.5 with MaxCapacity 2000 and SccMaxCapacity 5000 gives 1 -
            // 0.5*2000/5000 = 0.8.
            if (sc.Phase == Phase.Overprint)
            {
                actualPercentage = CalculateSccLevelPercentage(sc, levelPercentage);

                // A changed level refreshes the snapshot of page count and levels. An unchanged
                // level means the reading has settled, so the page threshold is checked instead.
                if (sc.SccLevelPercentage != actualPercentage)
                {
                    //use the page count form for active SC
                    sc.SccLevelPercentage = actualPercentage;
                    sc.PageCountTotal = pageCount;
                    sc.LevelPercentage = levelPercentage;
                }
                else
                {
                    //post overprint verification/calculation
                    if (PassedOverprintThreshold(sc, pageCount, printerModel))
                    {
                        sc.Phase = Phase.OverprintVerifying;
                        // Rate is the drop in rescaled level per page between the first and latest
                        // snapshots. For example, 0.9 at 10000 pages and 0.8 at 11000 pages gives
                        // 0.0001 per page.
                        sc.Rate = (sc.InitialSccLevelPercentage - sc.SccLevelPercentage) /
                                  (sc.PageCountTotal - sc.InitialPageCountTotal);
                    }
                }
            }
            else
            {
                // In other phases the level is projected from the stored Rate, and the reported
                // level acts as a floor.
                actualPercentage = CalculateInitialLevelPercentage(sc, levelPercentage, pageCount);

                //if the lp calculated is lower than the current lp that means that this SC is not the active one
                if (actualPercentage < sc.LevelPercentage)
                {
                    //if the SC is not the original one the remove it from the list
                    if (sc.IsRemovable)
                    {
                        // Dropped from the shared dictionary, but sc is still used below to write
                        // this scan's level.
                        this.stuffedCartridges.Remove(sc.UniqueId);
                    }
                    //if this is the original SC then set this "not-removable" flag
                    else
                    {
                        // The original record becomes removable only once the reported level is at
                        // or above the threshold, because CheckIfNewSmartConsumableShouldBeUsed is
                        // negated.
                        sc.IsRemovable = !CheckIfNewSmartConsumableShouldBeUsed(levelPercentage);
                    }
                }
                else
                {
                    // Passing 0 clears the flag whenever the threshold is positive, since 0 is
                    // then below it.
                    sc.IsRemovable = !CheckIfNewSmartConsumableShouldBeUsed(0);
                }
            }

            sc.ConsumableLevel = (int)consumable[AuditField.ConsumableLevel];

            if (actualPercentage != -1)
            {
                // The fraction is turned back into a percent and truncated, so 0.756 is written as
                // 75.
                consumable[AuditField.PercentLevel] = (int)(actualPercentage * 100);
            }

            this.EventLogger.Log(LogLevel.INFO, "Stuffed Cartridge " + consumable[AuditField.ConsumableType] + " Total Page Count: " + sc.PageCountTotal + " Level: "
                + (Convert.ToDouble(consumable[AuditField.PercentLevel]) / 100));
        }

        /// <summary>
        /// Calculates the initial level percentage based on the "large" SC level percentage
        /// This method is useful when the SC printer has exceeded the false stuffed part detection logic
        /// </summary>
        private double CalculateInitialLevelPercentage(StuffedCartridge sc, double levelPercentage, int newTotalPageCount)
        {
            // For example, SccLevelPercentage 0.8, Rate 0.0001 and 500 pages since the snapshot
            // give 0.75. A reported 0.6 still yields 0.75, and a reported 0.9 yields 0.9.
            return Math.Max(levelPercentage, sc.SccLevelPercentage - (sc.Rate * (newTotalPageCount - sc.PageCountTotal)));
        }

        private double CalculateSccLevelPercentage(StuffedCartridge sc, double levelPercentage)
        {
            //the max capcacity for the current SC
            int maxCapacity = sc.MaxCapacity;

            //the max capacity for "large" parts
            int sccMaxCapacity = sc.SccMaxCapacity;

            // The used fraction is scaled by MaxCapacity / SccMaxCapacity. The multiply comes
            // before the integer divisor, so the arithmetic stays in double.
            return 1 - (1 - levelPercentage) * maxCapacity / sccMaxCapacity;
        }

        /// <summary>
        /// Passed the pages overprint threshold.
        /// - for non-enterprise models the threshold is 20% of the max capacity
        /// - for enterprise models the threshold is 1000 pages
        /// </summary>
        /// <param name="sc"></param>
        /// <param name="newTotalPageCount"></param>
        /// <param name="printerModel"></param>
        private bool PassedOverprintThreshold(StuffedCartridge sc, int newTotalPageCount, int printerModel)
        {
            // Pages are counted from the latest snapshot in PageCountTotal, not from the initial
            // count, and the comparison is strictly greater.
            if (!IsEnterprisePrinterModel(printerModel))
            {
                //threshold is 20%
                return (newTotalPageCount - sc.PageCountTotal) > sc.MaxCapacity * 0.2;
            }
            else
            {
                //threshold is 1000 pages
                return (newTotalPageCount - sc.PageCountTotal) > 1000;
            }
        }

        /// <summary>
        /// Returns the SC from the memory if one is found based on the UniqueConsumableId
        /// </summary>
        private StuffedCartridge GetExistingSmartCartridge(string uniqueConsumableId)
        {
            // Returns null when no record exists for this fingerprint yet.
            if (this.stuffedCartridges.ContainsKey(uniqueConsumableId))
                return this.stuffedCartridges[uniqueConsumableId];
            else
                return null;
        }

        private double GetLevelPercentage(PrinterAuditData consumable)
        {
            // PercentLevel is read as 0–100 from any numeric type and scaled to a fraction, so 75
            // becomes 0.75.
            if (consumable[AuditField.PercentLevel] != null)
            {
                object levelPercentage = consumable[AuditField.PercentLevel];
                double lp = (double)Convert.ChangeType(levelPercentage, typeof(double));
                return lp / 100;
            }
            else
            {
                if (CheckIfValidConversion(consumable))
                {
                    double calcululatedPercentage = Convert.ToDouble(consumable[AuditField.ConsumableLevel]) /
                                                            (int)consumable[AuditField.ConsumableMax];

                    // Ratios outside 0..1 fall through to the exception, like missing data does.
                    if (calcululatedPercentage >= 0.0d && calcululatedPercentage <= 1.0d)
                        return calcululatedPercentage;
                }

                // The caller's catch turns this into skipping the consumable.
                throw new Exception("Level Percentage cannot be calculated on invalid AuditData");
            }
        }

        /// <summary>
        /// Both fields must be present and boxed ints, with a non-negative level and a positive max
        /// so that the division in GetLevelPercentage has a non-zero divisor. A non-int value
        /// throws out of here to the caller.
        /// </summary>
        private static bool CheckIfValidConversion(PrinterAuditData consumable)
        {
            if (consumable[AuditField.ConsumableLevel] != null)
            {
                if (consumable[AuditField.ConsumableMax] != null)
                {
                    int cl = (int)consumable[AuditField.ConsumableLevel];
                    int cm = (int)consumable[AuditField.ConsumableMax];

                    if (cl >= 0 && cm > 0)
                        return true;
                    else
                        return false;
                }
            }

            return false;
        }

        /// <summary>
        /// Creates a new smart consumable for the given consumable
        /// </summary>
        /// <param name="uniqueConsumableId"></param>
        /// <param name="printer"></param>
        /// <param name="consumable"></param>
        /// <param name="sccMaxCap"></param>
        /// <param name="levelPercentage"></param>
        /// <param name="printerModel"></param>
        /// <returns></returns>
        private StuffedCartridge CreateNewSmartConsumable(string uniqueConsumableId, PrinterAuditData printer, PrinterAuditData consumable,
            int sccMaxCap, double levelPercentage, int printerModel)
        {
            // Capacity comes from LookupMaxCapacity, and -1 means no record is created.
            int pageCount = LookupMaxCapacity(consumable, printerModel);
            if (pageCount == -1)
                return null;

            StuffedCartridge sc = new StuffedCartridge();
            sc.UniqueId = uniqueConsumableId;
            // New records start in Overprint.
            sc.Phase = Phase.Overprint;
            sc.SccMaxCapacity = sccMaxCap;
            sc.MaxCapacity = pageCount;
            sc.ConsumableLevel = (int)consumable[AuditField.ConsumableLevel];
            sc.InitialLevelPercentage = levelPercentage;
            sc.LevelPercentage = sc.InitialLevelPercentage;

            // Starting page count comes from the printer-level TotalPagesPrinted, or 0 when
            // absent.
            if (printer[AuditField.TotalPagesPrinted] != null)
            {
                sc.InitialPageCountTotal = (int)printer[AuditField.TotalPagesPrinted];
            }
            else
            {
                sc.InitialPageCountTotal = 0;
            }

            // Runs last because CalculateSccLevelPercentage reads the MaxCapacity and
            // SccMaxCapacity set above.
            sc.InitialSccLevelPercentage = CalculateSccLevelPercentage(sc, sc.InitialLevelPercentage);

            return sc;
        }

        /// <summary>
        /// True only for a non-null code that contains "Yellow" and is shorter than 20 characters.
        /// In that case LookUpColorant decodes its last three characters.
        /// </summary>
        private static bool CheckIfCanUseStuffedPart(string value)
        {
            if (value != null)
            {
                if (value.Contains("Yellow"))
                {
                    return value.Length < 20 ? true : false;
                }
            }

            return false;
        }

        /// <summary>
        /// The code must parse as a long, contain "4792" after zero-padding to at least ten digits,
        /// and match the printer map. A parse failure or any other exception returns false.
        /// </summary>
        private bool CheckIfValidCartridge(string colorantStr, PrinterAuditData consumable, PrinterAuditData printer)
        {
            try
            {
                long cartridgeID = Int64.Parse(colorantStr);

                // For example, 47920001 is formatted as "0047920001" before the substring test.
                if (cartridgeID.ToString("0000000000").Contains("4792"))
                {
                    if (GetPrinterData(colorantStr) != null)
                        return true;
                }
            }
            catch
            { }

            return false;
        }

        /// <summary>
        /// An exact key wins first. Otherwise the first key contained in the given string is used,
        /// and with several matches the winner follows dictionary enumeration order.
        /// </summary>
        private ScanSession GetPrinterData(string colorantStr)
        {
            if (this.printerMap.ContainsKey(colorantStr))
                return this.printerMap[colorantStr];
            else
            {
                foreach (string value in this.printerMap.Keys)
                {
                    if (colorantStr.Contains(value))
                        return this.printerMap[value];
                }
            }

            return null;
        }

        /// <summary>
        /// Non-enterprise models trust the consumable's own ConsumableMax. Enterprise models look
        /// up the capacity by ConsumableType in the printer map. Both a missing entry and an
        /// exception yield embedded fallback values rather than -1.
        /// </summary>
        private int LookupMaxCapacity(PrinterAuditData consumable, int printerModel)
        {
            int pageCount = -1;

            try
            {
                if (!IsEnterprisePrinterModel(printerModel))
                {
                	// The cast throws when ConsumableMax is null or not an int, which falls to the
                	// fallback in the catch.
                	pageCount = (int)consumable[AuditField.ConsumableMax];
                }
                else
                {
                    // ToString throws when ConsumableType is null, which also ends in the catch
                    // fallback.
                    ScanSession pdata = GetPrinterData(consumable[AuditField.ConsumableType].ToString());

                    if (pdata != null)
                    {
                        pageCount = pdata.Offset;
                    }
                    else
                    {
                        this.EventLogger.Log(LogLevel.INFO, "Can't find the data for consumable " + consumable[AuditField.ConsumableType].ToString());
                        pageCount = EmbeddedData.ReadInt32(9927);
                    }
                }
            }
            catch (Exception)
            {
                this.EventLogger.Log(LogLevel.INFO, "Error looking up the max capacity");
                pageCount = EmbeddedData.ReadInt32(9935);
            }


            return pageCount;
        }

        private bool IsEnterprisePrinterModel(int printerModel)
        {
            // Membership test against the list given to the constructor.
            return this.enterprisePrinterModelList.IndexOf(printerModel) != -1;
        }

        private bool CheckIfNewSmartConsumableShouldBeUsed(double levelPercentage)
        {
            // True when the level is below the embedded threshold. A NaN level also returns true,
            // because every comparison with NaN is false.
            return (levelPercentage >= EmbeddedData.ReadDouble(9815)) == false;
        }

        /// <summary>
        /// Tries up to three reads: GetEx at the original timeout, then Get twice with the timeout
        /// multiplied by embedded factors. Exceptions are swallowed so that the next attempt runs.
        /// Returns the trimmed value, or null when all three attempts give nothing.
        /// </summary>
        private String GetColorantString(IOnsiteSnmp onsite, string oid)
        {
            string value = null;

            ScanValue result = null;
            int originalTimeout = onsite.Timeout;
            //first try
            try
            {
                result = onsite.GetEx(oid);
            }
            catch { }
            
            if (result == null)
            {
                //second try
                try
                {
                    onsite.Timeout = originalTimeout * EmbeddedData.ReadInt32(9571);
                    this.EventLogger.Log(LogLevel.DEBUG, EncodedStrings.DecodeString(30139) +
                                                    onsite.IPAddress?.ToString() + " with a timeout of " + onsite.Timeout.ToString());
                    result = onsite.Get(oid);
                }
                catch { }
                finally
                {
                    // The timeout is restored in finally so the shared onsite object keeps its
                    // original setting even when Get throws.
                    onsite.Timeout = originalTimeout;
                }
            }

            if (result == null)
            {
                //third try
                try
                {
                    onsite.Timeout = originalTimeout * EmbeddedData.ReadInt32(9579);
                    this.EventLogger.Log(LogLevel.DEBUG, EncodedStrings.DecodeString(30139) +
                                                    onsite.IPAddress?.ToString() + " with a timeout of " + onsite.Timeout.ToString());
                    result = onsite.Get(oid);
                }
                catch { }
                finally
                {
                    onsite.Timeout = originalTimeout;
                }
            }

            if (result != null)
            {
                if (result.Value != null)
                {
                    if (oid.Contains("5.2.1.2"))
                    {
                        string _val = result.Value.ToString();
                        value = PrinterAuditHelpers.DecodeCodePoints(_val);
                    }
                    else
                    {
                        value = result.Value.ToString();
                    }

                    return value.Trim();
                }
            }

            this.EventLogger.Log(LogLevel.DEBUG, EncodedStrings.DecodeString(30139) +
                                            onsite.IPAddress?.ToString() + " value: " + oid);
            return null;
        }

        /// <summary>
        /// A short "Yellow" code is decoded from its characters. Otherwise the colorant comes from
        /// the printer map's Limit for the audit's ConsumableType. A missing entry, a map miss or a
        /// parse failure uses embedded fallback values.
        /// </summary>
        private int LookUpColorant(string value, PrinterAuditData consumable)
        {
            string colorant;
            string code;
            int color;
            try
            {
                if (CheckIfCanUseStuffedPart(value))
                {
                    // Needs at least three characters, which the length and "Yellow" check ensure.
                    colorant = value.Substring(value.Length - 3);
                    code = RearrangeHexDigits(colorant);
                    // The mapped characters are parsed as hex and scaled. For example, a result of
                    // "1A2" is 0x1A2 = 418, which gives 418000.
                    color = Convert.ToInt32(code, 16) * 1000;
                }
                else
                {
                    ScanSession pdata = GetPrinterData((consumable[AuditField.ConsumableType]).ToString());
                    if (pdata != null)
                    {
                        color = pdata.Limit;
                    }
                    else
                    {
                        this.EventLogger.Log(LogLevel.INFO, "Unable to retrieve PrinterData from Map: " + (consumable[AuditField.ConsumableType]).ToString() + " " + value);
                        color = EmbeddedData.ReadInt32(9899);
                    }
                }
            }
            catch (Exception)
            {
                this.EventLogger.Log(LogLevel.ERROR, "Unable to recognize Colorant");
                color = EmbeddedData.ReadInt32(9907);
            }

            return color;
        }

        /// <summary>
        /// Reorders positions 0,1,2 to 1,2,0 and maps each character through UnHexValue. Input
        /// shorter than three characters throws IndexOutOfRangeException.
        /// </summary>
        private string RearrangeHexDigits(string Hex)
        {
            StringBuilder buff = new StringBuilder();
            char[] input = Hex.ToCharArray();

            buff.Append(UnHexValue(input[1].ToString()));
            buff.Append(UnHexValue(input[2].ToString()));
            buff.Append(UnHexValue(input[0].ToString()));

            return buff.ToString();
        }

        /// <summary>
        /// Throws for any character not in the map, and LookUpColorant turns that into its fallback
        /// colorant.
        /// </summary>
        private String UnHexValue(String value)
        {
            if (map.ContainsKey(value))
            {
                return map[value];
            }

            throw new Exception("Colorant value: " + (value != null ? value : EncodedStrings.DecodeString(3356)));
        }

        /// <summary>
        /// Eight pairs, each added in both directions so that lookup works either way.
        /// Dictionary.Add would throw on a repeated key.
        /// </summary>
        private Dictionary<string, string> InitHpMap()
        {
            Dictionary<string, string> m = new Dictionary<string, string>();
            m.Add(EncodedStrings.DecodeString(26559), EncodedStrings.DecodeString(27920));
            m.Add(EncodedStrings.DecodeString(27361), EncodedStrings.DecodeString(28002));
            m.Add(EncodedStrings.DecodeString(27385), EncodedStrings.DecodeString(30899));
            m.Add(EncodedStrings.DecodeString(24156), EncodedStrings.DecodeString(30902));
            m.Add(EncodedStrings.DecodeString(24159), EncodedStrings.DecodeString(30905));
            m.Add(EncodedStrings.DecodeString(27772), EncodedStrings.DecodeString(30908));
            m.Add(EncodedStrings.DecodeString(27875), EncodedStrings.DecodeString(30911));
            m.Add(EncodedStrings.DecodeString(30914), EncodedStrings.DecodeString(30917));
            m.Add(EncodedStrings.DecodeString(27920), EncodedStrings.DecodeString(26559));
            m.Add(EncodedStrings.DecodeString(28002), EncodedStrings.DecodeString(27361));
            m.Add(EncodedStrings.DecodeString(30899), EncodedStrings.DecodeString(27385));
            m.Add(EncodedStrings.DecodeString(30902), EncodedStrings.DecodeString(24156));
            m.Add(EncodedStrings.DecodeString(30905), EncodedStrings.DecodeString(24159));
            m.Add(EncodedStrings.DecodeString(30908), EncodedStrings.DecodeString(27772));
            m.Add(EncodedStrings.DecodeString(30911), EncodedStrings.DecodeString(27875));
            m.Add(EncodedStrings.DecodeString(30917), EncodedStrings.DecodeString(30914));
            return m;
        }

        /// <summary>
        /// Parses an embedded CSV resource named from ScanSettingsName. A missing resource gives a
        /// null stream, StreamReader throws, and the catch leaves the map empty.
        /// </summary>
        private Dictionary<string, ScanSession> InitPrinterMap()
        {
            Dictionary<string, ScanSession> pm = new Dictionary<string, ScanSession>();

            try
            {
                Stream txt = typeof(PrinterAuditHelpers).Assembly.GetManifestResourceStream(typeof(PrinterAuditHelpers), PrinterAuditHelpers.ScanSettingsName + EncodedStrings.DecodeString(30920));
                using (StreamReader sr = new StreamReader(txt))
                {
                    // Column layout: 0 is the consumable type, 1 the max capacity, 2 the cartridge
                    // ID and 3 the colorant ID.
                    int CONSUMABLE_TYPE = 0;
                    int CARTRIDGE_ID = 2;
                    int MAX_CAPACITY = 1;
                    int COLORANT_ID = 3;

                    String line;

                    //discard the label line
                    line = sr.ReadLine();

                    //parse the HP cartridges list
                    while ((line = sr.ReadLine()) != null)
                    {
                        try
                        {
                            String[] readText = line.Split(',');

                            // Rows whose field count differs from the embedded expected count are
                            // skipped silently.
                            if (readText != null && readText.Length == EmbeddedData.ReadInt32(9979))
                            {

                                String cartridgeID = readText[CARTRIDGE_ID];
                                String consumableType = readText[CONSUMABLE_TYPE];
                                String maxCapacityStr = readText[MAX_CAPACITY];
                                String colorantIDStr = readText[COLORANT_ID];

                                if (!String.IsNullOrEmpty(cartridgeID) && !String.IsNullOrEmpty(consumableType) &&
                                    !String.IsNullOrEmpty(maxCapacityStr) && !String.IsNullOrEmpty(colorantIDStr))
                                {
                                    int maxCapacity = 0;
                                    int colorantId = 0;
                                    // Capacity and colorant must both exceed embedded minimums.
                                    // int.Parse failures go to the per-line catch.
                                    if ((maxCapacity = int.Parse(maxCapacityStr)) > EmbeddedData.ReadInt32(9991))
                                    {
                                        if ((colorantId = int.Parse(colorantIDStr)) > EmbeddedData.ReadInt32(9995))
                                        {
                                            ScanSession pdata = null;
                                            // The first row for a cartridge ID defines its
                                            // capacity and colorant.
                                            if (!pm.ContainsKey(cartridgeID))
                                            {
                                                pdata = new ScanSession(new List<string> { consumableType }, maxCapacity, colorantId);
                                                pm[cartridgeID] = pdata;
                                            }
                                            else
                                            {
                                                pdata = pm[cartridgeID];
                                                // A later row with the same capacity and colorant
                                                // only adds its type name, so one cartridge can
                                                // serve several consumable types.
                                                if (pdata.Offset == maxCapacity && pdata.Limit == colorantId)
                                                {
                                                    pdata.Names.Add(consumableType);
                                                }
                                                else
                                                {
                                                    // A conflicting row is logged and dropped, so the
                                                    // first row's values are kept.
                                                    this.EventLogger.Log(LogLevel.INFO, string.Format("PrinterMap inconsistency detected for: {0}"
                                                        + " MaxCapacity database: {1} new: {2} Colorant database: "
                                                        + "{3} new: {4}", cartridgeID, pdata.Offset, maxCapacity, pdata.Limit, colorantId));
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A bad line is logged and skipped without stopping the parse.
                            this.EventLogger.Log(LogLevel.ERROR, "Problem getting printer map value from: " + line + ". " + ex.ToString());
                        }
                    }
                }
            }
            catch (Exception e)
            {
                this.EventLogger.Log(LogLevel.ERROR, "Problem getting printer map: " + e.ToString());
            }

            return pm;
        }
    }
}
