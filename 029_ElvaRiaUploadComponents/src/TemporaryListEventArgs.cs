/*
 * Generic event arguments carrying one settable Data value of type T.
 */
using System;

namespace ElvaRia.Upload.Components
{
    public class TemporaryListEventArgs<T> : EventArgs
    {
        public T Data { get; set; }
    }
}
