/*
 * A wizard page that offers to run again with elevation. Its button gets the UAC shield, its title
 * and description come from XML attributes, and it takes part in the wizard only while the wizard
 * service reports MayUnderUAC. Skip and Previous close the page with the matching well-known page
 * value.
 */
using System;
using System.Xml.Linq;

namespace ElvaRia.Wizard
{
    public partial class ElevatedPage : WizardPageTemplate
    {
        const int BCM_SETSHIELD = 0x0000160C;
        const int BCM_FIRST = 0x00001600;

        [System.Runtime.InteropServices.DllImport("user32", EntryPoint = "SendMessage")]
        static extern uint SendMessage(IntPtr hWnd, uint msg, uint wParam, uint lParam);

        public ElevatedPage()
        {
            InitializeComponent();
            // System flat style lets Windows draw the button, which it needs to show the shield.
            // Reading Handle creates the native button if it does not exist yet.
            RunAsButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
            SendMessage(RunAsButton.Handle, BCM_SETSHIELD, 0, 0xFFFFFFFF);
        }

        public override void LoadSettings(XElement settings)
        {
            // A missing attribute casts to null, which leaves the label empty.
            this.TitleLabel.Text = (string)settings.Attribute("title");
            this.DescriptionLabel.Text = (string)settings.Attribute("description");

            base.LoadSettings(settings);
        }

        public override bool IsEnlist
        {
            get
            {
                return Services.GetRequiredService<IWizardService>().MayUnderUAC;
            }
        }

        void RunAsButton_Click(object sender, EventArgs e)
        {
            Services.GetRequiredService<IWizardService>().RunAs();
        }

        void SkipButton_Click(object sender, EventArgs e)
        {
            OnClosed(WellknownPages.Skip);
        }
        
        void PreviousButton_Click(object sender, EventArgs e)
        {
            OnClosed(WellknownPages.Previous);
        }
    }
}
