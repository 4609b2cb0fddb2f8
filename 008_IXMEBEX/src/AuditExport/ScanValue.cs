/*
 * A plain holder for one scanned value: the value as an object, its raw bytes, an object
 * identifier and a type string, each read and written without checks.
 */
namespace AuditExport
{
    public class ScanValue
    {
        private object value;
        /// <summary>
        /// Kept apart from Value; neither setter updates the other, so callers must keep the two in
        /// step themselves.
        /// </summary>
        private byte[] valueByte;

        private string objectIdentifier;
        private string type;

        public object Value
        {
            get
            {
                return value;
            }

            set
            {
                this.value = value;
            }
        }

        public byte[] ValueByte
        {
            get
            {
                return valueByte;
            }

            set
            {
                valueByte = value;
            }
        }

        public string ObjectIdentifier
        {
            get
            {
                return objectIdentifier;
            }

            set
            {
                objectIdentifier = value;
            }
        }

        public string Type
        {
            get
            {
                return type;
            }

            set
            {
                type = value;
            }
        }
    }
}
