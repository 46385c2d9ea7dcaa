/*
 * Bindable state for a control bar with a refresh command and its tooltip, plus refresh and retry
 * buttons, each described by a ButtonViewModel and a visibility. It starts with refresh shown and
 * retry hidden; other code assigns the command, tooltip and button view models. Each setter raises
 * a change notification only when the value changes.
 */
using System;
using System.Windows;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class MainControlsViewViewModel : ViewModelBase
    {
        #region Data
        ICommand refreshRecordListsCommand;
        String refreshRecordListsCommandToolTip;
        ButtonViewModel refreshButtonViewModel;
        Visibility refreshButtonVisibility;
        ButtonViewModel retryButtonViewModel;
        Visibility retryButtonVisibility;
        #endregion
        
        #region Properties
        public ICommand RefreshRecordListsCommand
        {
            get { return refreshRecordListsCommand; }
            set
            {
                // Reference comparison: a new command instance raises a notification even if it
                // behaves the same, while reassigning the same instance does not.
                if (!Object.ReferenceEquals(refreshRecordListsCommand, value))
                {
                    refreshRecordListsCommand = value;
                    OnPropertyChanged("RefreshRecordListsCommand");
                }
            }
        }
        
        public String RefreshRecordListsCommandToolTip
        {
            get { return refreshRecordListsCommandToolTip; }
            set
            {
                // Value comparison on the text, so setting an equal string raises no notification.
                if (this.refreshRecordListsCommandToolTip != value)
                {
                    this.refreshRecordListsCommandToolTip = value;
                    OnPropertyChanged("RefreshRecordListsCommandToolTip");
                }
            }
        }
        
        public ButtonViewModel RefreshButtonViewModel
        {
            get { return refreshButtonViewModel; }
            set
            {
                // Compared by reference, like the command, so only a different ButtonViewModel
                // instance raises a notification.
                if (!Object.ReferenceEquals(refreshButtonViewModel, value))
                {
                    refreshButtonViewModel = value;
                    OnPropertyChanged("RefreshButtonViewModel");
                }
            }
        }
        
        public Visibility RefreshButtonVisibility
        {
            get { return refreshButtonVisibility; }
            set
            {
                if (this.refreshButtonVisibility != value)
                {
                    this.refreshButtonVisibility = value;
                    OnPropertyChanged("RefreshButtonVisibility");
                }
            }
        }

        public ButtonViewModel RetryButtonViewModel
        {
            get { return retryButtonViewModel; }
            set
            {
                if (!Object.ReferenceEquals(retryButtonViewModel, value))
                {
                    retryButtonViewModel = value;
                    OnPropertyChanged("RetryButtonViewModel");
                }
            }
        }
        
        public Visibility RetryButtonVisibility
        {
            get { return retryButtonVisibility; }
            set
            {
                if (this.retryButtonVisibility != value)
                {
                    this.retryButtonVisibility = value;
                    OnPropertyChanged("RetryButtonVisibility");
                }
            }
        }
        #endregion
        
        #region MainControlsViewViewModel
        /// <summary>
        /// Fields are set directly, so the starting state raises no notifications. The command,
        /// tooltip and both button view models stay null until assigned, so bindings to them see
        /// null at first.
        /// </summary>
        public MainControlsViewViewModel()
        {
            this.refreshButtonVisibility = Visibility.Visible;
            this.retryButtonVisibility = Visibility.Collapsed;
        }
        #endregion
    }
}
