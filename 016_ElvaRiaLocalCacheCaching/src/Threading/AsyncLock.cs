/*
 * A single-holder async lock over one SemaphoreSlim. One Releaser is created up front and wrapped
 * in an already-completed task, so every lock hands back that same object. When the wait finishes
 * synchronously, the cached task is returned without allocating. Otherwise a continuation yields
 * the releaser once the semaphore is acquired.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

// ReSharper disable once CheckNamespace
namespace ElvaRia.LocalCache.Caching.Threading
{
    public sealed class AsyncLock
    { 
        private readonly Task<IDisposable> m_releaser;
        private readonly SemaphoreSlim m_semaphore = new SemaphoreSlim(1, 1);
 
        public AsyncLock()
        {
	        m_releaser = Task.FromResult((IDisposable)new Releaser(this));
        }
 
        public Task<IDisposable> LockAsync()
        {
	        var wait = m_semaphore.WaitAsync();
	        // The fast path applies when the semaphore was free, so no continuation is needed.
	        return wait.IsCompleted ? m_releaser : WaitAndReturnReleaserAsync(wait);
        }
	
        private sealed class Releaser : IDisposable
        {
	        private readonly AsyncLock m_toRelease;
 
	        internal Releaser(AsyncLock toRelease) { m_toRelease = toRelease; }

	        public void Dispose()
	        {
		        m_toRelease.m_semaphore.Release();
	        }
        }
        
        private Task<IDisposable> WaitAndReturnReleaserAsync(Task wait)
        {
            // The releaser is passed as state, so the lambda captures nothing.
            // ExecuteSynchronously runs it on the thread that completes the wait.
            return wait.ContinueWith((_, state) => (IDisposable)state,
                   m_releaser.Result, CancellationToken.None,
                   TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);
        }
    }
}
