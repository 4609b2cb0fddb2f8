/*
 * Holds one cartridge's readings as plain settable values: an id, the consumable level and
 * capacities, starting and current level percentages, starting and current page totals, a rate, a
 * phase and a removable flag. The class does no calculation of its own. Its three reflection
 * helpers turn whatever public properties the runtime object has into pipe-separated text. They
 * cover names only, values only, or "name: value" pairs.
 */
using System;

namespace Zenvivia.Printing.PrinterProcessors.StuffedCartridges
{
    [Serializable]
    public class StuffedCartridge
    {
        #region Private Fields
        private string uniqueId;
        private int consumableLevel;
        private int maxCapacity;
        private int sccMaxCapacity;
        private double initialLevelPercentage;
        /// <summary>
        /// The Initial* fields and their current counterparts are independent; nothing here derives
        /// one from the other, so callers must set both.
        /// </summary>
        private double levelPercentage = 0;
        private double initialSccLevelPercentage = 0;
        private double sccLevelPercentage = 0;
        private int initialPageCountTotal;
        private int pageCountTotal = 0;
        private double rate;
        private int phase;
        private bool isRemovable;
        #endregion

        #region Constructors
        /// <summary>
        /// Leaves every field at its default or initializer (zero, false or null), so a cartridge
        /// built here reports nothing until its setters are called.
        /// </summary>
        public StuffedCartridge()
        {
        }
        #endregion

        #region Accessors
        public string UniqueId
        {
            get { return uniqueId; }
            set { uniqueId = value; }
        }
        public int ConsumableLevel
        {
            get { return consumableLevel; }
            set { consumableLevel = value; }
        }
        public int MaxCapacity
        {
            get { return maxCapacity; }
            set { maxCapacity = value; }
        }
        public int SccMaxCapacity
        {
            get { return sccMaxCapacity; }
            set { sccMaxCapacity = value; }
        }
        public double InitialLevelPercentage
        {
            get { return initialLevelPercentage; }
            set { initialLevelPercentage = value; }
        }
        public double LevelPercentage
        {
            get { return levelPercentage; }
            set { levelPercentage = value; }
        }
        public double InitialSccLevelPercentage
        {
            get { return initialSccLevelPercentage; }
            set { initialSccLevelPercentage = value; }
        }
        public double SccLevelPercentage
        {
            get { return sccLevelPercentage; }
            set { sccLevelPercentage = value; }
        }
        public int InitialPageCountTotal
        {
            get { return initialPageCountTotal; }
            set { initialPageCountTotal = value; }
        }
        public int PageCountTotal
        {
            get { return pageCountTotal; }
            set { pageCountTotal = value; }
        }
        public double Rate
        {
            get { return rate; }
            set { rate = value; }
        }
        public int Phase
        {
            get { return phase; }
            set { phase = value; }
        }
        public bool IsRemovable
        {
            get { return isRemovable; }
            set { isRemovable = value; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Walks the same GetType().GetProperties() list as JoinPropertyNames. A names line and a
        /// values line built from one object therefore pair up by position. Subclass properties are
        /// included because GetType() returns the runtime type.
        /// </summary>
        public string JoinPropertyValues()
        {
            string result = "";
            foreach (System.Reflection.PropertyInfo prop in GetType().GetProperties())
            {
                // Concatenating a null property yields an empty field, so an unset UniqueId shows
                // as a bare "|". Numbers and booleans are formatted with ToString, giving text
                // such as "True".
                result = result + prop.GetValue(this, null) + "|";
            }
            return result;
        }

        /// <summary>
        /// Produces text such as "UniqueId: A|ConsumableLevel: 40|"; every entry, the last
        /// included, ends with "|".
        /// </summary>
        public string JoinPropertyNameValuePairs()
        {
            string result = "";
            foreach (System.Reflection.PropertyInfo prop in GetType().GetProperties())
            {
                result = result + prop.Name + ": " + prop.GetValue(this, null) + "|";
            }
            return result;
        }

        public string JoinPropertyNames()
        {
            string result = "";
            foreach (System.Reflection.PropertyInfo prop in GetType().GetProperties())
            {
                // The trailing "|" after the final name matches the one JoinPropertyValues adds,
                // so both lines split into the same number of fields.
                result = result + prop.Name + "|";
            }
            return result;
        }
        #endregion
    }
}
