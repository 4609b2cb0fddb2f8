/*
 * Reads values and keys from the Windows registry, trying the 32-bit view and then the 64-bit view
 * unless told otherwise, and finds installer product codes under an upgrade code. The key and
 * value helpers catch exceptions, log them at Debug level when a logger is given, and return false
 * or null instead. Keys they return are opened read-only and belong to the caller, who must
 * dispose them.
 */
using Microsoft.Win32;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace IXMEBEX.Edge.Engine.PlatformSpecific.Helpers.Windows
{
    public static class WindowsRegistryHelper
    {
        /// <summary>
        /// The 32-bit view is tried first, so if both views hold the value, the 32-bit one wins.
        /// </summary>
        internal static bool TryGetRegistryValue(ILogger logger, string subKey, string name, out string regValue)
        {
            return TryGetRegistryValue(logger, subKey, name, out regValue,
                new[] { RegistryView.Registry32, RegistryView.Registry64 });
        }

        /// <summary>
        /// Views are tried in the given order, and the first one yielding a real value returns
        /// true; a missing key just moves on to the next view.
        /// </summary>
        internal static bool TryGetRegistryValue(ILogger logger, string subKey, string name, out string regValue, IEnumerable<RegistryView> regViews, RegistryHive regHive = RegistryHive.LocalMachine)
        {
            try
            {
                foreach (var regView in regViews)
                {
                    using (var regKey = GetRegistryKey(logger, subKey, regView, regHive))
                    {
                        // "default" is passed as the fallback for a missing name, so a stored
                        // value whose text is exactly "default" is treated as absent too.
                        regValue = regKey?.GetValue(name, "default")?.ToString();
                        if (regValue != null && regValue != "default")
                        {
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.Debug($"Error retrieving {name} value from {subKey}");
                logger?.Debug(ex);
            }

            // Reached when no view had the value or anything threw; in both cases the out value is
            // reset to null.
            regValue = null;
            return false;
        }

        internal static bool TryGetRegistryValue(ILogger logger, RegistryKey regKey, string name, out string regValue)
        {
            try
            {
                regValue = regKey?.GetValue(name, "default")?.ToString();
                if (regValue != null && regValue != "default")
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                logger?.Debug($"Error retrieving {name} value from {regKey}");
                logger?.Debug(ex);
            }

            regValue = null;
            return false;
        }

        internal static RegistryKey GetRegistryKey(ILogger logger, string subKey, RegistryView regView, RegistryHive regHive = RegistryHive.LocalMachine)
        {
            try
            {
                // Only the base key is disposed; the opened subkey is a separate handle returned
                // to the caller. A missing subkey or any error gives null.
                using (var regBaseKey = RegistryKey.OpenBaseKey(regHive, regView))
                {
                    var key = regBaseKey.OpenSubKey(subKey, RegistryKeyPermissionCheck.ReadSubTree);
                    if (key != null)
                        return key;
                }
            }
            catch (Exception ex)
            {
                logger?.Debug("Error retrieving key " + subKey);
                logger?.Debug(ex);
            }

            return null;
        }

        internal static IEnumerable<RegistryKey> GetRegistryKeyBySubkeySearch(ILogger logger,
            string baseSubKey, string subKeySearch, RegistryView regView, RegistryHive regHive = RegistryHive.LocalMachine)
        {
            var keyList = new List<RegistryKey>();

            try
            {
                using (var regBaseKey = RegistryKey.OpenBaseKey(regHive, regView))
                {
                    var baseKey = regBaseKey.OpenSubKey(baseSubKey, RegistryKeyPermissionCheck.ReadSubTree);
                    var subKeys = baseKey.GetSubKeyNames();

                    // Matches immediate subkey names that contain the search text anywhere,
                    // ignoring case, so "sql" matches "MySQLServer".
                    var searchSubKeys = subKeys.Where(x => x.IndexOf(subKeySearch, StringComparison.InvariantCultureIgnoreCase) >= 0);
                    foreach(var searchSubKey in searchSubKeys)
                    {
                        var fullRegKeyPath = baseSubKey + "\\" + searchSubKey;
                        keyList.Add(regBaseKey.OpenSubKey(fullRegKeyPath, RegistryKeyPermissionCheck.ReadSubTree));
                    }

                    // Each matched key is opened read-only and returned for the caller to dispose;
                    // if opening or listing the base key fails, null is returned rather than an
                    // empty list.
                    return keyList;
                }
            }
            catch (Exception ex)
            {
                logger?.Debug("Error retrieving key " + baseSubKey + " and searching on subkey " + subKeySearch);
                logger?.Debug(ex);
            }

            return null;
        }

        public static IEnumerable<Guid> GetProductCodes(Guid UpgradeCode)
        {
            // The upgrade code is permuted by GuidReverse to form the subkey name it is stored
            // under.
            var strUpgradeCode = GuidReverse(UpgradeCode.ToString());

            var subKey =
                Path.Combine("SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "Installer", "UpgradeCodes", strUpgradeCode);

            // iterate registry views
            foreach (var regView in new[] { RegistryView.Registry32, RegistryView.Registry64 })
            {
                using (var regKey = GetRegistryKey(null, subKey, regView))
                {
                    if (regKey == null)
                        continue;

                    // GetValueNames runs before the key is disposed, and the lazy Select only uses
                    // those names, so the result stays usable; names that don't parse as GUIDs are
                    // skipped.
                    return regKey.GetValueNames()
                        .Select(x =>
                        {
                            if (!Guid.TryParse(x, out var result))
                                return null as Guid?;

                            return new Guid(GuidReverse(result.ToString()));
                        })
                        .Where(x => x.HasValue)
                        .Select(x => x.Value);
                }
            }

            return new List<Guid>();
        }

        /// <summary>
        /// Strips hyphens, reverses the first 8, next 4 and next 4 characters, then swaps each
        /// remaining pair; for example, a tail of 0123456789abcdef becomes 1032547698badcfe.
        /// Applying it twice restores the input, which is why GetProductCodes uses it in both
        /// directions.
        /// </summary>
        static string GuidReverse(string value)
        {
            value = value.Replace("-", "");
            return new string(new[]
            {
                value[7],
                value[6],
                value[5],
                value[4],
                value[3],
                value[2],
                value[1],
                value[0],
                value[11],
                value[10],
                value[9],
                value[8],
                value[15],
                value[14],
                value[13],
                value[12],
                value[17],
                value[16],
                value[19],
                value[18],
                value[21],
                value[20],
                value[23],
                value[22],
                value[25],
                value[24],
                value[27],
                value[26],
                value[29],
                value[28],
                value[31],
                value[30]
            });
        }
    }
}
