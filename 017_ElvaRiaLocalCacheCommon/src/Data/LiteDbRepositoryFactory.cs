/*
 * Wraps one LiteDB database file and hands out its collections by name, either typed or as raw
 * BSON documents. Collection lookups and drops check the disposed flag first, and throw once
 * Dispose has released the database and set that flag.
 */
using System;
using System.IO;
using LiteDB;

namespace ElvaRia.LocalCache.Common.Data
{
    public class LiteDbRepositoryFactory : ILiteDbRepositoryFactory
    {
        private readonly LiteDatabase _db;

        /// <summary>
        /// Protected so derived classes share the same flag that CheckDisposed reads.
        /// </summary>
        protected bool Disposed;

        /// <summary>
        /// The file path is built with Path.Combine, so each factory owns one database for its
        /// whole lifetime.
        /// </summary>
        public LiteDbRepositoryFactory(string path, string fileName)
        {
            // Direct mode holds the file for this instance alone.
            _db = new LiteDatabase(new ConnectionString
            {
                Filename = Path.Combine(path, fileName),
                Connection = ConnectionType.Direct
            });
        }

        public ILiteCollection<BsonDocument> GetCollection(string name)
        {
            CheckDisposed();

            return _db.GetCollection(name);
        }


        public ILiteCollection<T> GetCollection<T>(string name)
        {
            CheckDisposed();

            return _db.GetCollection<T>(name);
        }

        public bool DropCollection(string name)
        {
            CheckDisposed();

            return _db.DropCollection(name);
        }

        public bool BeginTransaction()
        {
            return _db.BeginTrans();
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // Tells the runtime to skip finalization for this instance, such as a finalizer a
            // derived class adds.
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Derived overrides should call this base version so that the database is released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (Disposed)
                return;

            // The database is disposed only on an explicit Dispose call.
            if (disposing)
            {
                // free managed resources
                _db.Dispose();
            }

            // Set on every path, so repeated Dispose calls do nothing and CheckDisposed throws
            // afterwards.
            Disposed = true;
        }

        protected void CheckDisposed()
        {
            if (Disposed)
            {
                throw new ObjectDisposedException(typeof (LiteDbRepositoryFactory).FullName);
            }
        }
    }
}
