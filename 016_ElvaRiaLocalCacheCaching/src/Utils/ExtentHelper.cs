using System.Collections.Generic;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;

namespace ElvaRia.LocalCache.Caching.Utils
{
    /// <summary>
    /// Extents are stored one after another, OpfsExtent.Length bytes each.
    /// </summary>
    public static class ExtentHelper
    {
        public static List<OpfsExtent> ReadExtents(ByteReader reader, int count, IExtentPage page)
        {
            var extents = new List<OpfsExtent>(count);
            for (var i = 0; i < count; i++)
            {
                var extent = OpfsExtent.Create(reader.ReadBytes(OpfsExtent.Length));
                extent.Page = page;
                extents.Add(extent);
            }

            return extents;
        }

        public static void WriteExtents(ByteWriter writer, IEnumerable<OpfsExtent> extents)
        {
            foreach (var extent in extents)
            {
                writer.Write(extent.GetBytes());
            }
        }
    }
}
