/*
 * Plain holder pairing a URI with whether it exists, its length and a stream.
 */
using System;

namespace ElvaRia.Upload.Components
{
    public class UriData
    {
        public Uri Uri { get; set; }

        public bool Exists { get; set; }

        public long Length { get; set; }

        public System.IO.Stream Stream { get; set; }
    }
}
