/*
 * Code-behind for ServerNetworkAccessView, a MetroContentControl whose only behaviour here is
 * loading its XAML in the constructor through InitializeComponent.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    using System.Windows;
    using System.Windows.Controls;
      
    /// <summary>
    /// Interaction logic for ServerNetworkAccessView.xaml
    /// </summary>
    public partial class ServerNetworkAccessView : MahApps.Metro.Controls.MetroContentControl
    {
        public ServerNetworkAccessView()
        {
            InitializeComponent();
        }
    }
}
