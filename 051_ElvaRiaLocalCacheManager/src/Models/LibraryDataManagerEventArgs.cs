/*
 * Event data carrying an Exception and a parameter object that wraps the root library category.
 */
using System;

namespace ElvaRia.LocalCache.Manager.Models
{
    internal class LibraryDataManagerEventArgs : EventArgs
    {
        public LibraryDataManagerParameter Parameter { get; set; }
        public Exception Exception { get; set; }
    }
    internal class LibraryDataManagerParameter
    {
        public LibraryCategory RootLibraryCategoryModel { get; set; }
    }
}
