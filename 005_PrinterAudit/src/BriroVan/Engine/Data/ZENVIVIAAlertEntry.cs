/*
 * Copies one printer alert from a PrinterAuditData record into a serializable set of public
 * fields. LoadAlertData holds all the logic. It stamps the supplied date, then reads each
 * AuditField only when HasData reports it and the value is non-null. Enum fields fall back to a
 * fixed default when the value is missing or not a defined member. The integer, text and time
 * fields instead keep whatever they held before, so reloading a reused instance can mix old and
 * new values.
 */
using System;
using System.Xml.Serialization;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace BriroVan.Engine.Data
{
    [Serializable]
    public class ZENVIVIAAlertEntry
    {
        #region Fields (10)

        public DateTime AlertTime;
        public int AlertIndex;
        public DeviceAlertSeverityLevels AlertSeverityLevel;
        public DeviceAlertTrainingLevels AlertTrainingLevel;
        public DeviceAlertGroups AlertGroup;
        public int AlertGroupIndex;
        public int AlertLocation;
        public DeviceAlertCodes AlertCode;
        public string AlertDescription;
        /// <summary>
        /// Defaults to the UTC creation time; LoadAlertData replaces it with its date argument.
        /// </summary>
        public DateTime Date = DateTime.UtcNow;

        #endregion Fields

        #region Constructors (1)

        public ZENVIVIAAlertEntry() { }


        #endregion Constructors

        #region Methods (1 methods)


        internal void LoadAlertData(IXMEBEX.Fallback.Onsite.Common.ScanData.PrinterAuditData data, DateTime date)
        {
            Date = date;

            // Enum.IsDefined rejects numbers outside the enum, so a raw value such as 999 yields
            // Unspecified rather than an unnamed severity.
            if (data.HasData(AuditField.AlertSeverityLevel) && (data[AuditField.AlertSeverityLevel] != null)  && (Enum.IsDefined(typeof(DeviceAlertSeverityLevels), data[AuditField.AlertSeverityLevel])) )
                AlertSeverityLevel = (DeviceAlertSeverityLevels) data[AuditField.AlertSeverityLevel];
            else
                AlertSeverityLevel = DeviceAlertSeverityLevels.Unspecified;

            if (data.HasData(AuditField.AlertTrainingLevel) && (data[AuditField.AlertTrainingLevel] != null) && (Enum.IsDefined(typeof(DeviceAlertTrainingLevels), data[AuditField.AlertTrainingLevel])) )
                AlertTrainingLevel = ( DeviceAlertTrainingLevels ) data[AuditField.AlertTrainingLevel];
            else
                AlertTrainingLevel = DeviceAlertTrainingLevels.Unknown;

            if (data.HasData(AuditField.AlertGroup) && (data[AuditField.AlertGroup] != null) && (Enum.IsDefined(typeof(DeviceAlertGroups), data[AuditField.AlertGroup])) )
                AlertGroup = (DeviceAlertGroups) data[AuditField.AlertGroup];
            else
                AlertGroup = DeviceAlertGroups.None;

            if (data.HasData(AuditField.AlertCode) && (data[AuditField.AlertCode] != null) && (Enum.IsDefined(typeof(DeviceAlertCodes), data[AuditField.AlertCode])) )
                AlertCode = (DeviceAlertCodes) data[AuditField.AlertCode];
            else
                AlertCode = DeviceAlertCodes.None;

            // There is no else branch, so a missing index leaves the field unchanged, which is 0
            // on a fresh instance. The stored object must be a boxed int for the unboxing cast to
            // succeed.
            if (data.HasData(AuditField.AlertIndex))
                if (data[AuditField.AlertIndex] != null)
                    AlertIndex = (int) data[AuditField.AlertIndex];

            if (data.HasData(AuditField.AlertGroupIndex))
                if (data[AuditField.AlertGroupIndex] != null)
                    AlertGroupIndex = (int) data[AuditField.AlertGroupIndex];

            if (data.HasData(AuditField.AlertLocation))
                if (data[AuditField.AlertLocation] != null)
                    AlertLocation = (int) data[AuditField.AlertLocation];

            if (data.HasData(AuditField.AlertDescription))
                if (data[AuditField.AlertDescription] != null)
                    AlertDescription = data[AuditField.AlertDescription].ToString();

            // DateTime.MinValue counts as "no time reported" and never overwrites AlertTime.
            if (data.HasData(AuditField.AlertTime))
                if (data[AuditField.AlertTime] != null)
                    if ((DateTime) data[AuditField.AlertTime] != DateTime.MinValue)
                        AlertTime = (DateTime) data[AuditField.AlertTime];


        }

        #endregion Methods
    }
}
