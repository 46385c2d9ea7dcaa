/*
 * Edits two library settings, the video renderer and a hardware acceleration flag, reading them
 * from CConfig.Library when built and writing them back in SaveChanges.
 */
using System;
using System.Windows.Forms;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Options
{
    public partial class EditPlayerPreviewSettingPanel : OptionPanelTemplate
    {
        public EditPlayerPreviewSettingPanel()
        {
            InitializeComponent();

            foreach (string memberName in Enum.GetNames(typeof(VmrVersion)))
            {
                cmbVmr.Items.Add(memberName);
            }

            // A stored number matching no VmrVersion member gives null here, leaving the list
            // unselected.
            cmbVmr.SelectedItem = Enum.GetName(typeof(VmrVersion), CConfig.Library.VMR);
			chkElecardHaEnabled.Checked = CConfig.Library.ElecardHA == 1;
        }

        public override void SaveChanges()
        {
            // With nothing selected, VMR keeps its old value.
            if (cmbVmr.SelectedItem != null)
                CConfig.Library.VMR = (int)Enum.Parse(typeof(VmrVersion), (string)cmbVmr.SelectedItem);
			CConfig.Library.ElecardHA = chkElecardHaEnabled.Checked ? 1 : 0;

            base.SaveChanges();
        }
    }
}
