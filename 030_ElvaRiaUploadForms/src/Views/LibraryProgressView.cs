/*
 * Shows a view model's Message and Progress in a label and a progress bar through WinForms data
 * binding, rebinding both controls whenever a different view model is assigned.
 */
using System;
using System.Windows.Forms;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.Views
{
    public partial class LibraryProgressView : UserControl
    {
        private LibraryProgressViewModel viewModel;

        public LibraryProgressView()
        {
            InitializeComponent();
        }

        public LibraryProgressViewModel ViewModel
        {
            get
            {
                return this.viewModel;
            }

            set
            {
                if (this.viewModel != value)
                {
                    LibraryProgressViewModel viewModel = value;
                    // Clearing comes first because each control property accepts only one binding,
                    // and adding a second Text or Value binding would throw.
                    this.lblMessage.DataBindings.Clear();
                    this.prgProgress.DataBindings.Clear();
                    this.lblMessage.DataBindings.Add("Text", viewModel, "Message", false, DataSourceUpdateMode.OnPropertyChanged);

                    // The bar keeps its default 0 to 100 range, so Progress values outside it
                    // cannot be assigned to Value.
                    this.prgProgress.DataBindings.Add("Value", viewModel, "Progress", false, DataSourceUpdateMode.OnPropertyChanged);

                    this.viewModel = viewModel;
                }
            }
        }

        private void viewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            LibraryProgressViewModel viewModel = (LibraryProgressViewModel)sender;
            if (e.PropertyName == "Message")
            {
                this.lblMessage.Text = viewModel.Message;
            }
            else if (e.PropertyName == "Progress")
            {
                this.prgProgress.Value = viewModel.Progress;
            }
        }
    }
}
