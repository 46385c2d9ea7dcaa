/*
 * Code-behind for ServerNetworkPathView, a MetroContentControl whose constructor does nothing
 * beyond calling InitializeComponent to build its XAML content.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ServerNetworkPathView.xaml
    /// </summary>
    public partial class ServerNetworkPathView : MahApps.Metro.Controls.MetroContentControl
    {
        public ServerNetworkPathView()
        {
            InitializeComponent();
        }
    }
}
