/*
 * Code-behind for a Metro content control. Its constructor only loads the content defined in XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Interaction logic for RecordListCollectionView2.xaml
    /// </summary>
    public partial class RecordListCollectionView2 : MahApps.Metro.Controls.MetroContentControl
    {
        public RecordListCollectionView2()
        {
            InitializeComponent();
        }
    }
}
