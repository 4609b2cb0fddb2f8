using System;

namespace RemoteDeviceAdmin.Common
{
    public static class ArraySegmentExtensions
    {
        /// <summary>
        /// Converts a byte array into a nullable array segment.
        /// </summary>
        /// <param name="buffer">
        /// Buffer to use as backing for the <see cref="ArraySegment{T}"/>.
        /// </param>
        /// <param name="count">
        /// Number of bytes to make available within the <see cref="ArraySegment{T}"/>
        /// </param>
        /// <returns>
        /// If the buffer is not empty and the requested number of items is greater than zero,
        /// returns an <see cref="ArraySegment{T}"/> that points to the specified buffer and
        /// provides the specified number of bytes. If the count is greater than the
        /// backing buffer, the actual buffer's length is used.
        ///
        /// In all other cases (<paramref name="buffer"/> is empty or <paramref name="count"/>
        /// is zero or negative), <code>null</code> is returned.
        /// </returns>
        public static ArraySegment<byte>? ToArraySegment(this byte[] buffer, int count) =>
            count > 0 && buffer.Length > 0
                ? new ArraySegment<byte>(buffer, 0, count > buffer.Length ? buffer.Length : count)
                : (ArraySegment<byte>?)null;
    }
}
