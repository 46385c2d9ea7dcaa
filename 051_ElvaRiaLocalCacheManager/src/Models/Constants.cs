/*
 * Holds the root category id, its parent id, and the sorting-tag prefixes for categories and
 * videos.
 */
namespace ElvaRia.LocalCache.Manager.Models
{
    internal class Constants
    {
        //Root data
        public const int ROOT_CATEGORY_ID = 0;
        public const int ROOT_CATEGORY_PARENT_ID = -1;

        //Sorting tag
        public const string SORTING_TAG_CATEGORY_PREFIX = "1_";
        public const string SORTING_TAG_VIDEO_PREFIX = "2_";
    }
}
