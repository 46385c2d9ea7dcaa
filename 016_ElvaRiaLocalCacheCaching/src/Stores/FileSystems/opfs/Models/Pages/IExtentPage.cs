/*
 * Linked page holding a list of extents; CreateExtent builds one from an object block index and
 * start block.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public interface IExtentPage : IOpfsLinkedPage
    {
        bool IsFull { get; }
        List<OpfsExtent> Extents { get; }

        OpfsExtent CreateExtent(uint objectBlockIndex, uint startBlock);
    }
}
