/*
 * Code-behind for the WPF MainViewElement, which MainView places in its ElementHost; the
 * constructor only loads the content defined in XAML.
 */
using System.Windows;
using System.Windows.Controls;
namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    /// <summary>
    /// Interaction logic for MainViewElement.xaml
    /// </summary>
    public partial class MainViewElement : MahApps.Metro.Controls.MetroContentControl
    {
        public MainViewElement()
        {
            InitializeComponent();
        }

    }
}
