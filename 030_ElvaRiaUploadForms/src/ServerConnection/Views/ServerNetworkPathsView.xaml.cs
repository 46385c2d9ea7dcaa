/*
 * Code-behind for ServerNetworkPathsView; the MetroContentControl subclass only loads its markup
 * by calling InitializeComponent in the constructor.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    /// <summary>
    /// Interaction logic for ServerNetworkPathsView.xaml
    /// </summary>
    public partial class ServerNetworkPathsView : MahApps.Metro.Controls.MetroContentControl
    {
        public ServerNetworkPathsView()
        {
            InitializeComponent();
        }
    }
}
