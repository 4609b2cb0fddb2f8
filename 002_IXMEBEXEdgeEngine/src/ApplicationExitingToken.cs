/*
 * Wraps a cancellation source that marks application shutdown: Signal cancels it, and the implicit
 * conversion lets the wrapper be passed wherever a CancellationToken is expected.
 */
using System;
using System.Threading;

namespace IXMEBEX.Edge.Engine
{
	public class ApplicationExitingToken : IDisposable
	{
		/// <summary>
		/// None has no source, so Signal, Dispose and the checks do nothing, and it converts to
		/// CancellationToken.None.
		/// </summary>
		public static ApplicationExitingToken None { get; } = new ApplicationExitingToken(null);

		private readonly CancellationTokenSource _cancellation;

		public ApplicationExitingToken() : this(new CancellationTokenSource())
		{
		}

		private ApplicationExitingToken(CancellationTokenSource source)
		{
			_cancellation = source;
		}

		public void Signal() => _cancellation?.Cancel();

		/// <summary>
		/// A null wrapper also converts to CancellationToken.None.
		/// </summary>
		public static implicit operator CancellationToken(ApplicationExitingToken appExit) => appExit?._cancellation?.Token ?? CancellationToken.None;

		public bool IsCancellationRequested => _cancellation?.Token.IsCancellationRequested == true;

		public void ThrowIfCancellationRequested() => _cancellation?.Token.ThrowIfCancellationRequested();

		public void Dispose() => _cancellation?.Dispose();
	}
}
