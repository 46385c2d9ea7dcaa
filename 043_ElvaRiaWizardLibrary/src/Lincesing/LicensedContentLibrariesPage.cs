/*
 * Shows each licensed content library as an image. The icon comes from the page settings entry
 * whose name matches the library, or from the default entry, and the library title is drawn onto
 * it. Licences whose library is absent from the activation data are skipped. When no image
 * results, a no-products label replaces the list. Next and Back close the page with routing
 * tokens.
 */
using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using ElvaRia.IO;
using ElvaRia.License;
using ElvaRia.Wizard.Library.Properties;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public partial class LicensedContentLibrariesPage : WizardPageTemplate
    {
        /// <summary>
        /// Set by LoadSettings; LoadData reads content and default entries from it, so settings
        /// must be loaded before data.
        /// </summary>
        private XElement _settings;
        private LicensedModel _model;

        public LicensedContentLibrariesPage()
        {
            InitializeComponent();
        }

        public override void LoadSettings(XElement settings)
        {
            _settings = settings;
            base.LoadSettings(settings);
        }

        public override void OnActive()
        {
            base.OnActive();

        }

        private void ShowProducts()
        {

        }

        public override void LoadData(IWizardData data)
        {
            _model = (LicensedModel)data;
            imageListBox.BeginUpdate();
            try
            {
                imageListBox.Items.Clear();

                // Without activation data the list stays empty and only the no-products label
                // shows.
                if (_model.ActivateData != null)
                {
                    XNamespace ns = "urn:schema-elvaria-com-au:wizards";
                    string iconsDir = Settings.Default.GetFullPath(Settings.Default.ProductIconsPath);
                    foreach (var licence in _model.ActivateData.ContentLicenses.Where(l => l.IsLicensed))
                    {
                        // Looks up the first content entry whose name attribute equals the
                        // licence's library name.
                        XElement e = _settings.Elements(ns + "content").FirstOrDefault(x => (string)x.Attribute("name") == licence.LibraryName);
                        // SingleOrDefault throws when two libraries share the name, and it gives
                        // null when none matches, which skips the licence.
                        ContentLibrary lib = _model.ActivateData.ContentLibraries.SingleOrDefault(l => l.Name == licence.LibraryName);
                        if (lib == null)
                            continue;
                        Image image;
                        if (e != null)
                        {
                            image = Image.FromFile(LongPath.Combine(iconsDir, (string)e.Attribute("icon")));
                        }
                        else
                        {
                            // Libraries with no entry of their own take the icon of the default
                            // element.
                            e = _settings.Element(ns + "default");
                            image = Image.FromFile(LongPath.Combine(iconsDir, (string)e.Attribute("icon")));
                        }
                        
                        // The title is split into lines on CR or LF, with blanks dropped; "Tax
                        // Guide\r\nVolume 1" gives two lines, the first drawn at size 12 and the
                        // second at size 9.
                        string[] titles = lib.Title.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                        SolidBrush brush = new SolidBrush(imageListBox.ForeColor);
                        Graphics g = Graphics.FromImage(image);
                        StringFormat format = new StringFormat(StringFormat.GenericDefault) { Trimming = StringTrimming.EllipsisCharacter };
                        try
                        {
                            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                            int y = 0;
                            Rectangle measureBounds = new Rectangle(0, 0, image.Width, image.Height);
                            for (int i = 0; i < titles.Length; i++)
                            {
                                Font font = new Font(imageListBox.Font.FontFamily, i == 0 ? 12 : 9, imageListBox.Font.Style, imageListBox.Font.Unit);
                                SizeF size = g.MeasureString(titles[i], font);
                                Rectangle layoutBounds = new Rectangle(0, y, (int)Math.Ceiling(size.Width), (int)Math.Ceiling(size.Height));
                                layoutBounds.Intersect(measureBounds);
                                if(!layoutBounds.IsEmpty)
                                    g.DrawString(titles[i], font, brush, layoutBounds, format);
                                // The clipped height is used, so a line cut off at the bottom
                                // advances y only by its visible part plus one.
                                y += layoutBounds.Height + 1;
                            }
                        }
                        finally
                        {
                            g.Dispose();
                            brush.Dispose();
                        }

                        // The image, with its text drawn in, is itself the list item.
                        imageListBox.Items.Add(image);
                    }
                }
            }
            finally { imageListBox.EndUpdate(); }
            imageListBox.Visible = imageListBox.Items.Count > 0;
            NoProductsLabel.Visible = imageListBox.Items.Count == 0;
            base.LoadData(data);
        }

        private void NextButton_Click(object sender, EventArgs e)
        {
            OnClosed("@next");
        }

        private void BackButton_Click(object sender, EventArgs e)
        {
            OnClosed("@previous");
        }
    }
}
