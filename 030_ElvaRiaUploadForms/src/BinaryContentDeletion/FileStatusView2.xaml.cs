/*
 * Code-behind for a MahApps.Metro content control whose layout and bindings are defined in its
 * markup.
 */
using System.Windows;
using System.Windows.Controls;
using MahApps.Metro.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    public partial class FileStatusView2 : MetroContentControl
    {
        public FileStatusView2()
        {
            InitializeComponent();
        }
    }
}
