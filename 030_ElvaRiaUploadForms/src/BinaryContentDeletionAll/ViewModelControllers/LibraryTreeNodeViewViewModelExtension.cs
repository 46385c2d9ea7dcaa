/*
 * Keeps a check-state update on a tree node from re-entering itself. Both UpdateIsChecked
 * overloads, one for category nodes and one for record nodes, share a single static list of nodes
 * whose update is in progress. A node is added before the caller's action runs and removed
 * afterwards, so a nested call for that same node returns at once while calls for other nodes
 * still run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    internal static class LibraryTreeNodeViewViewModelExtension
    {
        #region Fields (1)

        /// <summary>
        /// One list shared by both overloads and by every caller. It holds the nodes whose
        /// updateMethod is running right now.
        /// </summary>
        private static List<LibraryTreeNodeViewViewModel> isCheckedUpdatingList;

        #endregion Fields

        #region Constructors (1)

        static LibraryTreeNodeViewViewModelExtension()
        {
            isCheckedUpdatingList = new List<LibraryTreeNodeViewViewModel>();
        }

        #endregion Constructors

        #region Methods (2)

        // Public Methods (2) 

        public static void UpdateIsChecked(this LibraryCategoryTreeNodeViewViewModel viewModel, Action<LibraryCategoryTreeNodeViewViewModel> updateMethod)
        {
            // Contains goes by the node's equality. If an update for this node starts another
            // update for the same node, the inner call returns here and does nothing, so the
            // update does not recurse.
            if (isCheckedUpdatingList.Contains(viewModel))
            {
                return;
            }
            try
            {
                isCheckedUpdatingList.Add(viewModel);
                updateMethod(viewModel);
            }
            finally
            {
                // Removal is in finally, so an exception thrown by updateMethod does not leave the
                // node in the list, where it would block every later update for it.
                isCheckedUpdatingList.Remove(viewModel);

            }
        }

        public static void UpdateIsChecked(this LibraryRecordTreeNodeViewViewModel viewModel, Action<LibraryRecordTreeNodeViewViewModel> updateMethod)
        {
            if (isCheckedUpdatingList.Contains(viewModel))
            {
                return;
            }
            try
            {
                isCheckedUpdatingList.Add(viewModel);
                updateMethod(viewModel);
            }
            finally
            {
                isCheckedUpdatingList.Remove(viewModel);

            }
        }

        public static List<LibraryTreeNodeViewViewModel> IsCheckedUpdatingList
        {
            get
            {
                return isCheckedUpdatingList;
            }
        }
        #endregion Methods

    }
}
