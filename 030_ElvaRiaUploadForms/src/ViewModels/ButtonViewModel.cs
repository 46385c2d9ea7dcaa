using System.Windows.Input;

namespace ElvaRia.Upload.Forms.ViewModels
{
    /// <summary>
    /// A button of the WPF views: its caption, the command it runs and the parameter handed to it.
    /// </summary>
    internal class ButtonViewModel : ViewModelBase
    {
        private string text;
        private ICommand command;
        private object commandParameter;

        public string Text
        {
            get { return text; }
            set { if (text != value) { text = value; OnPropertyChanged("Text"); } }
        }

        public ICommand Command
        {
            get { return command; }
            set { if (!ReferenceEquals(command, value)) { command = value; OnPropertyChanged("Command"); } }
        }

        public object CommandParameter
        {
            get { return commandParameter; }
            set { if (!ReferenceEquals(commandParameter, value)) { commandParameter = value; OnPropertyChanged("CommandParameter"); } }
        }
    }
}
