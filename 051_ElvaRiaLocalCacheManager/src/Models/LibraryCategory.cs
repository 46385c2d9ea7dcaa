/*
 * Models a category node in a tree: child categories and videos sit in observable collections, and
 * both collections are created in the constructor so they are never null after construction.
 * GetSelectedVideos walks the tree depth-first and yields the videos whose Selected flag is true.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ElvaRia.LocalCache.Manager.Models
{
    public class LibraryCategory : LibraryBaseData
    {
        private ObservableCollection<LibraryCategory> _libraryCategories;
        private ObservableCollection<LibraryVideo> _libraryVideos;

        /// <summary>
        /// Replacing the collection raises "LibraryCategories"; adding to or removing from the
        /// existing collection raises only that collection's own events.
        /// </summary>
        public ObservableCollection<LibraryCategory> LibraryCategories
        {
            get { return _libraryCategories; }
            set
            {
                if (_libraryCategories != value)
                {
                    _libraryCategories = value;
                    OnPropertyChanged("LibraryCategories");
                }
            }
        }

        public ObservableCollection<LibraryVideo> LibraryVideos
        {
            get { return _libraryVideos; }
            set
            {
                if (_libraryVideos != value)
                {
                    _libraryVideos = value;
                    OnPropertyChanged("LibraryVideos");
                }
            }
        } 

        public LibraryCategory()
        {
            _libraryCategories = new ObservableCollection<LibraryCategory>();
            _libraryVideos = new ObservableCollection<LibraryVideo>();
        }

        /// <summary>
        /// Results are lazy: child categories are walked first, each recursively, and only then
        /// come this category's own selected videos. The order can shift if either collection
        /// changes between enumerations.
        /// </summary>
        public IEnumerable<LibraryVideo> GetSelectedVideos()
        {
            // The second OrderBy re-sorts by Title, and because OrderBy is stable, ties keep the
            // Id order. For example, (Id 3, "B"), (Id 1, "B"), (Id 2, "A") comes out as 2, 1, 3.
            foreach (var lcm in LibraryCategories.OrderBy(lcm => lcm.Id).OrderBy(lcm => lcm.Title))
                foreach (var lrm in lcm.GetSelectedVideos())
                        yield return lrm;

            foreach (var lrm in LibraryVideos.OrderBy(lrm => lrm.Id).OrderBy(lrm => lrm.Title))
                if (lrm.Selected != null && (bool) lrm.Selected)
                    yield return lrm;
        }
    }
}
