/*
 * Code-behind for ServerStatusView, a MahApps MetroContentControl whose constructor just calls
 * InitializeComponent to load the XAML layout.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ServerStatusView.xaml
    /// </summary>
    public partial class ServerStatusView : MahApps.Metro.Controls.MetroContentControl
    {

        public ServerStatusView()
        {
            InitializeComponent();
        }
    }
}
