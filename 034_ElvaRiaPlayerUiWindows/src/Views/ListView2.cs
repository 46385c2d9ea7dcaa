/*
 * A ListView with double buffering switched on in its constructor to reduce flicker while
 * redrawing.
 */
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.Views
{
    // http://stackoverflow.com/questions/10362188/c-sharp-listview-flickering
    public class ListView2 : ListView
    {
        public ListView2()
            : base()
        {
            this.DoubleBuffered = true;
        }
    }
}
