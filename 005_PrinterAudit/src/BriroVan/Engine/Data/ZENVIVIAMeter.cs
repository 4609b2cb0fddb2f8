/*
 * Holds one named meter reading with its value and date. The value constructor copies the name's
 * integer value into MeterID, so MeterID matches Name when the object is built through it.
 */
using System;
using System.Xml.Serialization;

namespace BriroVan.Engine.Data
{
    [Serializable]
    public class ZENVIVIAMeter
    {
        #region Constructors (2)

        public ZENVIVIAMeter() { }

        public ZENVIVIAMeter(DateTime dt, ZENVIVIAMeterNames name, double value)
        {
            Date = dt;
            Name = name;
            MeterID = (int)name;
            Value = value;
        }

        #endregion Constructors

        #region Properties (4)

        public ZENVIVIAMeterNames Name;
        public int MeterID;
        public double Value;
        public DateTime Date = DateTime.MinValue;

        #endregion Properties
    }
}
