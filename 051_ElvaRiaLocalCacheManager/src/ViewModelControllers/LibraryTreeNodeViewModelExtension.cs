/*
 * Keeps check-state updates from re-entering themselves. Each UpdateIsChecked overload puts the
 * node in a shared static list, runs the given update, then removes the node in a finally block. A
 * call for the same node that arrives while that node's update is still running returns without
 * doing anything.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.LocalCache.Manager.ViewModels;

using Action = System.Action;

namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
  static internal class LibraryTreeNodeViewModelExtension
  {
    #region Private/Protected/Internal Fields

    /// <summary>
    /// Shared by category and video nodes alike. Membership uses the node's Equals, and a node
    /// stays in the list only while its own update runs.
    /// </summary>
    private static List<LibraryTreeNodeViewModel> _isCheckedUpdatingList = null;

    #endregion

    #region Public Properties

    public static List<LibraryTreeNodeViewModel> IsCheckedUpdatingList
    {
      get { return _isCheckedUpdatingList; }
    }

    #endregion

    #region Constructors

    static LibraryTreeNodeViewModelExtension()
    {
      _isCheckedUpdatingList = new List<LibraryTreeNodeViewModel>();
    }

    #endregion

    #region Public Methods

    public static void UpdateIsChecked(this LibraryCategoryNodeViewModel cnViewModel, Action<LibraryCategoryNodeViewModel> updateMethod)
    {
      // Stops a second update of this node from starting when the update it runs raises a change
      // that comes back to the same node.
      if (LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Contains(cnViewModel))
      {
        return;
      }

      try
      {
        LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Add(cnViewModel);

        updateMethod(cnViewModel);
      }
      finally
      {
        // Removal in finally means an exception from updateMethod cannot leave the node blocked
        // for later updates.
        LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Remove(cnViewModel);
      }
    }

    public static void UpdateIsChecked(this LibraryVideoNodeViewModel vnViewModel, Action<LibraryVideoNodeViewModel> updateMethod)
    {
      if (LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Contains(vnViewModel))
      {
        return;
      }

      try
      {
        LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Add(vnViewModel);

        updateMethod(vnViewModel);
      }
      finally
      {
        LibraryTreeNodeViewModelExtension._isCheckedUpdatingList.Remove(vnViewModel);
      }
    }

    #endregion

    #region Private/Protected/Internal Methods

    #endregion
  }
}
