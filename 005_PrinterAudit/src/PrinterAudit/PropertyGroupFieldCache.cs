/*
 * Gives shared, lazily built access to the audit fields that belong to each PropertyGroup.
 * Whenever the static dictionary is empty, the getter fills it under a lock through
 * InitializePropertyGroupFields. It then returns that same dictionary instance to every caller
 * outside the lock.
 */
using System.Collections.Generic;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using BriroVan.Engine;

namespace PrinterAudit
{
    internal sealed partial class PropertyGroupFieldCache
    {
        private static Dictionary<PropertyGroup, AuditField[]> propertyGroupFields = new Dictionary<PropertyGroup, AuditField[]>();
        private static readonly object syncRoot = new object();

        internal static Dictionary<PropertyGroup, AuditField[]> AuditFieldsByGroup
        {
            get
            {
                lock (syncRoot)
                {
                    if (propertyGroupFields.Count == 0)
                    {
                        InitializePropertyGroupFields();
                    }
                }
                return propertyGroupFields;
            }
        }
    }
}
