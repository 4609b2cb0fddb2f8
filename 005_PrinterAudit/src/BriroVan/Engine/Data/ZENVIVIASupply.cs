/*
 * Builds one consumable entry from PrinterAuditData. LoadSupplyData stamps the date and hands
 * itself and the data to BriroVanData.CopyAuditFields. It then maps ConsumableType, falling back
 * to Unknown when the value is missing or undefined. Finally it derives a fill percentage from the
 * level and the capacity.
 */
using System;
using System.Xml.Serialization;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace BriroVan.Engine.Data
{
    [Serializable]
    public class ZENVIVIASupply
    {
        #region Fields (15)

        public int ConsumableIndex = 0;
        public ConsumableTypes ConsumableType;
        public string ConsumableName;
        public int ConsumableMaxCapacity;
        public int ConsumableLevel;
        /// <summary>
        /// Zero doubles as "not yet set": LoadSupplyData only derives the percentage while this is
        /// still 0.0.
        /// </summary>
        public double ConsumableLevelPercentage = 0.0d; // derived
        public string ConsumableColorant;
        public string ConsumableSerialNumber;

        public string CartridgeManufacturer;
        public string CartridgeManufacturingDate;
        public string CartridgeProductNumber;
        public string CartridgeStatus;
        public string CartridgeInstallDate;
        public string CartridgePrintedPages;

        public DateTime Date = DateTime.UtcNow;


        #endregion Fields

        #region Constructors (1)

        public ZENVIVIASupply() { }


        #endregion Constructors

        #region Methods (1 methods)


        internal void LoadSupplyData(IXMEBEX.Fallback.Onsite.Common.ScanData.PrinterAuditData data, DateTime date)
        {
            Date = date;

            BriroVanData.CopyAuditFields(this, data);

            if (data.HasData(AuditField.ConsumableType) && (data[AuditField.ConsumableType] != null) && (Enum.IsDefined(typeof(ConsumableTypes), data[AuditField.ConsumableType])) )
                ConsumableType = (ConsumableTypes) data[AuditField.ConsumableType];
            else
                ConsumableType = ConsumableTypes.Unknown;

            // Level 30 of capacity 120 gives 25.0. Level 150 of capacity 100 gives 150, which is
            // out of range, so it becomes 50.0. A negative level leaves the percentage at 0.0.
            if (ConsumableLevelPercentage == 0.0d)
                if (ConsumableLevel >= 0)
                {
                    // A capacity of 0 or less cannot be divided by, so the level alone decides. A
                    // level of 0 keeps 0.0, and any other level leaves the percentage untouched.
                    if (this.ConsumableMaxCapacity > 0)
                    {
                        ConsumableLevelPercentage = (Convert.ToDouble(ConsumableLevel) * 100.00d / Convert.ToDouble(ConsumableMaxCapacity));

                        //Sanity check 
                        if ((ConsumableLevelPercentage < 0.0d) || (ConsumableLevelPercentage > 100.00d))
                            ConsumableLevelPercentage = 50.00d; // if level is out of scale, we set to middle of scale
                    }
                    else
                    {
                        //also take in the case where our level is 0 but we can not get a max capacity to calc the level percentage

                        if (ConsumableLevel == 0)
                            ConsumableLevelPercentage = 0.00d;
                    }
                }

        }

        #endregion Methods
    }
}
