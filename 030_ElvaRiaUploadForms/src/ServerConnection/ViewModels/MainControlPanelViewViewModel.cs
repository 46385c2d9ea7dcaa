/*
 * Holds the three button view models of the dialog's control panel: accept, cancel and apply. Each
 * one sits behind a property that calls OnPropertyChanged with its own name when it is replaced,
 * so the panel can swap a button after it has been bound.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    using ElvaRia.Upload.Forms.ViewModels;

    /// <summary>
    /// All three buttons start null and stay null until something assigns them; this class creates
    /// none of them.
    /// </summary>
    internal class MainControlPanelViewViewModel : ViewModelBase
    {
        private ButtonViewModel acceptCommandViewViewModel;

        public ButtonViewModel AcceptCommandViewViewModel
        {
            get
            {
                return this.acceptCommandViewViewModel;
            }
            set
            {
                // Stores and notifies only when the new value differs from the current one under
                // !=, so assigning the same button again raises nothing; the other two setters
                // follow the same rule.
                if (this.acceptCommandViewViewModel != value)
                {
                    this.acceptCommandViewViewModel = value;
                    this.OnPropertyChanged("AcceptCommandViewViewModel");
                }
            }
        }

        private ButtonViewModel cancelCommandViewViewModel;

        public ButtonViewModel CancelCommandViewViewModel
        {
            get
            {
                return this.cancelCommandViewViewModel;
            }
            set
            {
                if (this.cancelCommandViewViewModel != value)
                {
                    this.cancelCommandViewViewModel = value;
                    this.OnPropertyChanged("CancelCommandViewViewModel");
                }
            }
        }

        private ButtonViewModel applyCommandViewViewModel;

        public ButtonViewModel ApplyCommandViewViewModel
        {
            get
            {
                return this.applyCommandViewViewModel;
            }
            set
            {
                if (this.applyCommandViewViewModel != value)
                {
                    this.applyCommandViewViewModel = value;
                    this.OnPropertyChanged("ApplyCommandViewViewModel");
                }
            }
        }
    }
}
