using System.Windows.Input;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    /// <summary>
    /// A button of the control panel: the command it runs, the parameter handed to it and its text.
    /// </summary>
    public class ButtonViewModel : ViewModelBase
    {
        private ICommand _command;
        public ICommand Command
        {
            get { return _command; }
            set { if (_command != value) { _command = value; OnPropertyChanged("Command"); } }
        }

        private object _commandParameter;
        public object CommandParameter
        {
            get { return _commandParameter; }
            set { if (_commandParameter != value) { _commandParameter = value; OnPropertyChanged("CommandParameter"); } }
        }

        private string _text;
        public string Text
        {
            get { return _text; }
            set { if (_text != value) { _text = value; OnPropertyChanged("Text"); } }
        }
    }
}
