/*
 * Answers value requests for an OID over a single socket that is created on first use and then
 * reused. Each distinct request's raw reply is cached in a StringDictionary, so a later request
 * that maps to the same request text is answered without a network round trip. The OID is split:
 * one part builds the request text, and another selects which field of the split reply to return.
 * Disposing closes the socket.
 */
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Specialized;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace PrinterAudit
{
	/// <summary>
	///     Represents a local store for SNMP transactions.
	/// </summary>
	internal sealed class SnmpSocketClient : ISnmpOperation, IDisposable
	{
		private Socket socket;
		private readonly StringDictionary responseCache = new StringDictionary();

		private readonly byte[] receiveBuffer = new byte[EmbeddedData.ReadInt32(4739)];

		internal SnmpSocketClient()
		{
		}

		object ISnmpOperation.ExecuteRequest(IOnsiteSnmp onsiteSnmp, string command, string oid, int offset)
		{
			// Commands that contain either decoded marker return null without touching the socket.
			if (command.Contains(EncodedStrings.DecodeString(3043)) || command.Contains(EncodedStrings.DecodeString(2990)))
			{
				return null;
			}

			// The socket is created and connected only once, so its timeout and target address
			// come from the first onsiteSnmp passed in.
			if (socket == null)
			{
				socket = new Socket((AddressFamily)EmbeddedData.ReadInt32(4687), (SocketType)EmbeddedData.ReadInt32(4691), (ProtocolType)EmbeddedData.ReadInt32(4695));
				socket.ReceiveTimeout = onsiteSnmp.Timeout;
				socket.Connect(new IPEndPoint(onsiteSnmp.IPAddress, EmbeddedData.ReadInt32(4699)));
			}
			char[] oidSeparators = new char[EmbeddedData.ReadInt32(4703)];
			oidSeparators[EmbeddedData.ReadInt32(4707)] = (char)EmbeddedData.ReadInt32(4711);
			string[] parts = oid.Split(oidSeparators);
			string request = EncodedStrings.DecodeString(12699) + parts[EmbeddedData.ReadInt32(4715)];

			// StringDictionary treats its keys case-insensitively, so request texts that differ
			// only in letter case share one cached reply.
			string response = responseCache[request];
			if (response == null)
			{
				// An uncached request costs one send and one receive; if the receive timeout
				// expires, SocketException reaches the caller and nothing is cached.
				socket.Send(Encoding.ASCII.GetBytes(request));
				var received = socket.Receive(receiveBuffer);
				response = Encoding.ASCII.GetString(receiveBuffer, EmbeddedData.ReadInt32(4719), received);
				responseCache[request] = response;
			}
			char[] responseSeparators = new char[EmbeddedData.ReadInt32(4723)];
			responseSeparators[EmbeddedData.ReadInt32(4727)] = (char)EmbeddedData.ReadInt32(4731);
			// int.Parse throws FormatException on a non-numeric part, and an index past the last
			// field of the reply throws IndexOutOfRangeException.
			return response.Split(responseSeparators)[int.Parse(parts[EmbeddedData.ReadInt32(4735)])];
		}

		/// <summary>
		///     Disposes this instance and releases all unmanaged resources.
		/// </summary>
		void IDisposable.Dispose()
		{
			if (socket != null)
			{
				((IDisposable)socket).Dispose();
				// Clearing the field lets a later ExecuteRequest open a new socket.
				socket = null;
			}
		}
	}
}
