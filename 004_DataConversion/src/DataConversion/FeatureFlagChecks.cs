/*
 * Provides static tests that uppercase a string and look for sets of string-table substrings. A
 * null or blank input returns a stored flag in every test. If any listed substring is present, the
 * test returns another stored flag, and otherwise it returns whether the last substring is
 * present. The checks are independent and share no state.
 */
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;

namespace DataConversion
{
    internal class FeatureFlagChecks
    {
        public FeatureFlagChecks()
        {
        }

        public static bool HasLegacyMarker(string value)
        {
            if (value.IsNullOrWhiteSpace())
            {
                return EmbeddedDataReader.ReadInt32(2472) != 0;
            }

            // ToUpper uses the current culture, so the string-table entries are compared against
            // culture-uppercased text.
            value = value.ToUpper();
            // The nesting works as an OR chain: the first substring found skips to the stored flag
            // below.
            if (!value.Contains(StringTable.Get(17461)))
            {
                if (!value.Contains(StringTable.Get(17478)))
                {
                    if (!value.Contains(StringTable.Get(17495)))
                    {
                        // Entry 17510 is also tested by HasExtendedMarker, so one input can
                        // satisfy both checks.
                        if (!value.Contains(StringTable.Get(17510)))
                        {
                            if (!value.Contains(StringTable.Get(17525)))
                            {
                                // If none of the earlier five substrings is present, the result
                                // depends only on this last one.
                                return value.Contains(StringTable.Get(17540));
                            }
                        }
                    }
                }
            }

            return EmbeddedDataReader.ReadInt32(2476) != 0;
        }

        public static bool HasExtendedMarker(string value)
        {
            if (value.IsNullOrWhiteSpace())
            {
                return EmbeddedDataReader.ReadInt32(2480) != 0;
            }

            value = value.ToUpper();
            // There are nine substrings here. The earlier eight lead to the stored flag, and the
            // ninth decides the result directly.
            if (!value.Contains(StringTable.Get(17555)))
            {
                if (!value.Contains(StringTable.Get(17510)))
                {
                    if (!value.Contains(StringTable.Get(17570)))
                    {
                        if (!value.Contains(StringTable.Get(17585)))
                        {
                            if (!value.Contains(StringTable.Get(17600)))
                            {
                                if (!value.Contains(StringTable.Get(17615)))
                                {
                                    if (!value.Contains(StringTable.Get(17630)))
                                    {
                                        if (!value.Contains(StringTable.Get(17647)))
                                        {
                                            return value.Contains(StringTable.Get(17664));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return EmbeddedDataReader.ReadInt32(2484) != 0;
        }

        public static bool HasDupbrivoTixer(string value)
        {
            if (value.IsNullOrWhiteSpace())
            {
                return EmbeddedDataReader.ReadInt32(2488) != 0;
            }

            value = value.ToUpper();
            // There are only two substrings here. If the first is found, the stored flag is
            // returned, and otherwise the result is whether the second is present.
            if (!value.Contains(StringTable.Get(17681)))
            {
                return value.Contains(StringTable.Get(17698));
            }

            return EmbeddedDataReader.ReadInt32(2492) != 0;
        }
    }
}
