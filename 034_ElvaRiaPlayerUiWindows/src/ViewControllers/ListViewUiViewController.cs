/*
 * Turns a registered ListView into an owner-drawn one and paints its selected rows from
 * per-ListView settings kept in a dictionary. Register stores a ListViewInfo, hooks the three draw
 * events and turns on OwnerDraw. Unregister undoes those steps. During painting,
 * listView_DrawSubItem looks up the sender's info and custom-draws selected cells. Any cell it
 * does not draw falls back to the control's default drawing. The ServiceContainer built in the
 * constructor only answers GetService and is disposed with the controller.
 */
namespace ElvaRia.Player.Ui.Windows.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Handles <see cref="ListView"/> UIs.
    /// </summary>
    public class ListViewUiViewController : IDisposable, IServiceProvider
    {
        private bool disposed;
        /// <summary>
        /// Child container built over the parent provider; GetService looks services up here, and
        /// Dispose releases it.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Key is the <see cref="ListView"/>
        /// </summary>
        private Dictionary<ListView, ListViewInfo> listViews;

        #region Desctructor

        /// <summary>
        /// The finalizer and Dispose() both reach Dispose(bool). The flag is not checked, so the
        /// container is disposed on either path.
        /// </summary>
        ~ListViewUiViewController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Any exception from disposing the container is swallowed. The disposed flag is
                // still set, so later calls do nothing.
                try
                {
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            // Returns null instead of throwing when there is no container.
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        /// <summary>
        /// This class holds information/data for a specific <see cref="ListView"/>.
        /// </summary>
        public class ListViewInfo
        {
            /// <summary>
            /// the listview
            /// </summary>
            public ListView ListView { get; set; }

            public Color DefaultBackgroundColor { get; set; }
            /// <summary>
            /// Selected colours take effect only when both the background and the foreground are
            /// set to something other than Color.Empty. Otherwise selected text cells use default
            /// drawing.
            /// </summary>
            public Color SelectedBackgroundColor { get; set; }
            public Color DefaultForegroundColor { get; set; }
            public Color SelectedForegroundColor { get; set; }

            // Normally, the text will start from the very first character (no starting gap). The followig 2 properties 
            // re-alter the item text and the image drawing x coordinates
            public int TextBoundXOffSet { get; set; }
            /// <summary>
            /// Added to the cell's X before the icon is drawn. For example, an offset of 4 on a
            /// cell at X = 10 draws the icon at X = 14.
            /// </summary>
            public int ImageBoundXOffset { get; set; }

            /// <summary>
            /// Indexed by each item's ImageIndex. Entries outside the list, or a null list, leave
            /// the cell to default drawing.
            /// </summary>
            public List<Image> IconImages { get; set; }
        }

        /// <summary>
        /// Initializes an instance of <see cref="ListViewUiViewController"/>.
        /// </summary>
        /// <param name="parentProvider">Specifies the <see cref="IServiceProvider"/> to pass along to other controllers instantiated by this controller.</param>
        public ListViewUiViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            listViews = new Dictionary<ListView, ListViewInfo>();
        }

        /// <summary>
        /// Registering the same ListView again only swaps its info. The handlers are not attached a
        /// second time, so each event runs once per control.
        /// </summary>
        public void Register(ListView listView, ListViewInfo listViewInfo)
        {
            lock (listViews)
            {
                if (listViews.ContainsKey(listView))
                {
                    listViews[listView] = listViewInfo;
                }
                else
                {
                    // These handlers must be attached before OwnerDraw is set, so the first
                    // owner-drawn paint finds them in place.
                    listView.DrawColumnHeader += new DrawListViewColumnHeaderEventHandler(this.listView_DrawColumnHeader);
                    listView.DrawItem += new DrawListViewItemEventHandler(this.listView_DrawItem);
                    listView.DrawSubItem += new DrawListViewSubItemEventHandler(this.listView_DrawSubItem);

                    listViews.Add(listView, listViewInfo);

                    // important
                    listView.OwnerDraw = true;
                }
            }
        }

        public void Unregister(ListView listView)
        {
            lock (listViews)
            {
                if (listViews.ContainsKey(listView))
                {
                    // Turning OwnerDraw off hands painting back to the control. Removing with new
                    // delegates works because they match the same method on this instance.
                    listView.OwnerDraw = false;
                    listView.DrawColumnHeader -= new DrawListViewColumnHeaderEventHandler(this.listView_DrawColumnHeader);
                    listView.DrawItem -= new DrawListViewItemEventHandler(this.listView_DrawItem);
                    listView.DrawSubItem -= new DrawListViewSubItemEventHandler(this.listView_DrawSubItem);
                    listViews.Remove(listView);
                }
            }
        }

        /// <summary>
        /// Determines whether the listview sub-item is currently selected.
        /// </summary>
        private bool IsItemSelected(object sender, DrawListViewSubItemEventArgs e)
        {
            // The state flags are checked first. SelectedIndices acts as a second check when the
            // state does not report selection.
            if ((e.ItemState & ListViewItemStates.Selected) == ListViewItemStates.Selected)
            {
                return true;
            }

            ListView listView = sender as ListView;
            if (listView.SelectedIndices.Contains(e.ItemIndex))
            {
                return true;
            }

            return false;
        }

        private void listView_DrawColumnHeader(object sender, DrawListViewColumnHeaderEventArgs e)
        {
            // Column headers are always drawn by the system.
            e.DrawDefault = true;
        }

        /// <summary>
        /// Leaving DrawDefault false here means nothing is painted for the whole row in this event.
        /// Each cell is painted in listView_DrawSubItem instead.
        /// </summary>
        private void listView_DrawItem(object sender, DrawListViewItemEventArgs e)
        {
            //// Do nothing
        }

        private void listView_DrawSubItem(object sender, DrawListViewSubItemEventArgs e)
        {
            ListView listView = sender as ListView;
            if (listView == null) return;

            Dictionary<ListView, ListViewInfo> lists = listViews;
            if (!lists.ContainsKey(listView)) return;

            ListViewInfo listViewInfo = lists[listView];

            // Stays false whenever no custom drawing happens, which sends the cell to default
            // drawing at the end.
            bool drawn = false;

            // do custom GDI+ drawing with information stored in our structure. for example:

            // draw text if selected item
            bool itemIsSelected = this.IsItemSelected(sender, e);

            // In the first column, a selected row shows only its icon, drawn at the image's own
            // size and without text. For example, ImageIndex 2 with three images draws the third
            // image.
            if (e.ColumnIndex == 0)
            {
                if (itemIsSelected)
                {
                    int imageIndex = e.Item.ImageIndex;
                    if (listViewInfo.IconImages != null && imageIndex >= 0 && imageIndex < listViewInfo.IconImages.Count)
                    {
                        System.Drawing.Image image = listViewInfo.IconImages[imageIndex];
                        Rectangle rect = new Rectangle(e.Bounds.Location, e.Bounds.Size);
                        rect.X += listViewInfo.ImageBoundXOffset; // move right
                        e.Graphics.DrawImageUnscaled(image, rect);

                        drawn = true;
                    }
                }
            }
            else
            {
                if (itemIsSelected)
                {
                    Color itemBackColor = listViewInfo.SelectedBackgroundColor;
                    Color itemForeColor = listViewInfo.SelectedForegroundColor;

                    if (itemBackColor != Color.Empty && itemForeColor != Color.Empty)
                    {
                        using (Brush backBrush = new SolidBrush(itemBackColor))
                        {
                            e.Graphics.FillRectangle(backBrush, e.Bounds);
                        }

                        // Wraps long text, centres it vertically and pads both sides. The
                        // rectangle is then shifted by TextBoundXOffSet.
                        TextFormatFlags flags = TextFormatFlags.WordBreak | TextFormatFlags.VerticalCenter | TextFormatFlags.LeftAndRightPadding;
                        Rectangle rect = new Rectangle(e.Bounds.Location, e.Bounds.Size);
                        rect.X += listViewInfo.TextBoundXOffSet; // move right
                        TextRenderer.DrawText(e.Graphics, e.SubItem.Text, listView.Font, rect, itemForeColor, flags);

                        drawn = true;
                    }
                }
            }

            // Covers unselected rows, missing colours and icons that are out of range.
            if (!drawn)
            {
                e.DrawDefault = true;
            }
        }
    }
}
