/*
 * Captures a printer status snapshot from PrinterAuditData and reports whether anything was
 * captured. LoadDeviceStatus sets the date and passes itself and the data to
 * BriroVanData.CopyAuditFields. It then decodes the PrinterErrorStates field separately, turning a
 * base64 string into a bit mask through ToBinaryString and ParseErrorStates.
 */
using System;
using System.Xml.Serialization;
using IXMEBEX.Fallback.Onsite.Common.ScanData;

namespace BriroVan.Engine.Data
{
    [Serializable]
    public class ZENVIVIADeviceStatus
    {
        #region Fields (7)

        public string ConsoleMessage;
        public int PrinterErrorStates;
        public int PrinterStatus;
        public int AlertAllEvents;
        public int AlertCriticalEvents;
        public DateTime AlertSysUpTime;
        public DateTime Date = DateTime.UtcNow;

        #endregion Fields

        #region Constructors (1)

        public ZENVIVIADeviceStatus() { }

        #endregion Constructors

        #region Properties (1)

        /// <summary>
        /// Read-only view of the integer mask as the PrinterErrorStates enum; XmlIgnore keeps it
        /// out of XML output.
        /// </summary>
        [XmlIgnore]
        public PrinterErrorStates PrinterErrorsDecoded
        {
            get { return (PrinterErrorStates) PrinterErrorStates; }
        }

        #endregion Properties

        #region Methods (3)

        internal bool LoadDeviceStatus(IXMEBEX.Fallback.Onsite.Common.ScanData.PrinterAuditData data, DateTime date)
        {
            Date = date;

            BriroVanData.CopyAuditFields(this, data);

            if (data.HasData(AuditField.PrinterErrorStates))
                if(data[AuditField.PrinterErrorStates] != null)
                    if (!String.IsNullOrEmpty(data[AuditField.PrinterErrorStates].ToString()))
                        this.PrinterErrorStates = ParseErrorStates(data[AuditField.PrinterErrorStates].ToString());


            // Returns false only when every numeric field is 0, the uptime is MinValue and the
            // console message is empty, meaning the record carried no status.
            if (PrinterErrorStates == 0 && PrinterStatus == 0 && AlertAllEvents == 0 && AlertCriticalEvents == 0)
                if (AlertSysUpTime == DateTime.MinValue)
                    if (String.IsNullOrEmpty(ConsoleMessage))
                        return false;

            return true;
        }

        static int ParseErrorStates(string errorStateBase64)
        {
            int errorStates = 0;

            string errorStatesBin = ToBinaryString(errorStateBase64);

            // Character i of the string sets bit i, so the leftmost character is the lowest bit.
            for (int i = 0; i < errorStatesBin.Length; i++)
            {
                if (errorStatesBin[i] == '1')
                    errorStates = errorStates + (int)Math.Pow(2, i);
            }

            return errorStates;
        }

        static string ToBinaryString(string encodedArray)
        {
            string binarystring = string.Empty;
            Byte[] encDataByte = Convert.FromBase64String(encodedArray);         //Decoding base64 to Byte[]
            // On little-endian machines the byte order is reversed before conversion. For bytes
            // 0x80 0x01 the string becomes 00000001 followed by 10000000, so ParseErrorStates sets
            // bits 7 and 8, giving 384.
            if (BitConverter.IsLittleEndian)
                Array.Reverse(encDataByte);

            foreach (Byte b in encDataByte)
            {
                string sByteBinary = Convert.ToString(b, 2);
                sByteBinary = sByteBinary.PadLeft(8, '0');
                binarystring = binarystring + sByteBinary;
            }

            // Only the first 16 characters are kept, which covers two bytes after any reversal.
            if (binarystring.Length > 16)
                binarystring = binarystring.Substring(0, 16);

            return binarystring;
        }


        #endregion Methods
    }
}
