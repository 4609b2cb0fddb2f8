/*
 * Queries a server's local-device API through one HTTP wrapper that carries the API key as its
 * authorization. Both query methods share a semaphore, so at most five requests run at once, and
 * each request is limited by a 30-second timeout. The list call returns a deserialized
 * GetListResponse, and the info call returns a flattened path-to-value dictionary. Each call
 * releases its slot in a finally block, so a request that throws does not keep the slot.
 */
namespace IXMEBEX.Edge.Engine.Scanning.Workflow
{
	using IXMEBEX.Edge.Common;
	using IXMEBEX.Edge.Engine.Helpers;
	using NLog;
	using System;
	using System.Collections.Generic;
	using System.Threading;
	using System.Threading.Tasks;

	public class WorkflowApiClient : IDisposable, IEquatable<WorkflowApiClient>
	{
		public const int DefaultMaxConcurrent = 5;

		public TimeSpan Timeout { get; } = 30.Seconds();

		public WorkflowApiClient(Uri server, string apiKey, CancellationToken globalCancellationToken = default, System.Net.IWebProxy proxy = null)
		{
			Server = server;
			ApiKey = apiKey;

			HttpClient = new HttpClientWrapper(globalCancellationToken, proxy);
			HttpClient.SetAuthorization(apiKey);

			Logger = LogManager.GetLogger("Workflow " + server.Host);

			// A sixth concurrent caller waits asynchronously until another call releases its slot.
			ConcurrentLimit = new SemaphoreSlim(DefaultMaxConcurrent);
		}

		protected SemaphoreSlim ConcurrentLimit { get; }

		public Uri Server { get; }
		protected String ApiKey { get; }

		protected HttpClientWrapper HttpClient { get; }

		protected Logger Logger { get; }

		public async Task<GetListResponse> GetLocalDeviceListAsync()
		{
			await ConcurrentLimit.WaitAsync().ConfigureAwait(false);
			try
			{
				// The relative path is resolved against Server, so if Server has no trailing slash
				// its last path segment is replaced.
				var url = new Uri(
					Server,
					"Services/printapi/v1/localdevices/getlist");


				var result = await HttpClient.GetAsync<GetListResponse>(url, Timeout).ConfigureAwait(false);

				return result;
			}
			finally
			{
				ConcurrentLimit.Release();
			}
		}

		public async Task<IEnumerable<KeyValuePair<string, object>>> GetLocalDeviceInfoAsync(int deviceId)
		{
			await ConcurrentLimit.WaitAsync().ConfigureAwait(false);
			try
			{
				var url = new Uri(
					Server,
					$"Services/printapi/v1/localdevices/getdeviceinfo/?ids={deviceId}");

				Logger.Info($"Querying {url}");

				var result = await HttpClient.GetJsonPathDictionaryAsync(url, Timeout).ConfigureAwait(false);

				return result;
			}
			finally
			{
				ConcurrentLimit.Release();
			}
		}

		public override string ToString()
		{
			return Server.ToString();
		}

		/// <summary>
		/// This is an explicit implementation, so callers must cast to IDisposable to release the
		/// wrapper.
		/// </summary>
		void IDisposable.Dispose()
		{
			((IDisposable)HttpClient).Dispose();
		}

		/// <summary>
		/// Equality uses only the server and API key and ignores the proxy and cancellation token.
		/// </summary>
		public bool Equals(WorkflowApiClient other)
		{
			if (other is WorkflowApiClient otherWorkflow)
			{
				return EqualityComparer<Uri>.Default.Equals(Server, otherWorkflow.Server) &&
					   ApiKey == otherWorkflow.ApiKey;
			}

			return false;
		}
	}
}
