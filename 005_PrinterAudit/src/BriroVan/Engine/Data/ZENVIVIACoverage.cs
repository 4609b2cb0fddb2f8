/*
 * Holds one named coverage reading with its value and date. The value constructor also stores the
 * name's integer value as CoverageID, so a name whose enum value is 3 gives CoverageID 3.
 */
using System;
using System.Xml.Serialization;

namespace BriroVan.Engine.Data
{
    [Serializable]
    public class ZENVIVIACoverage
    {
        #region Constructors (2)

        public ZENVIVIACoverage() { }

        public ZENVIVIACoverage(DateTime dt, ZENVIVIACoverageNames name, double value)
        {
            Date = dt;
            Name = name;
            CoverageID = (int) name;
            Value = value;
        }

        #endregion Constructors

        #region Properties (4)

        public ZENVIVIACoverageNames Name;
        public int CoverageID;
        public double Value;
        public DateTime Date = DateTime.MinValue;

        #endregion Properties
    }
}
