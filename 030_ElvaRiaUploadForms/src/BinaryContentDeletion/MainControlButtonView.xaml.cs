/*
 * Code-behind for a MahApps MetroContentControl view whose constructor only loads the XAML-defined
 * content through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using ElvaRia.CvControls;
using MahApps.Metro.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Interaction logic for MainControlButtonView.xaml
    /// </summary>
    public partial class MainControlButtonView : MetroContentControl
    {
        public MainControlButtonView()
        {
            InitializeComponent();
        }
    }
}
