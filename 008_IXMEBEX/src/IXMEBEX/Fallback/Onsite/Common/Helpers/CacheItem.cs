/*
 * Stores what is remembered about one discovered device: its address and product ID, when it was
 * last seen, and whether it is a USB device. It also keeps the SNMP community names, the SNMPv3
 * user, level, keys, algorithms and context, and admin and other credential strings. All members
 * are plain get/set storage with no validation, and DumpProperties flattens every public property
 * into one string through reflection. The Serializable attribute makes runtime serialization cover
 * every instance field, including the compiler-generated backing fields of the auto-properties.
 */
using System;

namespace IXMEBEX.Fallback.Onsite.Common.Helpers
{
    [Serializable]
    public class CacheItem
    {
        private string ipAddress;
        private string productID;
        private bool useSnmpv3;
        private bool isUsbDevice;
        private string snmpV3Username;
        private string snmpSecurityLevel;
        private string snmpV3AuthenticationKey;
        private string snmpV3AuthAlg;
        private string snmpV3PrivacyKey;
        private string snmpV3PrivAlg;
        private string snmpV3CtxName;
        private string communityName;
        private bool isReadablePwd;

        public string IpAddress
        {
            get
            {
                return ipAddress;
            }

            set
            {
                this.ipAddress = value;
            }
        }

        public string ProductID
        {
            get
            {
                return productID;
            }

            set
            {
                this.productID = value;
            }
        }

        /// <summary>
        /// Until assigned, LastSeen reads DateTime.MinValue rather than any real time.
        /// </summary>
        private DateTime lastSeen = DateTime.MinValue;
        public DateTime LastSeen
        {
            get
            {
                return lastSeen;
            }

            set
            {
                this.lastSeen = value;
            }
        }

        public bool UseSnmpv3
        {
            get
            {
                return this.useSnmpv3;
            }

            set
            {
                this.useSnmpv3 = value;
            }
        }

        public bool IsUsbDevice
        {
            get
            {
                return this.isUsbDevice;
            }

            set
            {
                this.isUsbDevice = value;
            }
        }

        public string SnmpV3Username
        {
            get
            {
                return this.snmpV3Username;
            }

            set
            {
                this.snmpV3Username = value;
            }
        }

        public string SnmpSecurityLevel
        {
            get
            {
                return this.snmpSecurityLevel;
            }

            set
            {
                this.snmpSecurityLevel = value;
            }
        }

        public string SnmpV3AuthenticationKey
        {
            get
            {
                return this.snmpV3AuthenticationKey;
            }

            set
            {
                this.snmpV3AuthenticationKey = value;
            }
        }

        public string SnmpV3AuthAlg
        {
            get
            {
                return this.snmpV3AuthAlg;
            }

            set
            {
                this.snmpV3AuthAlg = value;
            }
        }

        public string SnmpV3PrivacyKey
        {
            get
            {
                return this.snmpV3PrivacyKey;
            }

            set
            {
                this.snmpV3PrivacyKey = value;
            }
        }

        public string SnmpV3PrivAlg
        {
            get
            {
                return this.snmpV3PrivAlg;
            }

            set
            {
                this.snmpV3PrivAlg = value;
            }
        }

        public string SnmpV3CtxName
        {
            get
            {
                return this.snmpV3CtxName;
            }

            set
            {
                this.snmpV3CtxName = value;
            }
        }

        public string CommunityName
        {
            get
            {
                return this.communityName;
            }

            set
            {
                this.communityName = value;
            }
        }

        public string RwCommunityName { get; set; }

        public string AdminUser { get; set; }
        public string AdminPassword { get; set; }

        public bool IsReadablePwd
        {
            get
            {
                return isReadablePwd;
            }

            set
            {
                isReadablePwd = value;
            }
        }

        public string HpDeviceCredentialsData { get; set; }

		/// <summary>
		/// Builds a text dump by concatenating each public property's value followed by the
		/// separator string from index 247. When skipExcluded is true, the property whose name
		/// equals the string from index 228 is left out. Reflection gives no guaranteed property
		/// order, so positions in the output are not fixed by this code.
		/// </summary>
		public string DumpProperties(bool skipExcluded)
		{
			string result = "";

			// GetProperties() returns the public properties, so auto-properties such as
			// AdminPassword and HpDeviceCredentialsData are included along with the explicit ones.
			System.Reflection.PropertyInfo[] properties = this.GetType().GetProperties();

			for (int i = 0; i < properties.Length; i++)
			{
				System.Reflection.PropertyInfo property = properties[i];

				if (skipExcluded && property.Name.Equals(AuditExport.c88adbdd30f4188a037e7890722bd5aab.c85148a9403e6ab94c72458cb0bc361bf(228)))
				{
					continue;
				}

				// The ?. makes a null property contribute an empty string, because concatenating
				// null in C# yields only the other operand, so just the separator is added.
				result += property.GetValue(this, null)?.ToString() + AuditExport.c88adbdd30f4188a037e7890722bd5aab.c85148a9403e6ab94c72458cb0bc361bf(247);
			}
			return result;
		}
    }
}
