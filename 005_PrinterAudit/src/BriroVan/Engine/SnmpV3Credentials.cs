/*
 * Carries SNMPv3 credentials, each behind a plain get/set property: user name, security level,
 * authentication and privacy keys and algorithms, and context name. The string constructor fills
 * only the arguments that are non-empty. It parses the three enum arguments by name, and unusable
 * input leaves a field at its default rather than throwing.
 */
using System;

namespace BriroVan.Engine
{
    [Serializable]
    public sealed class SnmpV3Credentials
    {
        #region Fields (7)

        /// <summary>
        /// Null until set; the string constructor never stores an empty string in the user, key or
        /// context fields.
        /// </summary>
        private string _snmpV3Username;
        private SnmpSecurityLevels _snmpSecurityLevel;
        private string _snmpV3AuthenticationKey;
        private SnmpAuthenticationAlgorithms _snmpV3AuthAlg;
        private string _snmpV3PrivacyKey;
        private SnmpPrivacyAlgorithms _snmpV3PrivAlg;
        private string _snmpV3CtxName;

        #endregion Fields

        #region Enums (3)

        [Serializable]
        public enum SnmpAuthenticationAlgorithms
        {
            MD5,
            SHA
        }

        [Serializable]
        public enum SnmpPrivacyAlgorithms
        {
            DES,
            TripleDES,
            AES,
            AES128,
            AES192,
            AES256
        }

        [Serializable]
        public enum SnmpSecurityLevels
        {
            None,
            Authentication,
            AuthenticationAndPrivacy
        }

        #endregion Enums

        #region Constructors (2)

        /// <summary>
        /// Leaves the level at None, the algorithms at MD5 and DES, and all strings null, because
        /// these are each enum's first member or the type default.
        /// </summary>
        public SnmpV3Credentials() { }

        public SnmpV3Credentials(string snmpV3Username, string snmpSecurityLevel, string snmpV3AuthenticationKey, string snmpV3AuthenticationAlgorithm, string snmpV3PrivacyKey, string snmpV3PrivacyAlgorithm, string snmpV3ContextName)
        {
            if (!string.IsNullOrEmpty(snmpV3Username))
            {
                _snmpV3Username = snmpV3Username;
            }

            if (!string.IsNullOrEmpty(snmpSecurityLevel))
            {
                try
                {
                    // Enum.Parse here is case-sensitive and also accepts numbers. "Authentication"
                    // gives Authentication, "authentication" throws and is swallowed so the level
                    // stays None, and "2" gives AuthenticationAndPrivacy. A number with no named
                    // member, such as "9", parses without error into an unnamed value.
                    _snmpSecurityLevel = (SnmpSecurityLevels)Enum.Parse(typeof(SnmpSecurityLevels), snmpSecurityLevel);
                }
                catch{
                    //Do nothing
                }
            }

            if (!string.IsNullOrEmpty(snmpV3AuthenticationKey))
            {
                _snmpV3AuthenticationKey = snmpV3AuthenticationKey;
            }

            if (!string.IsNullOrEmpty(snmpV3AuthenticationAlgorithm))
            {
                try
                {
                    // Same pattern: an unknown name such as "SHA256" is swallowed and the
                    // algorithm stays MD5.
                    _snmpV3AuthAlg = (SnmpAuthenticationAlgorithms)Enum.Parse(typeof(SnmpAuthenticationAlgorithms), snmpV3AuthenticationAlgorithm);
                }
                catch{
                    //Do nothing
                }
            }

            if (!string.IsNullOrEmpty(snmpV3PrivacyKey))
            {
                _snmpV3PrivacyKey = snmpV3PrivacyKey;
            }

            if (!string.IsNullOrEmpty(snmpV3PrivacyAlgorithm))
            {
                try
                {
                    // An unparsable name leaves the privacy algorithm at DES.
                    _snmpV3PrivAlg = (SnmpPrivacyAlgorithms)Enum.Parse(typeof(SnmpPrivacyAlgorithms), snmpV3PrivacyAlgorithm);
                }
                catch{
                    //Do nothing
                }
            }

            if (!string.IsNullOrEmpty(snmpV3ContextName))
            {
                _snmpV3CtxName = snmpV3ContextName;
            }
        }

        #endregion Constructors

        #region Properties (7)

        /// <summary>
        /// The setters accept any value, including null or empty strings and undefined enum
        /// numbers; the constructor's filtering does not apply to them.
        /// </summary>
        public string SnmpV3Username
        {
            get { return _snmpV3Username; }
            set { _snmpV3Username = value; }
        }

        public SnmpSecurityLevels SnmpSecurityLevel
        {
            get { return _snmpSecurityLevel; }
            set { _snmpSecurityLevel = value; }
        }

        public string SnmpV3AuthenticationKey
        {
            get { return _snmpV3AuthenticationKey; }
            set { _snmpV3AuthenticationKey = value; }
        }

        public SnmpAuthenticationAlgorithms SnmpV3AuthenticationAlgorithm
        {
            get { return _snmpV3AuthAlg; }
            set { _snmpV3AuthAlg = value; }
        }

        public string SnmpV3PrivacyKey
        {
            get { return _snmpV3PrivacyKey; }
            set { _snmpV3PrivacyKey = value; }
        }

        public SnmpPrivacyAlgorithms SnmpV3PrivacyAlgorithm
        {
            get { return _snmpV3PrivAlg; }
            set { _snmpV3PrivAlg = value; }
        }

        public string SnmpV3ContextName
        {
            get { return _snmpV3CtxName; }
            set { _snmpV3CtxName = value; }
        }

        #endregion Properties
    }
}
