using System;

namespace ElvaRia.LocalCache.Caching.ReferenceCounter
{
    /// <summary>
    /// A Reference for a <see cref="ReferenceCounter{T}"/> instance of <typeparamref name="T"/>
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class RefCounterReference<T> : IDisposable where T : IDisposable
    {
        /// <summary>
        /// Supplied by the owner and run on every Dispose call.
        /// </summary>
        private readonly Action _onDispose;

        /// <summary>
        /// The value of <typeparamref name="T"/>
        /// </summary>
        public T Value { get; }

        /// <summary>
        /// Creates a new instance of the <see cref="RefCounterReference{T}"/>
        /// </summary>
        /// <param name="value">Underlying value</param>
        /// <param name="onDispose">Call back to call on dispose</param>
        public RefCounterReference(T value, Action onDispose)
        {
            Value = value;
            _onDispose = onDispose;
        }
        
        /// <summary>
        /// Disposes the instance
        /// <remarks>Should not be use to dispose the value</remarks>
        /// </summary>
        public void Dispose()
        {
            // Runs the callback on each call and does not dispose Value. Each reference should
            // therefore be disposed exactly once.
            _onDispose.Invoke();
        }
    }
}
