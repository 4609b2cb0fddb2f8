/*
 * Holds a fixed tree of SNMP object identifiers as public static readonly fields inside nested
 * static classes, and the nesting mirrors the identifier hierarchy so call sites can write paths
 * such as mgmt.mib2.system.sysName. Enumerate walks that tree by reflection and yields every
 * identifier with its dotted class path, so a field added anywhere in the nesting shows up there
 * with no registration step. DecodeReportOid compares an identifier by equality against eight of
 * these fields and returns the matching field's name, or null when none match. No state is kept
 * beyond these readonly fields.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Lextm.SharpSnmpLib;


namespace IXMEBEX.Edge.Common.Communication
{
    public static class MibBase
    {
        /// <summary>
        /// Declared directly on MibBase, so Enumerate reports it under the bare name
        /// "privateEnterprise" with no prefix; no other field or method in this class refers to it.
        /// </summary>
        public static readonly ObjectIdentifier privateEnterprise = new ObjectIdentifier(
                new uint[] { 1, 3, 6, 1, 4, 1 });

        /// <summary>
        /// Starts the walk at MibBase itself with an empty prefix, so top-level fields get plain
        /// names and nested ones get dotted paths such as "mgmt.mib2.system.sysDescr". The result
        /// is lazy: reflection runs only as the sequence is iterated, and each new iteration starts
        /// the walk over.
        /// </summary>
        public static IEnumerable<KeyValuePair<string, ObjectIdentifier>> Enumerate()
        {
            return _Enumerate(String.Empty, typeof(MibBase));
        }

        /// <summary>
        /// Recursive worker: it yields the identifier fields declared on baseType first, then
        /// descends into each public nested type with the prefix extended by that type's name and a
        /// dot. Recursion depth equals the class nesting below, which is finite.
        /// </summary>
        private static IEnumerable<KeyValuePair<string, ObjectIdentifier>> _Enumerate(string prefix, Type baseType)
        {
            // Only public static fields are read, which GetValue(null) below requires, since there
            // is no instance to read an instance field from.
            FieldInfo[] fis = baseType.GetFields(
                BindingFlags.Public | BindingFlags.Static);
            foreach (FieldInfo fi in fis)
            {
                // The as-cast turns a public static field of any other type into null instead of
                // throwing, and the null check below then skips it; a field that holds null is
                // skipped the same way.
                ObjectIdentifier oid = fi.GetValue(null) as ObjectIdentifier;
                if (oid != null)
                    yield return new KeyValuePair<string, ObjectIdentifier>(
                        prefix + fi.Name, oid);
            }
            // Every nested class is visited even when it declares no fields itself, as snmpv2,
            // mgmt and mib2 only contain further classes, so deeper fields are still reached.
            Type[] bts = baseType.GetNestedTypes(
                BindingFlags.Public | BindingFlags.Static);
            foreach (Type bt in bts)
            {
                // Example trace: visiting mgmt with prefix "" recurses with "mgmt.", then
                // "mgmt.mib2.", then "mgmt.mib2.system.", where the sysName field is yielded as
                // "mgmt.mib2.system.sysName".
                foreach (KeyValuePair<string, ObjectIdentifier> id
                    in _Enumerate(prefix + bt.Name + ".", bt))
                {
                    // Each result of the inner call is passed up one at a time, so a deeply nested
                    // field travels through one iterator per nesting level before reaching the
                    // caller.
                    yield return id;
                }
            }
        }

        // ---------------------------------------------
        //  iso(1).org(3).dod(6).internet(1)
        // ---------------------------------------------

        public static class snmpv2
        {
            /*
             * SNMPv2 module related OIDs
             */
            public static class snmpModules
            {
                /// <summary>
                /// Checks the two snmpTargetObjects fields and then the six usmStats fields in turn
                /// with ObjectIdentifier.Equals and returns the name of the first match. Example:
                /// an identifier 1.3.6.1.6.3.15.1.1.2.0 equals usmStatsNotInTimeWindows and yields
                /// "usmStatsNotInTimeWindows". The returned strings are literals, so renaming a
                /// field does not change the text returned.
                /// </summary>
                public static string DecodeReportOid(ObjectIdentifier oid)
                {
                    // Handled first because every comparison below calls Equals on oid itself,
                    // which would throw on a null reference.
                    if (oid == null) return null;
                    if (oid.Equals(snmpTargetMIB.snmpTargetObjects.snmpUnavailableContexts)) return "snmpUnavailableContexts";
                    if (oid.Equals(snmpTargetMIB.snmpTargetObjects.snmpUnknownContexts)) return "snmpUnknownContexts";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsUnsupportedSecLevels)) return "usmStatsUnsupportedSecLevels";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsNotInTimeWindows)) return "usmStatsNotInTimeWindows";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsUnknownUserNames)) return "usmStatsUnknownUserNames";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsUnknownEngineIDs)) return "usmStatsUnknownEngineIDs";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsWrongDigests)) return "usmStatsWrongDigests";
                    if (oid.Equals(snmpUsmMIB.usmMIBObjects.usmStats.usmStatsDecryptionErrors)) return "usmStatsDecryptionErrors";
                    // Reached for any identifier outside the eight fields, including one from the
                    // same subtrees that lacks the trailing 0 component; callers must treat null
                    // as unrecognised.
                    return null;
                }

                public static class snmpTargetMIB
                {
                    public static class snmpTargetObjects
                    {
                        /// <summary>
                        /// Both identifiers end in a 0 instance component, so they equal the exact
                        /// instance identifier rather than the object definition; an identifier
                        /// without that trailing 0 does not match in DecodeReportOid.
                        /// </summary>
                        public static readonly ObjectIdentifier snmpUnavailableContexts = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 6, 3, 12, 1, 4, 0 });
                        public static readonly ObjectIdentifier snmpUnknownContexts = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 6, 3, 12, 1, 5, 0 });
                    }
                }

                public static class snmpUsmMIB
                {
                    public static class usmMIBObjects
                    {
                        public static class usmStats
                        {
                            /// <summary>
                            /// The six usmStats fields differ only in their second-to-last
                            /// component, 1 through 6, and each keeps the trailing 0 that exact
                            /// matching in DecodeReportOid depends on.
                            /// </summary>
                            public static readonly ObjectIdentifier usmStatsUnsupportedSecLevels = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 1, 0 });
                            public static readonly ObjectIdentifier usmStatsNotInTimeWindows = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 2, 0 });
                            public static readonly ObjectIdentifier usmStatsUnknownUserNames = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 3, 0 });
                            public static readonly ObjectIdentifier usmStatsUnknownEngineIDs = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 4, 0 });
                            public static readonly ObjectIdentifier usmStatsWrongDigests = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 5, 0 });
                            public static readonly ObjectIdentifier usmStatsDecryptionErrors = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 6, 3, 15, 1, 1, 6, 0 });
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Container level only: its identifiers sit in the classes nested below, which Enumerate
        /// reports under names beginning "mgmt.mib2.".
        /// </summary>
        public static class mgmt
        {
            public static class mib2
            {
                /*
               * RFC 1213 - MIB-II.
               */
                public static class system
                {
                    /// <summary>
                    /// All four are scalar instances ending in 0, so a get request on one of them
                    /// names the value itself and needs no further index.
                    /// </summary>
                    public static readonly ObjectIdentifier sysDescr = new ObjectIdentifier(
                        new uint[] { 1, 3, 6, 1, 2, 1, 1, 1, 0 });
                    public static readonly ObjectIdentifier sysObjectId = new ObjectIdentifier(
                        new uint[] { 1, 3, 6, 1, 2, 1, 1, 2, 0 });
                    public static readonly ObjectIdentifier sysUptime = new ObjectIdentifier(
                        new uint[] { 1, 3, 6, 1, 2, 1, 1, 3, 0 });
                    public static readonly ObjectIdentifier sysName = new ObjectIdentifier(
                        new uint[] { 1, 3, 6, 1, 2, 1, 1, 5, 0 });
                }

                /*
                * Printer MIB.
                */
                public static class printmib
                {
                    /*
                    * General Printer Management Group.
                    */
                    public static class prtGeneralEntry
                    {
                        /// <summary>
                        /// Printer identifiers in this class end in a fixed row index of 1, or two
                        /// components 1.1 for the marker entries, except prtInputName and
                        /// prtInputDescription; each indexed one addresses that single row, and
                        /// other rows need a different suffix or a get-next walk from the column.
                        /// </summary>
                        public static readonly ObjectIdentifier prtGeneralCurrentLocalization = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 5, 1, 1, 2, 1 });
                        public static readonly ObjectIdentifier prtGeneralPrinterName = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 5, 1, 1, 16, 1 });
                    }

                    /*
                    * Localization Management Group.
                    */
                    public static class prtLocalizationEntry
                    {
                        public static readonly ObjectIdentifier prtLocalizationLanguage = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 7, 1, 1, 2, 1 });
                        public static readonly ObjectIdentifier prtLocalizationCountry = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 7, 1, 1, 3, 1 });
                        public static readonly ObjectIdentifier prtLocalizationCharacterSet = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 7, 1, 1, 4, 1 });
                    }

                    /*
                    * Input Management Group.
                    */
                    public static class prtInputEntry
                    {
                        /// <summary>
                        /// These two stop at the column and carry no row index, so they name no
                        /// instance on their own and fit a get-next request that steps into the
                        /// first row.
                        /// </summary>
                        public static readonly ObjectIdentifier prtInputName = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 8, 2, 1, 13 });
                        public static readonly ObjectIdentifier prtInputDescription = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 8, 2, 1, 18 });
                    }

                    /*
                    * Marker Management Group.
                    */
                    public static class prtMarkerEntry
                    {
                        /// <summary>
                        /// Marker identifiers carry two trailing index components, 1.1, rather than
                        /// the single 1 used by most other printer groups here.
                        /// </summary>
                        public static readonly ObjectIdentifier prtMarkerCounterUnit = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 10, 2, 1, 3, 1, 1 });
                        public static readonly ObjectIdentifier prtMarkerLifeCount = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 10, 2, 1, 4, 1, 1 });
                        public static readonly ObjectIdentifier prtMarkerProcessColorants = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 10, 2, 1, 6, 1, 1 });
                    }

                    /*
                    * Marker Supplies Management Group.
                    */
                    public static class prtMarkerSuppliesEntry
                    {
                        public static readonly ObjectIdentifier prtMarkerSuppliesColorantIndex = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 3, 1 });
                        public static readonly ObjectIdentifier prtMarkerSuppliesClass = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 4, 1 });
                        public static readonly ObjectIdentifier prtMarkerSuppliesType = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 5, 1 });
                        public static readonly ObjectIdentifier prtMarkerSuppliesDescription = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 6, 1 });
                        public static readonly ObjectIdentifier prtMarkerSuppliesMaxCapacity = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 8, 1 });
                        public static readonly ObjectIdentifier prtMarkerSuppliesLevel = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 11, 1, 1, 9, 1 });
                    }

                    /*
                    * Marker Colorant Management Group.
                    */
                    public static class prtMarkerColorantEntry
                    {
                        public static readonly ObjectIdentifier prtMarkerColorantValue = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 12, 1, 1, 4, 1 });
                    }

                    /*
                    * Media Path Management Group.
                    */
                    public static class prtMediaPathEntry
                    {
                        public static readonly ObjectIdentifier prtMediaPathType = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 13, 4, 1, 9, 1 });
                    }

                    /*
                    * Console Management Group.
                    */
                    public static class prtConsoleDisplayBufferEntry
                    {
                        public static readonly ObjectIdentifier prtConsoleDisplayBufferText = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 16, 5, 1, 2, 1 });
                    }

                    /*
                    * Alerts Management Group.
                    */
                    public static class prtAlertEntry
                    {
                        /// <summary>
                        /// Every alert column is fixed to row 1, so these read a single alert entry
                        /// rather than walking the whole alert table.
                        /// </summary>
                        public static readonly ObjectIdentifier prtAlertSeverityLevel = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 2, 1 });
                        public static readonly ObjectIdentifier prtAlertGroup = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 4, 1 });
                        public static readonly ObjectIdentifier prtAlertGroupIndex = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 5, 1 });
                        public static readonly ObjectIdentifier prtAlertLocation = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 6, 1 });
                        public static readonly ObjectIdentifier prtAlertCode = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 7, 1 });
                        public static readonly ObjectIdentifier prtAlertDescription = new ObjectIdentifier(
                            new uint[] { 1, 3, 6, 1, 2, 1, 43, 18, 1, 1, 8, 1 });
                    }
                }

                public static class interfaces
                {
                    public static class ifTable
                    {
                        public static class ifEntry
                        {
                            /// <summary>
                            /// Like the input entries, this stops at the column with no interface
                            /// index, so it suits a get-next request over the interfaces rather
                            /// than a direct get.
                            /// </summary>
                            public static readonly ObjectIdentifier ifPhysAddress = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 2, 1, 2, 2, 1, 6 });
                        }
                    }
                }

                public static class host
                {
                    /*
                    * Host Resources MIB.
                    */
                    public static class hrDevice
                    {
                        /*
                        * Device Types.
                        */
                        public static class hrDeviceTypes
                        {
                            /// <summary>
                            /// Unlike the other fields, this is not an object to request but a
                            /// value to compare: it is the device type identifier that hrDeviceType
                            /// returns for a printer.
                            /// </summary>
                            public static readonly ObjectIdentifier hrDevicePrinter = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 1, 5 });
                        }

                        /*
                        * Printer Table.
                        */
                        public static class hrPrinterEntry
                        {
                            /// <summary>
                            /// Indexed by device row 1, the same row the hrDeviceEntry fields below
                            /// address, so reads through both describe one device entry.
                            /// </summary>
                            public static readonly ObjectIdentifier hrPrinterDetectedErrorState = new ObjectIdentifier(
                                new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 5, 1, 2, 1 });
                        }

                        /*
                        * Device Table.
                        */
                        public static class hrDeviceTable
                        {
                            public static class hrDeviceEntry
                            {
                                /// <summary>
                                /// All four columns are fixed to device row 1, matching
                                /// hrPrinterDetectedErrorState above.
                                /// </summary>
                                public static readonly ObjectIdentifier hrDeviceType = new ObjectIdentifier(
                                    new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 2, 1, 2, 1 });
                                public static readonly ObjectIdentifier hrDeviceDescr = new ObjectIdentifier(
                                    new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 2, 1, 3, 1 });
                                public static readonly ObjectIdentifier hrDeviceId = new ObjectIdentifier(
                                    new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 2, 1, 4, 1 });
                                public static readonly ObjectIdentifier hrDeviceStatus = new ObjectIdentifier(
                                    new uint[] { 1, 3, 6, 1, 2, 1, 25, 3, 2, 1, 5, 1 });
                            }
                        }
                    }
                }
            }
        }
    }
}
