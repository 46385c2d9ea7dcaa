/*
 * Signals that an item was added under a key the store already holds, and wraps the underlying
 * store error.
 */
using System;

namespace ElvaRia.Upload.Components.DataStore
{
    public class DuplicateKeyException : Exception
    {
        public DuplicateKeyException(string key, Exception innerException)
            : base(String.Format("Item with key `{0}` already exists", key), innerException)
        {
        }
    }
}
