/*
 * Shared constants for the category tree's root id and parent id, and two sorting-tag prefixes.
 */
using System;


namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class Constants
    {
        public const Int32 ROOT_CATEGORY_ID = 0;
        public const Int32 ROOT_CATEGORY_PARENT_ID = -1;

        /// <summary>
        /// Under string comparison "1_" sorts before "2_".
        /// </summary>
        public const String SORTING_TAG_CATEGORY_PREFIX = "1_";
        public const String SORTING_TAG_VIDEO_PREFIX = "2_";
    }
}
