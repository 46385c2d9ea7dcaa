using MahApps.Metro.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// The WPF root element that MainView2 hosts; its DataContext is the main view model.
    /// </summary>
    public partial class MainViewElement : MetroContentControl
    {
        public MainViewElement()
        {
            InitializeComponent();
        }
    }
}
