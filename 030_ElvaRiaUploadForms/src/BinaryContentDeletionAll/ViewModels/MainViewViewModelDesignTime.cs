/*
 * Builds a fixed, fully populated main view model so the view can show sample content without any
 * running services. The constructor assigns a fresh MainContentViewViewModel, appends four record
 * lists (one per RecordListTypes value), and then fills the error and notification banners. Each
 * record list gets a command panel, a message panel and its own sample library tree.
 * CreateSampleLibraryData is called once per list and returns a new tree each time, so no node is
 * shared between lists. Every button command is an EmptyCommand built with a null argument, and
 * nothing is loaded from outside.
 */
#region

using System.Windows;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands;
using ElvaRia.Upload.Forms.ViewModels;

#endregion

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    /// <summary>
    /// Derives from MainViewViewModel so it can stand in wherever that type is expected. It only
    /// sets inherited properties and keeps no state of its own.
    /// </summary>
    internal class MainViewViewModelDesignTime : MainViewViewModel
    {
        /// <summary>
        /// Order matters here. MainContentViewViewModel is assigned before any list is added,
        /// because each Add goes through that new instance and would throw a NullReferenceException
        /// if it were still null. The lists are appended as All, Removed, Pending, Failed, which is
        /// their order in RecordListViewViewModels.
        /// </summary>
        public MainViewViewModelDesignTime()
        {
            // The Add calls below rely on the MainContentViewViewModel constructor creating
            // RecordListViewViewModels, since nothing here creates that collection.
            MainContentViewViewModel = new MainContentViewViewModel();
            // All list: the command panel is Visible and the message panel Collapsed, so this
            // sample puts the start button on show and hides the cancel message. Object
            // initializers run after each constructor, so every nested view model is fully built
            // before it is assigned to its parent property. RecordListMessage holds the literal
            // text of an enum member name, not a value computed from RecordListType.
            MainContentViewViewModel.RecordListViewViewModels.Add(new RecordListViewViewModel
                                                                      {
                                                                          RecordListControlViewViewModel = new RecordListControlViewViewModel
                                                                                                               {
                                                                                                                   RecordListControlCommandViewViewModel = new RecordListControlCommandViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   StartCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                   {
                                                                                                                                                                                                       Text = "Delete selected videos",
                                                                                                                                                                                                       Command = new EmptyCommand(null)
                                                                                                                                                                                                   }
                                                                                                                               },
                                                                                                                   RecordListControlCommandViewVisibility = Visibility.Visible,
                                                                                                                   RecordListControlMessageViewViewModel = new RecordListControlMessageViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   RecordListMessage = "RecordListTypes.All",
                                                                                                                                                                   StopCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                  {
                                                                                                                                                                                                      Text = "Cancel",
                                                                                                                                                                                                      Command = new EmptyCommand(null)
                                                                                                                                                                                                  }
                                                                                                                               },
                                                                                                                   RecordListControlMessageViewVisibility = Visibility.Collapsed
                                                                                                               },
                                                                          LibraryCategoryTreeNodeViewViewModel = CreateSampleLibraryData(),
                                                                          RecordListViewTitle = "All Videos",
                                                                          RecordListType = RecordListTypes.All
                                                                      });
            // Removed list: the mirror of the All list, with the command panel Collapsed and the
            // message panel Visible, so this sample covers the message-only layout.
            MainContentViewViewModel.RecordListViewViewModels.Add(new RecordListViewViewModel
                                                                      {
                                                                          RecordListControlViewViewModel = new RecordListControlViewViewModel
                                                                                                               {
                                                                                                                   RecordListControlCommandViewViewModel = new RecordListControlCommandViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   StartCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                   {
                                                                                                                                                                                                       Text = "Delete selected videos",
                                                                                                                                                                                                       Command = new EmptyCommand(null)
                                                                                                                                                                                                   }
                                                                                                                               },
                                                                                                                   RecordListControlCommandViewVisibility = Visibility.Collapsed,
                                                                                                                   RecordListControlMessageViewViewModel = new RecordListControlMessageViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   RecordListMessage = "RecordListTypes.Removed",
                                                                                                                                                                   StopCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                  {
                                                                                                                                                                                                      Text = "Cancel",
                                                                                                                                                                                                      Command = new EmptyCommand(null)
                                                                                                                                                                                                  }
                                                                                                                               },
                                                                                                                   RecordListControlMessageViewVisibility = Visibility.Visible
                                                                                                               },
                                                                          LibraryCategoryTreeNodeViewViewModel = CreateSampleLibraryData(),
                                                                          RecordListViewTitle = "Removed",
                                                                          RecordListType = RecordListTypes.Removed
                                                                      });
            // Pending list: both the command panel and the message panel are Visible, so this
            // sample has both on show at once.
            MainContentViewViewModel.RecordListViewViewModels.Add(new RecordListViewViewModel
                                                                      {
                                                                          RecordListControlViewViewModel = new RecordListControlViewViewModel
                                                                                                               {
                                                                                                                   RecordListControlCommandViewViewModel = new RecordListControlCommandViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   StartCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                   {
                                                                                                                                                                                                       Text = "Delete selected videos",
                                                                                                                                                                                                       Command = new EmptyCommand(null)
                                                                                                                                                                                                   }
                                                                                                                               },
                                                                                                                   RecordListControlCommandViewVisibility = Visibility.Visible,
                                                                                                                   RecordListControlMessageViewViewModel = new RecordListControlMessageViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   RecordListMessage = "RecordListTypes.Pending",
                                                                                                                                                                   StopCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                  {
                                                                                                                                                                                                      Text = "Cancel",
                                                                                                                                                                                                      Command = new EmptyCommand(null)
                                                                                                                                                                                                  }
                                                                                                                               },
                                                                                                                   RecordListControlMessageViewVisibility = Visibility.Visible
                                                                                                               },
                                                                          LibraryCategoryTreeNodeViewViewModel = CreateSampleLibraryData(),
                                                                          RecordListViewTitle = "Pending",
                                                                          RecordListType = RecordListTypes.Pending
                                                                      });
            // Failed list: both panels are Collapsed. Across All, Removed, Pending and Failed, the
            // four lists cover all four on/off combinations of the two panels.
            MainContentViewViewModel.RecordListViewViewModels.Add(new RecordListViewViewModel
                                                                      {
                                                                          RecordListControlViewViewModel = new RecordListControlViewViewModel
                                                                                                               {
                                                                                                                   RecordListControlCommandViewViewModel = new RecordListControlCommandViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   StartCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                   {
                                                                                                                                                                                                       Text = "Delete selected videos",
                                                                                                                                                                                                       Command = new EmptyCommand(null)
                                                                                                                                                                                                   }
                                                                                                                               },
                                                                                                                   RecordListControlCommandViewVisibility = Visibility.Collapsed,
                                                                                                                   RecordListControlMessageViewViewModel = new RecordListControlMessageViewViewModel
                                                                                                                                                               {
                                                                                                                                                                   RecordListMessage = "RecordListTypes.Failed",
                                                                                                                                                                   StopCommandViewViewModel = new ButtonViewModel
                                                                                                                                                                                                  {
                                                                                                                                                                                                      Text = "Cancel",
                                                                                                                                                                                                      Command = new EmptyCommand(null)
                                                                                                                                                                                                  }
                                                                                                                               },
                                                                                                                   RecordListControlMessageViewVisibility = Visibility.Collapsed
                                                                                                               },
                                                                          LibraryCategoryTreeNodeViewViewModel = CreateSampleLibraryData(),
                                                                          RecordListViewTitle = "Failed",
                                                                          RecordListType = RecordListTypes.Failed
                                                                      });
            // The error banner sets MessageVisibility to Visible explicitly. Visible is also what
            // a fresh MessageViewViewModel reports, since it is the zero value of Visibility and
            // that class does not initialise the field.
            ErrorMessageViewViewModel = new MessageViewViewModel
                                            {
                                                Message = "Test error message",
                                                MessageVisibility = Visibility.Visible
                                            };
            // The notification banner gets its own MessageViewViewModel instance, separate from
            // the error banner, so changing one sample message leaves the other untouched.
            NotificationViewViewModel = new MessageViewViewModel
                                            {
                                                Message = "Test notification message",
                                                MessageVisibility = Visibility.Visible
                                            };
        }

        /// <summary>
        /// Returns a new three-level tree on each call. A root category holds English, History and
        /// Science; History holds three subcategories of three records each, while English and
        /// Science hold records directly. The locals foo and bar are reused as cursors for the
        /// current category and subcategory, and each is added to its parent before it is
        /// reassigned. Worked shape: English 3 records, History 3 × 3 = 9 records, Science 2
        /// records, 14 records in all.
        /// </summary>
        private LibraryCategoryTreeNodeViewViewModel CreateSampleLibraryData()
        {
            // The root category carries only a title. It is filled with the three top-level
            // categories and returned at the end.
            var result = new LibraryCategoryTreeNodeViewViewModel
                             {
                                 Title = "ElvaRia Library"
                             };

            // Both cursors start at null so they can be declared once and then reassigned for each
            // category and subcategory.
            LibraryCategoryTreeNodeViewViewModel foo = null;
            LibraryCategoryTreeNodeViewViewModel bar = null;

            // English is a flat category of three title-only records, so every other property of
            // those records keeps what its constructor gives it.
            foo = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "English"
                      };
            // These Add calls rely on the LibraryCategoryTreeNodeViewViewModel constructor
            // creating LibraryTreeNodeViewViewModels, because nothing here creates that
            // collection.
            foo.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Grammar 1"
                                                      });
            foo.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Grammar 2"
                                                      });
            foo.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Grammar 3"
                                                      });
            // English is attached to the root here, before foo is reassigned. Moving this Add
            // after the reassignment would attach History twice and lose English.
            result.LibraryTreeNodeViewViewModels.Add(foo);

            // History is created with IsExpanded true, as are Long History and Medium History,
            // while Short History is not. The sample therefore holds both expanded and collapsed
            // category nodes.
            foo = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "History",
                          IsExpanded = true
                      };

            // bar now holds the first subcategory. A category node is added into another
            // category's list, so LibraryTreeNodeViewViewModels holds both category and record
            // nodes.
            bar = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "Long History",
                          IsExpanded = true
                      };
            // The Long History records differ in which fields are set. The first has an error, a
            // message and Progress 61.8; the second has an error and IsEnabled false; the third
            // has only an error.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Australia",
                                                          ErrorMessage = "Error Here",
                                                          Message = "Message Here",
                                                          Progress = 61.8
                                                      });
            // This is the only record in the whole sample with IsEnabled set. Every other record
            // keeps whatever its constructor gives that property.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Britain",
                                                          ErrorMessage = "Error Here",
                                                          IsEnabled = false
                                                      });
            // This error-only record ends Long History's list of three; the same title trio
            // repeats in each History subcategory.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "New Zealand",
                                                          ErrorMessage = "Error Here"
                                                      });
            // Long History is attached to History before bar is reassigned. The same
            // add-then-reassign order repeats for each subcategory; reversing it would drop that
            // subcategory from the tree.
            foo.LibraryTreeNodeViewViewModels.Add(bar);

            // Medium History reuses bar, which is safe only because Long History was already added
            // to foo.
            bar = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "Medium History",
                          IsExpanded = true
                      };
            // The Medium History records are: a message with Progress 38.2, a message with
            // ProgressVisibility Collapsed, and an error with Progress 50. Progress thus appears
            // next to a message, next to an error, and once hidden.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Australia",
                                                          Message = "Message Here",
                                                          Progress = 38.2
                                                      });
            // This is the only record with ProgressVisibility set, so it is the sample's single
            // case of a hidden progress indicator.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Britain",
                                                          Message = "Message Here",
                                                          ProgressVisibility = Visibility.Collapsed
                                                      });
            // Only three records in the tree set Progress (61.8, 38.2 and 50); all others keep
            // their constructor's value.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "New Zealand",
                                                          ErrorMessage = "Error Message",
                                                          Progress = 50
                                                      });
            foo.LibraryTreeNodeViewViewModels.Add(bar);

            // Short History is left collapsed, and its records are plain: one with an error only,
            // and two with a title only.
            bar = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "Short History"
                      };
            // This error without a message matches the last Long History record, but it sits
            // inside a collapsed category.
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Australia",
                                                          ErrorMessage = "Error Message"
                                                      });
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Britain"
                                                      });
            bar.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "New Zealand"
                                                      });
            foo.LibraryTreeNodeViewViewModels.Add(bar);

            // History is attached to the root only after its three subcategories are built.
            // Because the collections hold references, the order of these two steps does not
            // change the result, but foo must not be reassigned before this Add.
            result.LibraryTreeNodeViewViewModels.Add(foo);

            // Science is flat like English, with two title-only records, and it is the last
            // top-level category. The root's children therefore run English, History, Science.
            foo = new LibraryCategoryTreeNodeViewViewModel
                      {
                          Title = "Science"
                      };
            foo.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Chemistry"
                                                      });
            foo.LibraryTreeNodeViewViewModels.Add(new LibraryRecordTreeNodeViewViewModel
                                                      {
                                                          Title = "Physics"
                                                      });
            // Science goes in last, leaving the root with exactly three children.
            result.LibraryTreeNodeViewViewModels.Add(foo);

            // Each caller gets a tree no other call has seen, so one record list's tree can be
            // changed without touching the others.
            return result;
        }
    }
}
