/*
 * Code-behind for a Metro content control. Its constructor only loads the content defined in XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Interaction logic for MainControlsView.xaml
    /// </summary>
    public partial class MainControlsView : MahApps.Metro.Controls.MetroContentControl
    {
        public MainControlsView()
        {
            InitializeComponent();
        }
    }
}
