/*
 * Code-behind for ServerConnectionView; it derives from MetroContentControl, and its constructor
 * only loads the markup through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    /// <summary>
    /// Interaction logic for ServerConnectionView.xaml
    /// </summary>
    public partial class ServerConnectionView : MahApps.Metro.Controls.MetroContentControl
    {
        public ServerConnectionView()
        {
            InitializeComponent();
        }
    }
}
