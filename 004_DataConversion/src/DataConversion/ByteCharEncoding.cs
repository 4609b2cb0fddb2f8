/*
 * Converts between characters and single bytes using a fixed 21-character table, where a byte is a
 * character's position in that table. The public Encoding overrides pass their arrays, cast to
 * read-only lists, to two private loops, and report counts equal to their input counts. Characters
 * not in the table encode as byte 0, which decodes back to '-'. Bytes at or past the table length
 * decode as '?'.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace DataConversion
{
    internal sealed class ByteCharEncoding : Encoding
    {
        #region Private Data

        /// <summary>
        /// A character's index here is its byte value, so reordering entries changes every encoded
        /// byte; e.g. 'C' is at index 2 and encodes as 2.
        /// </summary>
        private static readonly Char[] AminoAcidCharacters = new[]
        {
          '-', 'A', 'C', 'D', 'E', 'F', 'G', 'H',
          'I', 'K', 'L', 'M', 'N', 'P', 'Q', 'R',
          'S', 'T', 'V', 'W', 'Y'
        };

        #endregion

        #region Overrides of Encoding
        public override int GetByteCount(Char[] chars, int index, int count)
        {
            // Every character takes exactly one byte, so the count is the requested count whatever
            // the content.
            return count;
        }
        public override int GetBytes(Char[] chars, int charIndex, int charCount, Byte[] bytes, int byteIndex)
        {
            return GetBytes((IReadOnlyList<Char>)chars, charIndex, charCount, bytes, byteIndex);
        }

        public override int GetCharCount(Byte[] bytes, int index, int count)
        {
            return count;
        }
        public override int GetChars(Byte[] bytes, int byteIndex, int byteCount, Char[] chars, int charIndex)
        {
            return GetChars((IReadOnlyList<Byte>)bytes, byteIndex, byteCount, chars, charIndex);
        }

        public override int GetMaxByteCount(int charCount)
        {
            return charCount;
        }
        public override int GetMaxCharCount(int byteCount)
        {
            return byteCount;
        }


        #endregion

        #region Private Methods

        private int GetBytes(IReadOnlyList<Char> chars, int charIndex, int charCount, IList<Byte> bytes, int byteIndex)
        {
            for (var i = 0; i < charCount; i++)
            {
                var character = chars[i + charIndex];
                // A linear search of the table; it returns -1 when the character is absent, which
                // the next branch maps to 0.
                var index = Array.IndexOf(AminoAcidCharacters, character);

                if (index < 0)
                {
                    // Unknown characters share byte 0 with '-', so a round trip turns them into
                    // '-'.
                    bytes[byteIndex + i] = (Byte)0;
                    continue;
                }

                bytes[byteIndex + i] = (Byte)index;
            }

            return charCount;
        }
        private int GetChars(IReadOnlyList<Byte> bytes, int byteIndex, int byteCount, IList<Char> chars, int charIndex)
        {
            for (var i = 0; i < byteCount; i++)
            {
                var val = bytes[i + byteIndex];
                // Only 0 to 20 have entries; e.g. byte 25 becomes '?'.
                if (val >= AminoAcidCharacters.Length)
                {
                    chars[charIndex + i] = '?';
                    continue;
                }

                chars[charIndex + i] = AminoAcidCharacters[val];
            }

            return byteCount;
        }

        #endregion
    }
}
