/*
 * Loads and decodes one embedded resource into the shared Data buffer when the class is first
 * used. The static readers then read numbers, or length-prefixed byte blocks, from that buffer at
 * a byte offset the caller supplies.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;

namespace PrinterAudit
{
	internal class EmbeddedData
	{
		internal readonly int Offset;

		internal static readonly byte[] Data;

		static EmbeddedData()
		{
			bool notLoaded = EmbeddedData.Data == null;
			if (notLoaded)
			{
				// The resource name is kept Base64-encoded and decoded to a UTF-8 string before
				// lookup.
				string text = "RENBLkZhbGxiYWNrLk9uc2l0ZS5FbmdpbmUl";
				byte[] bytes = Convert.FromBase64String(text);
				text = Encoding.UTF8.GetString(bytes, 0, bytes.Length);
				Stream manifestResourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(text);
				EmbeddedData.Data = StreamDecoder.Decode(97L, manifestResourceStream);
			}
		}

		internal static int GetValue(int offset)
		{
			// BitConverter uses the machine's byte order, and offset must leave four bytes inside
			// Data.
			return BitConverter.ToInt32(EmbeddedData.Data, offset);
		}

		internal static int ReadInt32(int offset) => GetValue(offset);

		internal static long ReadInt64(int offset)
		{
			return BitConverter.ToInt64(EmbeddedData.Data, offset);
		}

		internal static float ReadSingle(int offset)
		{
			return BitConverter.ToSingle(EmbeddedData.Data, offset);
		}

		internal static double ReadDouble(int offset)
		{
			return BitConverter.ToDouble(EmbeddedData.Data, offset);
		}

		internal static void ReadBlock(Array destination, int offset)
		{
			int length = 0;
			// If the top bit is clear, the length is one byte (0–127). If the top bits are 10, it
			// takes two bytes; if they are 11, it takes four. For example, 0x81 0x02 gives (1 <<
			// 8) | 2 = 258.
			bool singleByte = (EmbeddedData.Data[offset] & 128) == 0;
			if (singleByte)
			{
				length = (int)EmbeddedData.Data[offset];
				offset++;
			}
			else
			{
				bool twoBytes = (EmbeddedData.Data[offset] & 64) == 0;
				if (twoBytes)
				{
					length = ((int)(EmbeddedData.Data[offset] & 127) << 8);
					length |= (int)EmbeddedData.Data[offset + 1];
					offset += 2;
				}
				else
				{
					length = ((int)(EmbeddedData.Data[offset] & 63) << 24);
					length |= (int)EmbeddedData.Data[offset + 1] << 16;
					length |= (int)EmbeddedData.Data[offset + 2] << 8;
					length |= (int)EmbeddedData.Data[offset + 3];
					offset += 4;
				}
			}
			bool isEmpty = length < 1;
			if (!isEmpty)
			{
				// Buffer.BlockCopy counts bytes and fills destination from index 0.
				Buffer.BlockCopy(EmbeddedData.Data, offset, destination, 0, length);
			}
		}
	}
}
