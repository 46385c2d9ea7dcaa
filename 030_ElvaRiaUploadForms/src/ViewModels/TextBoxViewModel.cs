namespace ElvaRia.Upload.Forms.ViewModels
{
    /// <summary>
    /// A text box of the WPF views: its text, whether it is read-only or marked invalid, and the
    /// hint shown while it is empty. A change of Text is what the controllers listen for.
    /// </summary>
    internal class TextBoxViewModel : ViewModelBase
    {
        private string text;
        private bool readOnly;
        private bool isInvalid;
        private string holderText;

        public string Text
        {
            get { return text; }
            set { if (text != value) { text = value; OnPropertyChanged("Text"); } }
        }

        public bool ReadOnly
        {
            get { return readOnly; }
            set { if (readOnly != value) { readOnly = value; OnPropertyChanged("ReadOnly"); } }
        }

        public bool IsInvalid
        {
            get { return isInvalid; }
            set { if (isInvalid != value) { isInvalid = value; OnPropertyChanged("IsInvalid"); } }
        }

        public string HolderText
        {
            get { return holderText; }
            set { if (holderText != value) { holderText = value; OnPropertyChanged("HolderText"); } }
        }
    }
}
