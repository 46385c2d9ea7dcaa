/*
 * Shared base for chained pages. It stores each page's position in its chain and PageIndex links
 * to its neighbours. The links can be set only once, which keeps a chain from being silently
 * relinked.
 */
using System;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models;
using ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    /// <summary>
    /// Page that is linked to a left and a right page in a chain
    /// </summary>
    public abstract class OpfsLinkedPage : OpfsBasePage, IOpfsLinkedPage
    {
        /// <summary>
        /// Index in the chain
        /// </summary>
        public ushort Index { get; set; }
        /// <summary>
        /// Throws if a right link exists. It records the other page's chain index and page id.
        /// </summary>
        public void SetRightPage(IOpfsLinkedPage page)
        {
            if (!Right.IsEmpty) throw new InvalidOperationException("Page already has a right link");
            Right = new PageIndex(page.Index, page.PageId);
        }

        public void SetLeftPage(IOpfsLinkedPage page)
        {
            if (!Left.IsEmpty) throw new InvalidOperationException("Page already has a left link");
            Left = new PageIndex(page.Index, page.PageId);
        }

        /// <summary>
        /// Empty means no neighbour. The protected setters let subclass Create methods restore
        /// links read from disk.
        /// </summary>
        public PageIndex Left { get; protected set; } = PageIndex.Empty;
        public PageIndex Right { get; protected set; } = PageIndex.Empty;

        protected OpfsLinkedPage(ushort index, uint pageId) : base(pageId)
        {
            Index = index;
        }
    }
}
