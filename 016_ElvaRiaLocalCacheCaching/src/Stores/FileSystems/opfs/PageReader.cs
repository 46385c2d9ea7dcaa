/*
 * Loads pages by block id once and caches them: the first request reads the block's bytes and
 * passes typeof(T) and those bytes to the caller's factory, and later requests return the cached
 * page.
 */
using System;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    internal class PageReader
    {
        private readonly BlockStore _blockStore;
        private readonly System.Collections.Generic.Dictionary<uint, IOpfsPage> _pageCache =
            new System.Collections.Generic.Dictionary<uint, IOpfsPage>();


        public PageReader(BlockStore blockStore)
        {
            _blockStore = blockStore;
        }

        public T GetPage<T>(uint blockId, Func<Type, byte[], T> createPageFunc) where T : IOpfsPage
        {
            if (_pageCache.TryGetValue(blockId, out var page))
            {
                // A cached page is cast, not rebuilt, so asking for the same id with a different T
                // throws InvalidCastException.
                return (T)page;
            }

            var bytes = _blockStore.ReadBlock(blockId);

            var type = typeof(T);
            var entry = createPageFunc(type, bytes);

            _pageCache.Add(blockId, entry);
            return entry;
        }
    }
}
