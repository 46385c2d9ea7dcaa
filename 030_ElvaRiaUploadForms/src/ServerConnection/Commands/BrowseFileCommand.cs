using System;
using System.Windows.Forms;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Lets the user pick the library database file for the database path input; the parameter is
    /// the path's InputWithValidationViewViewModel, whose text receives the file chosen.
    /// </summary>
    internal class BrowseFileCommand : CommandBase
    {
        public BrowseFileCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        public override bool CanExecute(object parameter)
        {
            var input = parameter as InputWithValidationViewViewModel;
            return input != null && input.ContentViewViewModel != null && !input.ContentViewViewModel.ReadOnly;
        }

        public override void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            var input = (InputWithValidationViewViewModel)parameter;
            using (var dialog = new OpenFileDialog { FileName = input.ContentViewViewModel.Text ?? string.Empty, Filter = "ElvaRia library database (*.mdb)|*.mdb|All files (*.*)|*.*", CheckFileExists = true })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                    input.ContentViewViewModel.Text = dialog.FileName;
            }
        }
    }
}
