/*
 * Input for a library data manager, holding the root category model to start from.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryDataManagerParameter
    {
        public LibraryCategoryModel RootLibraryCategoryModel
        {
            get;
            set;
        }
    }
}
