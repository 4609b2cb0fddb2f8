/*
 * Picks a text encoding for a device from SNMP values, and runs one printer audit per IP address
 * on its own thread. A caller builds an AuditWorker, calls Start, and waits on the shared done
 * event. Run reads or refreshes a cache dictionary shared with the caller and writes to it under a
 * lock. It arms a timer whose tick also sets the done event, calls the collector, and then passes
 * the results to the handler.
 */
using DataConversion;
using System;
using System.Net;
using System.Text;
using System.Threading;
using IXMEBEX.Fallback.Onsite.Common.Helpers;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using AuditExport;

namespace PrinterAudit
{
	public sealed partial class PrinterAuditCollector : IDisposable
	{
		/// <summary>
		/// Returns UTF-8 unless SNMP yields both a count value and a name at that index. The name
		/// is mapped through FieldGroups, or a fixed default name is used.
		/// </summary>
		public static Encoding GetEncoding(IOnsiteSnmp snmp, string baseOid)
		{
			Encoding encoding = Encoding.UTF8;
			try
			{
				ScanValue countVariable = snmp.GetEx(baseOid + EncodedStrings.DecodeString(8054));
				bool hasCount = countVariable != null && countVariable.Value != null;
				if (hasCount)
				{
					// A non-numeric count throws here; the outer catch swallows it, so the method
					// returns UTF-8.
					int index = int.Parse(countVariable.Value.ToString());
					ScanValue nameVariable = snmp.Get(baseOid + EncodedStrings.DecodeString(8105) + index.ToString());
					string encodingName = EncodedStrings.DecodeString(8156);
					bool isKnownName = nameVariable != null && nameVariable.Value != null && PrinterAuditHelpers.FieldGroups.ContainsKey(nameVariable.Value.ToString());
					if (isKnownName)
					{
						encodingName = PrinterAuditHelpers.FieldGroups[nameVariable.Value.ToString()][EmbeddedData.GetValue(2515)];
					}
					// If the name is not a known encoding, this throws before assigning, so the
					// method still returns UTF-8.
					encoding = Encoding.GetEncoding(encodingName);
					bool hasEncoding = encoding != null;
					if (hasEncoding)
					{
						try
						{
							Log.Log((LogLevel)EmbeddedData.GetValue(2519), EncodedStrings.DecodeString(8167) + encoding.EncodingName, new object[0]);
						}
						catch
						{
						}
					}
				}
			}
			catch
			{
			}
			return encoding;
		}

		/// <summary>
		/// Only writes a log entry; releases nothing.
		/// </summary>
		public void Dispose()
		{
			Log.Log((LogLevel)EmbeddedData.GetValue(2523), EncodedStrings.DecodeString(8196), new object[0]);
		}
	}

	/// <summary>
	/// Runs one collection for one address on a dedicated thread and reports the outcome through
	/// resultsHandler and doneEvent.
	/// </summary>
	internal sealed class AuditWorker : IDisposable
	{
		private readonly IPAddress ipAddress;

		private readonly AuditField[] auditFields;

		private readonly QueryResultsHandler resultsHandler;

		private readonly ManualResetEvent doneEvent;

		private readonly PrinterAuditCollector collector;

		private readonly Thread thread;

		/// <summary>
		/// The dictionary object is shared with the caller and with other workers; only the
		/// reference passed at construction is kept.
		/// </summary>
		private SerializableDictionary<IPAddress, CacheItem> cache;

		private bool updateCache;

		private Timer timer;

		private object syncRoot = new object();

		/// <summary>
		/// The constructor overwrites this initial value.
		/// </summary>
		private int timeout = EmbeddedData.GetValue(2767);

		private ILogger logger;

		internal AuditWorker(IPAddress ipAddress, AuditField[] auditFields, QueryResultsHandler resultsHandler, ManualResetEvent doneEvent, PrinterAuditCollector collector, ref SerializableDictionary<IPAddress, CacheItem> cache, bool updateCache, int timeout, ILogger logger)
		{
			this.ipAddress = ipAddress;
			this.auditFields = auditFields;
			this.resultsHandler = resultsHandler;
			this.doneEvent = doneEvent;
			this.collector = collector;
			this.cache = cache;
			this.updateCache = updateCache;
			this.timeout = timeout;
			this.logger = logger;
			this.thread = new Thread(new ThreadStart(this.Run));
		}

		internal bool IsRunning
		{
			get
			{
				return this.thread.IsAlive;
			}
		}

		internal void Start()
		{
			this.thread.Start();
		}

		/// <summary>
		/// Joining after the abort makes the caller wait until Run's catch and finally blocks have
		/// run and the timer is disposed.
		/// </summary>
		internal void Stop()
		{
			this.thread.Abort();
			this.thread.Join();
		}

		/// <summary>
		/// Fires after timeout milliseconds and sets doneEvent, so a waiter can go on even while
		/// collection is still running.
		/// </summary>
		internal void OnTimerTick(object state)
		{
			this.doneEvent.Set();
		}

		void IDisposable.Dispose()
		{
			bool hasTimer = this.timer != null;
			if (hasTimer)
			{
				this.timer.Dispose();
				this.timer = null;
			}
		}

		private void Run()
		{
			bool skipHandler = (byte)EmbeddedData.GetValue(2719) != 0;
			PrinterAuditData[] array = null;
			string text = "";
			bool allFields = this.auditFields.Length == EmbeddedData.GetValue(2723);
			if (allFields)
			{
				text = EncodedStrings.DecodeString(9768);
			}
			else
			{
				text = EncodedStrings.DecodeString(9799);
			}
			this.logger.Log((LogLevel)EmbeddedData.GetValue(2727), string.Format(EncodedStrings.DecodeString(9810), text, this.ipAddress.ToString()), new object[0]);
			DateTime now = DateTime.Now;
			try
			{
				CacheItem cacheItem = null;
				// A cached entry is used only when not refreshing; otherwise cacheItem starts null
				// and the collector fills it in through the ref argument.
				bool useCached = !this.updateCache && this.cache != null && this.cache.ContainsKey(this.ipAddress);
				if (useCached)
				{
					cacheItem = this.cache[this.ipAddress];
				}
				this.timer = new Timer(new TimerCallback(this.OnTimerTick), null, this.timeout, EmbeddedData.GetValue(2731));
				CancellationTokenSource cancellationTokenSource = new CancellationTokenSource(EmbeddedData.GetValue(2735));
				array = this.collector.CollectPrinterAudits(this.ipAddress, this.auditFields, ref cacheItem, this.updateCache, this.timer, cancellationTokenSource.Token);
				this.logger.Log((LogLevel)EmbeddedData.GetValue(2739), string.Format(EncodedStrings.DecodeString(9881), this.ipAddress, text ?? EncodedStrings.DecodeString(3356), (DateTime.Now - now).ToString() ?? EncodedStrings.DecodeString(3356)), new object[0]);
				// Only non-empty results overwrite the cache, so a failed or empty refresh keeps
				// the previous entry.
				bool storeInCache = this.updateCache && array != null && array.Length != 0;
				if (storeInCache)
				{
					// Locking the shared dictionary keeps concurrent workers' writes for different
					// addresses from interleaving.
					lock (this.cache)
					{
						this.cache[this.ipAddress] = cacheItem;
					}
				}
			}
			catch (ThreadAbortException ex)
			{
				// The abort path reassigns skipHandler from a separate stored value, which decides
				// whether an aborted worker still reports.
				this.logger.Log((LogLevel)EmbeddedData.GetValue(2747), string.Format(EncodedStrings.DecodeString(9954), this.ipAddress, this.timeout), new object[0]);
				this.logger.Log((LogLevel)EmbeddedData.GetValue(2751), string.Format(EncodedStrings.DecodeString(10059), this.ipAddress, ex.StackTrace), new object[0]);
				skipHandler = (byte)EmbeddedData.GetValue(2755) != 0;
			}
			catch (Exception ex2)
			{
				this.logger.Log((LogLevel)EmbeddedData.GetValue(2759), string.Format(EncodedStrings.DecodeString(10162), this.ipAddress, ex2.Message, ex2.StackTrace), new object[0]);
			}
			finally
			{
				bool hasTimer = this.timer != null;
				if (hasTimer)
				{
					this.timer.Dispose();
					this.timer = null;
				}
			}
			// An empty result becomes null, so the handler sees one form for "no data".
			bool isEmpty = array != null && array.Length == 0;
			if (isEmpty)
			{
				array = null;
			}
			bool callHandler = !skipHandler;
			if (callHandler)
			{
				try
				{
					this.resultsHandler(this.ipAddress, array);
				}
				catch (Exception ex3)
				{
					this.logger.Log((LogLevel)EmbeddedData.GetValue(2763), string.Format(EncodedStrings.DecodeString(10211), this.ipAddress, text, ex3.StackTrace), new object[0]);
				}
				// doneEvent is set here only when the handler was called; a skipped handler leaves
				// signalling to the timer or the caller.
				this.doneEvent.Set();
			}
		}
	}
}
