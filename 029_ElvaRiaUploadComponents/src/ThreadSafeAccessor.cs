using System;
using System.Threading;

namespace ElvaRia.Upload.Components
{
	/// <summary>
	/// Easy to use the integers' atomic access: Interlocked.CompareExchange(ref _responseErrorCode, 0, 1);
	/// </summary>
	public static class ThreadSafeAccessor
	{
		/// <summary>
		/// The shared int must only ever hold IDLE or BUSY. With any other value, CompareExchange
		/// never succeeds and an untimed acquire never returns.
		/// </summary>
		public const int IDLE = 0;
		public const int BUSY = 1;

		/// <summary>
		/// check the access token and waiting till the access is available.
		/// </summary>
		/// <param name="accessToken">the access token</param>
		/// <param name="timeout">timeout in millisecond. If it's -1, then no timeout.</param>
		/// <returns>if the access is acquired</returns>
		public static bool AcquireAccess(ref int accessToken, int timeout)
		{
			var isAcquired = false;
			DateTime? endTime = null;
			if (timeout != -1)
			{
				endTime = DateTime.Now.AddMilliseconds(timeout);
			}
			// Spins without sleeping or yielding, so a waiter keeps a CPU busy until it acquires
			// or the deadline passes. A timeout of 0 still makes one attempt.
			do
			{
				isAcquired = Interlocked.CompareExchange(ref accessToken, BUSY, IDLE) == IDLE;
				if (!isAcquired && endTime != null && DateTime.Now > endTime)
				{
					break;
				}
			} while (!isAcquired);
			return isAcquired;
		}
		/// <summary>
		/// check the access token and waiting till the access is available.
		/// </summary>
		/// <param name="accessToken"></param>
		/// <returns></returns>
		public static bool AcquireAccess(ref int accessToken)
		{
			return AcquireAccess(ref accessToken, -1);
		}
		/// <summary>
		/// Return the access to the access token queue.
		/// </summary>
		/// <param name="accessToken">the access token</param>
		public static void ReturnAccess(ref int accessToken)
		{
			// Only changes BUSY to IDLE, so releasing an idle token does nothing. Ownership is not
			// tracked, so any thread can release the token.
			Interlocked.CompareExchange(ref accessToken, IDLE, BUSY);
		}

		/// <summary>
		/// Do the action with exclusive thread access.
		/// </summary>
		/// <param name="accessToken"></param>
		/// <param name="action"></param>
		public static void AccessExclusively(ref int accessToken, Action action)
		{
			// The untimed acquire only returns once the token is held, so the finally block
			// releases a token this call actually took.
			try
			{
				AcquireAccess(ref accessToken);

				action.Invoke();
			}
			finally
			{
				ReturnAccess(ref accessToken);
			}
		}
		/// <summary>
		/// Do the action with exclusive thread access.
		/// </summary>
		/// <param name="accessToken"></param>
		/// <param name="timeout">timeout in millisecond. If it's -1, then no timeout.</param>
		/// <param name="action"></param>
		public static bool AccessExclusively(ref int accessToken, int timeout, Action action)
		{
			if (!AcquireAccess(ref accessToken, timeout))
			{
				return false;
			}
			try
			{
				action.Invoke();

				return true;
			}
			finally
			{
				ReturnAccess(ref accessToken);
			}
		}

	}
}
