/*
 * Gives each key its own one-slot SemaphoreSlim, so callers with different keys never block each
 * other. Each semaphore is created on first request and carries a count of current holders and
 * waiters. It is removed from the dictionary once that count drops to zero. The dictionary is
 * touched only under a lock on itself, while the wait on the semaphore happens outside it.
 * Disposing the returned Releaser decrements the count and releases the semaphore. A cancelled
 * wait only decrements, because nothing was acquired.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

// ReSharper disable once CheckNamespace
namespace ElvaRia.LocalCache.Caching.Threading
{
	/// A Duplicate lock that supports async.  Suitable for ensuring no two tasks concurrently access the same resource.
	public sealed class AsyncDuplicateLock
	{
		/// The default IAsyncDuplicateLock instance.
		public static AsyncDuplicateLock<Object> Default = new AsyncDuplicateLock<Object>();
	}

	public sealed class AsyncDuplicateLock<TKey>
	{
		private sealed class RefCounted<T>
		{
			public RefCounted(T value)
			{
				RefCount = 1;
				Value = value;
			}

			public int RefCount { get; set; }

			public T Value { get; }
		}

		private readonly Dictionary<TKey, RefCounted<SemaphoreSlim>> _semaphoreSlims = new Dictionary<TKey, RefCounted<SemaphoreSlim>> ();

		private SemaphoreSlim GetOrCreate(TKey key)
		{
			RefCounted<SemaphoreSlim> item;
			lock (_semaphoreSlims)
			{
				if (_semaphoreSlims.TryGetValue (key, out item))
				{
					// Counts waiters as well as holders, so the entry stays in the dictionary
					// while anyone is still queued on it.
					++item.RefCount;
				}
				else
				{
					item = new RefCounted<SemaphoreSlim>(new SemaphoreSlim (1, 1));
					_semaphoreSlims[key] = item;
				}
			}

			return item.Value;
		}

		public IDisposable Lock(TKey key)
		{
			return Lock (key, CancellationToken.None);
		}

		public IDisposable Lock (TKey key, CancellationToken cancellationToken)
		{
			var semaphore = GetOrCreate (key);
			try
			{
				semaphore.Wait (cancellationToken);
			}
			catch (OperationCanceledException)
			{
				// The count was raised in GetOrCreate, so it must be undone here. The semaphore is
				// not released because the wait never got it.
				OnDisposed (key, true);
				throw;
			}
			return new Releaser (key, this);
		}

		public Task<IDisposable> LockAsync (TKey key)
		{
			return LockAsync (key, CancellationToken.None);
		}

		public async Task<IDisposable> LockAsync (TKey key, CancellationToken cancellationToken)
		{
			try {
				await GetOrCreate (key).WaitAsync (cancellationToken).ConfigureAwait (false);
				return new Releaser (key, this);
			} catch (OperationCanceledException) {
				OnDisposed (key, true);
				throw;
			}
		}

		private sealed class Releaser : IDisposable
		{
			private readonly AsyncDuplicateLock<TKey> _locker;
			private readonly TKey _key;
			
			public Releaser(TKey key, AsyncDuplicateLock<TKey> locker)
			{
				_key = key;
				_locker = locker;
			}

			public void Dispose()
			{
				_locker.OnDisposed (_key, false);
			}
		}
		
		private void OnDisposed (TKey key, bool cancelled)
		{
			RefCounted<SemaphoreSlim> item;
			lock (_semaphoreSlims)
			{
				item = _semaphoreSlims[key];
				--item.RefCount;
				// Zero means no caller holds or waits on this key, so a later request makes a
				// fresh semaphore.
				if (item.RefCount == 0)
					_semaphoreSlims.Remove (key);
			}

			// Release happens after leaving the dictionary lock, so a woken waiter doesn't contend
			// with it.
			if (!cancelled)
				item.Value.Release();
		}
	}
}
