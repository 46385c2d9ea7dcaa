/*
 * Page with a ushort index and left and right neighbour page indexes, set from other linked pages.
 */
namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public interface IOpfsLinkedPage : IOpfsPage
    {
        ushort Index { get; }

        PageIndex Left { get; }
        PageIndex Right { get; }

        void SetRightPage(IOpfsLinkedPage page);
        void SetLeftPage(IOpfsLinkedPage page);
    }
}
