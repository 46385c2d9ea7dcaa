/*
 * Code-behind for a MahApps.Metro content control whose layout is defined in markup.
 */
using System.Windows;
using System.Windows.Controls;
using MahApps.Metro.Controls;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    public partial class ChapterView2 : MetroContentControl
    {
        public ChapterView2()
        {
            InitializeComponent();
        }
    }
}
