/*
 * Option panel that shows the VMR choice and the Elecard hardware-acceleration flag for DVR source
 * 1 and round-trips them through the registry controller. LoadParameters creates the controller
 * and fills the controls, and SaveChanges writes the controls back. SaveChanges therefore needs
 * LoadParameters to have run first, since the controller is null until then.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ElvaRia.Options.Controllers;
using ElvaRia.Options.Data;

namespace ElvaRia.Options
{
    public partial class DvrSettingPanel : OptionPanelTemplate
    {
        #region private members

        private DvrRegistrySettingController hdlCtrlDvrSettings = null;
        private int intSrcNumber = 1;

        #endregion

        #region constructors

        public DvrSettingPanel()
        {
            InitializeComponent();

            intSrcNumber = 1;

            hdlCtrlDvrSettings = null;

            // The combo box holds enum names (VMR7, VMR9), which LoadVmrSettings selects by name
            // and SaveVmrSettings parses back.
            string[] arrWMRVersions = Enum.GetNames(typeof(Data.VmrVersion));

            foreach (string strVmrVersion in arrWMRVersions)
            {
                cmbVmr.Items.Add(strVmrVersion);
            }
        }

        #endregion

        #region override methods

        public override void LoadParameters(Dictionary<string, string> parameters)
        {
            hdlCtrlDvrSettings = new DvrRegistrySettingController(intSrcNumber);
            // Replaces any {0} placeholder in the title with the source number.
            lblTitle.Text = String.Format(lblTitle.Text, intSrcNumber);

            LoadVmrSettings();

            LoadElecardHaSettings();

            base.LoadParameters(parameters);
        }

        public override void SaveChanges()
        {
            SaveVmrSettings();

            SaveElecardHaSettings();

            base.SaveChanges();
        }

        #endregion

        #region private methods

        #region VMR settings methods

        private void LoadVmrSettings()
        {
            // A stored number with no enum name makes GetName return null, which leaves no item
            // selected.
            cmbVmr.SelectedItem = Enum.GetName(typeof(Data.VmrVersion), hdlCtrlDvrSettings.GetVmrVersion());
        }

        private void SaveVmrSettings()
        {
            Data.VmrVersion objVmrVersion = Data.VmrVersion.VMR7;

            // With no selection, for example after a stored value that has no enum name, VMR7 is
            // saved.
            if (cmbVmr.SelectedItem != null)
            {
                objVmrVersion = (Data.VmrVersion)Enum.Parse(typeof(Data.VmrVersion), (String)cmbVmr.SelectedItem);
            }

            hdlCtrlDvrSettings.SetVmrVersion(objVmrVersion);
        }

        #endregion

        private void LoadElecardHaSettings()
        {
            chkElecardHaEnabled.Checked = hdlCtrlDvrSettings.GetElecardHaEnableStatus();
        }

        private void SaveElecardHaSettings()
        {
            hdlCtrlDvrSettings.SetElecardHaEnableStatus(chkElecardHaEnabled.Checked);
        }

        #endregion
    }
}
