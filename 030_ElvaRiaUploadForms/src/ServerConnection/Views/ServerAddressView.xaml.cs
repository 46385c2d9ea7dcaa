/*
 * Code-behind for ServerAddressView, a MahApps Metro content control whose constructor only calls
 * InitializeComponent to load its XAML.
 */
namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ServerAddressView.xaml
    /// </summary>
    public partial class ServerAddressView : MahApps.Metro.Controls.MetroContentControl
    {
        public ServerAddressView()
        {
            InitializeComponent();
        }
    }
}
