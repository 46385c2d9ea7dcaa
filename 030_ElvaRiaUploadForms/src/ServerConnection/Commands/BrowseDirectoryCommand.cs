using System;
using System.Windows.Forms;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Lets the user pick a folder for a path input; the parameter is the path's
    /// InputWithValidationViewViewModel, whose text receives the folder chosen.
    /// </summary>
    internal class BrowseDirectoryCommand : CommandBase
    {
        public BrowseDirectoryCommand(IServiceProvider parentProvider)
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
            using (var dialog = new FolderBrowserDialog { SelectedPath = input.ContentViewViewModel.Text ?? string.Empty, ShowNewFolderButton = true })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                    input.ContentViewViewModel.Text = dialog.SelectedPath.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            }
        }
    }
}
