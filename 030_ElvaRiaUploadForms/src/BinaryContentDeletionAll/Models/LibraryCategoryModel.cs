/*
 * A node in a category tree that holds child categories and records, both of which start as empty
 * collections in the constructor. GetSelectedLibraryRecordModels walks the tree lazily and
 * recursively, depth first. It returns every child category's selected records before this node's
 * own selected records. Both property setters notify only when a different collection instance is
 * assigned.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class LibraryCategoryModel : LibraryDataModel
    {
        public LibraryCategoryModel()
            : base()
        {
            libraryCategoryModels = new ObservableCollection<LibraryCategoryModel>();
            libraryRecordModels = new ObservableCollection<LibraryRecordModel>();
        }

        private ObservableCollection<LibraryCategoryModel> libraryCategoryModels;

        public IEnumerable<LibraryRecordModel> GetSelectedLibraryRecordModels()
        {
            // The second OrderBy replaces the first as the primary key, so children are sorted by
            // Title. Because OrderBy is stable, equal titles keep their Id order: ids 5 "A", 2 "A"
            // and 1 "B" come out as 2, 5, 1.
            foreach (LibraryCategoryModel category in this.LibraryCategoryModels.OrderBy(lcm => lcm.Id).OrderBy(lcm => lcm.Title))
            {
                foreach (LibraryRecordModel record in category.GetSelectedLibraryRecordModels())
                {
                    yield return record;
                }
            }

            foreach (LibraryRecordModel record in this.LibraryRecordModels.OrderBy(lrm => lrm.Id).OrderBy(lrm => lrm.Title))
            {
                // Selected is nullable, and null counts as not selected, so only records whose
                // Selected is true are yielded.
                if (record.Selected == null || record.Selected == false)
                    continue;

                yield return record;
            }
        }

        public ObservableCollection<LibraryCategoryModel> LibraryCategoryModels
        {
            get { return libraryCategoryModels; }
            set
            {
                if (libraryCategoryModels != value)
                {
                    libraryCategoryModels = value;
                    OnPropertyChanged("LibraryCategoryModels");
                }
            }
        }

        private ObservableCollection<LibraryRecordModel> libraryRecordModels;

        public ObservableCollection<LibraryRecordModel> LibraryRecordModels
        {
            get { return libraryRecordModels; }
            set
            {
                if (libraryRecordModels != value)
                {
                    libraryRecordModels = value;
                    OnPropertyChanged("LibraryRecordModels");
                }
            }
        }
    }
}
