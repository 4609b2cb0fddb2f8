/*
 * Turns an embedded data stream into a byte array, DES-decrypting and then Deflate-decompressing
 * it as a flag byte in its header directs. DecodeStream does the work and writes into two static
 * MemoryStream buffers shared by all calls. DecodeLocked therefore serializes decodes on SyncRoot.
 * DecodeSafe uses that lock but decodes again without it if a HostProtectionException is thrown.
 * GetPublicKeyToken supplies the DES key from the executing assembly's identity when every key
 * byte read from the stream is zero.
 */
using System;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Reflection;
using System.Security.Cryptography;

namespace PrinterAudit
{
    internal class StreamDecoder
    {
        private static readonly object SyncRoot = new object();

        /// <summary>
        /// Parses the 16 hex digits after "PublicKeyToken=" in the assembly's full name into 8
        /// bytes. The hex is read as a long, and on little-endian platforms BitConverter yields its
        /// bytes lowest first, so reversing them restores the written order. Returns null when the
        /// token is absent, when it starts with n or N, or when parsing throws.
        /// </summary>
        private static byte[] GetPublicKeyToken(Assembly assembly)
        {
            try
            {
                string fullName = assembly.FullName;
                // Tries the usual capitalization first, then the all-lower-case form.
                int index = fullName.IndexOf("PublicKeyToken=");
                if (index < 0)
                {
                    index = fullName.IndexOf("publickeytoken=");
                }
                if (index < 0)
                {
                    return null;
                }
                else
                {
                    // 15 is the length of "PublicKeyToken=", so index now points at the first
                    // character of the token.
                    index += 15;
                    if (fullName[index] != 'n' && fullName[index] != 'N')
                    {
                        string hex = fullName.Substring(index, 16);
                        long token = long.Parse(hex, NumberStyles.HexNumber);
                        byte[] bytes = BitConverter.GetBytes(token);
                        Array.Reverse(bytes);
                        return bytes;
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Holds SyncRoot for the whole decode because DecodeStream reuses the shared static
        /// buffers; without the lock, concurrent decodes would interleave their writes.
        /// </summary>
        internal static byte[] DecodeLocked(Stream stream)
        {
            byte[] result;
            lock (SyncRoot)
            {
                result = DecodeStream(97, stream);
            }
            return result;
        }

        /// <summary>
        /// When DecodeLocked throws HostProtectionException, the same stream is decoded again
        /// without the lock.
        /// </summary>
        internal static byte[] DecodeSafe(long offset, Stream stream)
        {
            try
            {
                return DecodeLocked(stream);
            }
            catch (System.Security.HostProtectionException)
            {
                return DecodeStream(97, stream);
            }
        }

        internal static byte[] Decode(long offset, Stream stream) => DecodeSafe(offset, stream);

        /// <summary>
        /// Expects a header of three ignored bytes and then one flag byte, which is bit-inverted
        /// before it is tested. Bit 2 selects DES decryption and bit 8 selects Deflate
        /// decompression. Decryption runs first and decompression reads its output, so both can
        /// apply.
        /// </summary>
        internal static byte[] DecodeStream(long offset, Stream stream)
        {
            Stream source = stream;
            MemoryStream result = null;
            for (int i = 1; i < 4; i++)
            {
                stream.ReadByte();
            }
            ushort flags = (ushort)stream.ReadByte();
            // For example, a flag byte of 0xF5 inverts to 0xFF0A, which has both bit 2 and bit 8
            // set, so the data is decrypted and then inflated.
            flags = (ushort)~flags;
            if ((flags & 2) != 0)
            {
                // After the header, the encrypted layout is an 8-byte IV, an 8-byte key, and then
                // ciphertext up to the end of the stream.
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();
                byte[] iv = new byte[8];
                stream.Read(iv, 0, 8);
                des.IV = iv;
                byte[] key = new byte[8];
                stream.Read(key, 0, 8);
                bool emptyKey = true;
                foreach (byte value in key)
                {
                    if (value != 0)
                    {
                        emptyKey = false;
                        break;
                    }
                }
                if (emptyKey)
                {
                    key = GetPublicKeyToken(Assembly.GetExecutingAssembly());
                }
                des.Key = key;

                // Rewinds the shared buffer so this decode writes from its start.
                DecryptBuffer.Position = 0;

                ICryptoTransform decryptor = des.CreateDecryptor();
                int inputBlockSize = decryptor.InputBlockSize;
                byte[] output = new byte[decryptor.OutputBlockSize];
                byte[] input = new byte[decryptor.InputBlockSize];
                int position = (int)stream.Position;
                int written;
                // Full blocks go through TransformBlock while more than one block remains, and the
                // last block is left for TransformFinalBlock, which removes padding. For example,
                // with 8-byte blocks, 24 ciphertext bytes starting at position 20 in a 44-byte
                // stream: two blocks go through the loop and the last 8 bytes go to the final
                // call.
                while (position + inputBlockSize < stream.Length)
                {
                    stream.Read(input, 0, inputBlockSize);
                    written = decryptor.TransformBlock(input, 0, inputBlockSize, output, 0);
                    DecryptBuffer.Write(output, 0, written);
                    position += inputBlockSize;
                }
                stream.Read(input, 0, (int)(stream.Length - position));
                byte[] finalBlock = decryptor.TransformFinalBlock(input, 0, (int)(stream.Length - position));
                DecryptBuffer.Write(finalBlock, 0, finalBlock.Length);
                // Points the decompression step at the decrypted bytes instead of the raw stream.
                source = DecryptBuffer;
                source.Position = 0;
                result = DecryptBuffer;
            }

            if ((flags & 8) != 0)
            {
                InflateBuffer.Position = 0;

                // Inflates from source, which is either the raw stream just after the header or
                // the decrypted buffer.
                DeflateStream inflater = new DeflateStream(source, CompressionMode.Decompress);
                int chunkSize = 1000, read;
                byte[] chunk = new byte[chunkSize];
                // Reads in 1000-byte chunks and stops after the first read that returns fewer than
                // 1000 bytes.
                do
                {
                    read = inflater.Read(chunk, 0, chunkSize);
                    if (read > 0)
                    {
                        InflateBuffer.Write(chunk, 0, read);
                    }
                } while (read >= chunkSize);
                result = InflateBuffer;
            }

            // result is set only when at least one transform ran, and ToArray copies out the
            // buffer's contents.
            if (result != null)
            {
                return result.ToArray();
            }
            else
            {
                // With neither flag set, returns every byte after the four header bytes.
                byte[] raw = new byte[stream.Length - stream.Position];
                stream.Read(raw, 0, raw.Length);
                return raw;
            }
        }

        /// <summary>
        /// Both buffers are created once and reused by every decode.
        /// </summary>
        static StreamDecoder()
        {
            DecryptBuffer = new MemoryStream(0);
            InflateBuffer = new MemoryStream(0);
        }

        private static readonly MemoryStream DecryptBuffer;
        private static readonly MemoryStream InflateBuffer;
    }
}
