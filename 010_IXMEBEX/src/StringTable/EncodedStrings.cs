/*
 * Loads a byte table from an embedded resource once, in the static constructor, then reads
 * length-prefixed UTF-16 strings from it by offset. The resource name is stored in Base64 and
 * decoded at run time, and the stream is passed through ResourceDecoder.Decode. Returned strings
 * are interned.
 */
namespace StringTable
{
    internal class EncodedStrings
    {
        internal static readonly byte[] Data;

        /// <summary>
        /// Runs once before first use of the class, so Data is filled before any GetString call.
        /// </summary>
        static EncodedStrings()
        {
            if (Data != null) return;
            string resourceName = "RENBLkVkZ2UuQ29uc29sZSQ=";
            byte[] s = System.Convert.FromBase64String(resourceName);
            resourceName = System.Text.Encoding.UTF8.GetString(s);
            System.IO.Stream x = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);
            Data = ResourceDecoder.Decode(97L, x);
        }

        //Reads the length-prefixed string stored at the given offset
        internal static string GetString(int offset)
        {
            int c = 0;
            // Lengths use variable-width prefixes. If the top bit is 0, one byte holds 0–127. If
            // the top bits are 10, two bytes hold 14 bits, so 0x81 0x02 gives (0x01<<8)|0x02 =
            // 258. If the top bits are 11, four bytes hold 30 bits.
            if ((Data[offset] & 0x80) == 0) {
                c = Data[offset];
                offset++;
            } else if ((Data[offset] & 0x40) == 0) {
                c = (Data[offset] & ~0x80) << 8;
                c |= Data[offset + 1];
                offset += 2;
            } else {
                c = (Data[offset] & ~0xC0) << 24;
                c |= Data[offset + 1] << 16;
                c |= Data[offset + 2] << 8;
                c |= Data[offset + 3];
                offset += 4;
            }
            // A zero length returns the empty string without reading further.
            if (c < 1) return string.Empty;
            // The length counts bytes, not characters; for example, 258 bytes decode to 129 UTF-16
            // characters.
            string s = System.Text.Encoding.Unicode.GetString(Data, offset, c);
            // Interning makes repeated reads of one offset share a single string instance.
            return string.Intern(s);
        }
    }
}
