/*
 * Json.NET converter for ArraySegment<byte> and its nullable form. Reading accepts either a JSON
 * array of integers, each checked to fit in a byte, or a Base64 string; it accepts null only for
 * the nullable type, and any other token throws. Writing always emits Base64 over just the
 * segment's Offset and Count. It only runs when WriteFormat is Base64, because CanWrite is false
 * for Array and Json.NET then falls back to its default output.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace RemoteDeviceAdmin.Common
{
    /// <summary>
    /// Provides conversion facilities for <see cref="ArraySegment{T}"/> elements to and from <see cref="byte"/> arrays.
    /// </summary>
    public class ArraySegmentByteConverter : JsonConverter
    {
        public enum EncodeFormat
        {
            /// <summary>
            /// Serializes bytes as an array of numbers.
            /// </summary>
            Array,

            /// <summary>
            /// Serializes bytes a Base64 encoded string.
            /// </summary>
            Base64
        }

        public ArraySegmentByteConverter(EncodeFormat writeFormat = EncodeFormat.Array)
        {
            WriteFormat = writeFormat;
        }

        public EncodeFormat WriteFormat { get; }

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(ArraySegment<byte>) ||
                objectType == typeof(ArraySegment<byte>?);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            switch (reader.TokenType)
            {
                case JsonToken.StartArray:
                    var byteList = new List<byte>();

                    // ReadAsInt32 returns null at the closing EndArray, which ends the loop; for
                    // example, [1,2,300] throws OverflowException on 300.
                    while (reader.ReadAsInt32() is int value)
                    {
                        byteList.Add(checked((byte)value)); // checked: don't allow overflow
                    }

                    return new ArraySegment<byte>(byteList.ToArray());

                case JsonToken.String:
                    return new ArraySegment<byte>(Convert.FromBase64String((string)reader.Value));

                // A null token for the non-nullable type falls through to default and throws.
                case JsonToken.Null when objectType == typeof(ArraySegment<byte>?):
                    return null;

                default:
                    throw new JsonReaderException();
            }
        }

        public override bool CanWrite => WriteFormat != EncodeFormat.Array;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var segment = (ArraySegment<byte>)value;
            writer.WriteValue(Convert.ToBase64String(segment.Array, segment.Offset, segment.Count));
        }
    }
}
