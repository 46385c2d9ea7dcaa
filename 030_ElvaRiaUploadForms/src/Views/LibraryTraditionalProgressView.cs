/*
 * Shows a fixed-size progress dialog whose title and two labels are bound to a
 * LibraryTraditionalProgressViewModel. Progress is drawn by widening a stretched image over a
 * background progress bar. The ViewModel setter moves the bindings and the PropertyChanged
 * subscription from the old view model to the new one.
 */
using System;
using ElvaRia.Upload.Forms.ViewModels;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms.Views
{
    public partial class LibraryTraditionalProgressView : Form
    {
        /// <summary>
        /// The image sits one pixel inside the 336 by 48 background bar, so 334 by 46 fills the
        /// bar's interior.
        /// </summary>
        private const int PROGRESS_BAR_WIDTH = 334;
        private const int PROGRESS_BAR_HEIGHT = 46;

        private LibraryTraditionalProgressViewModel viewModel;

        public LibraryTraditionalProgressView()
        {
            InitializeComponent();
        }

        public LibraryTraditionalProgressViewModel ViewModel
        {
            get
            {
                return this.viewModel;
            }

            set
            {
                if (this.viewModel != value)
                {
                    LibraryTraditionalProgressViewModel viewModel = value;
                    // Old bindings and the handler go first, since each control accepts one Text
                    // binding and the old view model would otherwise keep resizing the image.
                    if (this.viewModel != null)
                    {
                        this.viewModel.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(viewModel_PropertyChanged);
                        this.DataBindings.Remove(this.DataBindings["Text"]);
                        this.lblMainMessage.DataBindings.Remove(this.lblMainMessage.DataBindings["Text"]);
                        this.lblProgressMessage.DataBindings.Remove(this.lblProgressMessage.DataBindings["Text"]);
                    }
                    viewModel.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(viewModel_PropertyChanged);

                    this.DataBindings.Add("Text", viewModel, "Title");
                    this.lblMainMessage.DataBindings.Add("Text", viewModel, "MainMessage");
                    this.lblProgressMessage.DataBindings.Add("Text", viewModel, "ProgressMessage");
                    this.viewModel = viewModel;
                }
            }
        }

        private void viewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            LibraryTraditionalProgressViewModel viewModel = (LibraryTraditionalProgressViewModel)sender;
            if (e.PropertyName == "Progress")
            {
                // Progress scales the full width, so 0.5 gives an image 167 pixels wide, and the
                // cast drops any fraction.
                int imageWidth = (int)(PROGRESS_BAR_WIDTH * viewModel.Progress);
                this.progressBarImage.Size = new System.Drawing.Size(imageWidth, PROGRESS_BAR_HEIGHT);
            }
        }
    }
}
