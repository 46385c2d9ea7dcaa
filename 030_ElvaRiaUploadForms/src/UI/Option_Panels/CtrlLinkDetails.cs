/*
 * Shows the link details for a processed record. On load it fills the record panel and picks
 * online or wireless captions, links and redo text from the ProcessorContext task. The buttons
 * copy or open the links, and the redo link asks for confirmation before it re-syncs or
 * re-converts. The auto-start checkbox changes the state held in ctrlLink, and both link boxes are
 * rebuilt from it.
 */
using System;
using System.Windows.Forms;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil.Log;
using System.Threading;
using System.Diagnostics;

namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
	internal partial class CtrlLinkDetails : CtrlOptionPanel
	{
		/// <summary>
		/// Pixel offsets used when placing the redo labels side by side. Negative values overlap
		/// each label with the one before it; with the designer prefix at Left 6 and width 150,
		/// lnkRedo lands at 6 + 150 - 1 = 155.
		/// </summary>
		const int REDO_LINK_LABEL_PREFIX_OFFSET = -1;
		const int REDO_LINK_LABEL_POSTFIX_OFFSET = -4;

		/// <summary>
		/// Holds the AutoPlayEnabled flag that the checkbox handler sets. The links built on load
		/// and on each checkbox change both come from it.
		/// </summary>
		LinkController ctrlLink;

		public CtrlLinkDetails() : this(null) {}
		public CtrlLinkDetails(IServiceProvider parentProvider) : base(parentProvider)
		{
			InitializeComponent();

			ctrlLink = new LinkController();

			// Must follow InitializeComponent, because the tooltips attach to buttons created
			// there.
			InitializeTooltips();
		}

		private void InitializeTooltips()
		{
			tipManager.SetToolTip(btnCopyNetworkLink, "Copy link to clipboard");
			tipManager.SetToolTip(btnPreviewNetworkLink, "Open link in browser");
			tipManager.SetToolTip(btnCopyEmbeddedLink, "Copy script to clipboard");
		}

		private void CtrlLinkDetails_Load(object sender, EventArgs e)
		{
			ProcessorContext processorContext = this.GetService<ProcessorContext>();
			try
			{
				// Records without a positive ID leave every control as the designer set it,
				// including the "(No record is assigned.)" placeholder text.
				if (RecordInfo != null && RecordInfo.ID > 0)
				{
					pnlRecordDetails.UpdateRecordDetails(RecordInfo);
					pnlRecordDetails.UpdateStatus("Link successfully generated");

					if (processorContext.Task == LinkType.ElvaRiaOnline)
					{
						grbOption.Text = "Online link details";
						lblNetworkLink.Text = "Online link:";
						lblEmbeddedLink.Text = "Online embedded link:";

						string urlid = null;
						try
						{
							urlid = OnlineLinkUtil.GetTrackingCode(RecordInfo.HomeLink);
						}
						catch (Exception ex)
						{
							// On failure the error is only logged and urlid stays null, so
							// GetOnlineLink below still runs, with null.
							CvLogger.RecordMessage(ex);
						}

						txtNetworkLink.Text = OnlineLinkUtil.GetOnlineLink(urlid);
                        txtEmbeddedLink.Text = ctrlLink.GetEmbeddedLinkWithAutoStartStatus(RecordInfo.HomeEmbeddedLink);

                        
						// Re-sync is offered only when it is allowed and the record is not
						// licensed by ElvaRia.
						bool showRedoOption = CvState.AllowResync && !RecordInfo.LicensedByElvaRia;

						
						lblRedoPrefix.Visible = showRedoOption;
						lnkRedo.Visible = showRedoOption;
						lblRedoPostfix.Visible = showRedoOption;

						if (showRedoOption)
						{
							lblRedoPrefix.Text = "If you would like to re-sync this video, please";
							// Placed after the prefix text is set, since the AutoSize prefix width
							// changes with its text. Each label starts at the right edge of the
							// previous one, plus the offset.
							lnkRedo.Left = lblRedoPrefix.Left + lblRedoPrefix.Width + REDO_LINK_LABEL_PREFIX_OFFSET;
							lblRedoPostfix.Left = lnkRedo.Left + lnkRedo.Width + REDO_LINK_LABEL_POSTFIX_OFFSET;
							chkAutoStart.Left = lblRedoPostfix.Left + lblRedoPostfix.Width + REDO_LINK_LABEL_POSTFIX_OFFSET;
						}
						else
						{
							// With no redo labels shown, the checkbox moves to the prefix label's
							// position.
							chkAutoStart.Left = lblRedoPrefix.Left;
						}
					}
					else
					{
						chkAutoStart.Visible = false;

						grbOption.Text = "Wireless link details";
						lblNetworkLink.Text = "Wireless link:";
						lblEmbeddedLink.Text = "Wireless embedded link:";

						
						txtNetworkLink.Text = RecordInfo.WirelessLink;
						txtEmbeddedLink.Text = RecordInfo.WirelessEmbeddedLink;

						bool showRedoOption = CvState.AllowReconvert;

						
						lblRedoPrefix.Visible = showRedoOption;
						lnkRedo.Visible = showRedoOption;
						lblRedoPostfix.Visible = showRedoOption;

						if (showRedoOption)
						{
							lblRedoPrefix.Text = "If you would like to re-convert this video, please";
							lnkRedo.Left = lblRedoPrefix.Left + lblRedoPrefix.Width + REDO_LINK_LABEL_PREFIX_OFFSET;
							lblRedoPostfix.Left = lnkRedo.Left + lnkRedo.Width + REDO_LINK_LABEL_POSTFIX_OFFSET;
						}
					}
				}
			}
			catch (Exception ex)
			{
				CvLogger.RecordMessage(ex);
			}
		}

		private void btnCopyNetworkLink_Click(object sender, EventArgs e)
		{
			txtNetworkLink.SelectAll();
			txtNetworkLink.Copy();
		}

		private void btnPreviewNetworkLink_Click(object sender, EventArgs e)
		{
			try
			{
				// Wraps the link text in quotes before handing it to the shell. A
				// ThreadAbortException is rethrown rather than logged like the other errors.
				Process.Start(string.Format("\"{0}\"", txtNetworkLink.Text));
			}
			catch (ThreadAbortException ea)
			{
				throw ea;
			}
			catch (Exception ex)
			{
				CvLogger.RecordMessage(ex);
			}
		}

		private void btnCopyEmbeddedLink_Click(object sender, EventArgs e)
		{
			txtEmbeddedLink.SelectAll();
			txtEmbeddedLink.Copy();
		}

		private void lnkRedo_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			ProcessorContext processorContext = this.GetService<ProcessorContext>();
			using (ResyncManager resyncManager = new ResyncManager(this))
			{
				if (processorContext.Task == LinkType.ElvaRiaOnline)
				{
					string Message = string.Format("Re-sync will reconvert this video and upload to ElvaRia Online.\r\n\r\nDo you want to continue?");
					if (MessageBox.Show(this, Message,
								"ElvaRia Online", MessageBoxButtons.YesNo,
								MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
						resyncManager.ResyncRecord(RecordInfo);
				}
				else
				{
					string Message = string.Format("Re-convert will reconvert this video to ElvaRia Wireless.\r\n\r\nDo you want to continue?");
					if (MessageBox.Show(this, Message,
								"ElvaRia Wireless", MessageBoxButtons.YesNo,
								MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
						resyncManager.ReconvertRecord(RecordInfo);
				}

				// Runs after the dialog whether the user answered Yes or No.
				processorContext.PrepareForResync();

				processorContext.InitializeAutoStartCount();
			}
		}

		private void btnDone_Click(object sender, EventArgs e)
		{
			// Closes only when the direct parent is a Form; otherwise nothing happens.
			if (Parent is Form)
				((Form)Parent).Close();
		}

		private void chkAutoStart_CheckedChanged(object sender, EventArgs e)
		{
			// Set before rebuilding so that both links reflect the new state. The network link
			// here is built from HomeLink, not from the tracking code used on load.
			ctrlLink.AutoPlayEnabled = chkAutoStart.Checked;

			txtNetworkLink.Text = ctrlLink.GetDirectLinkWithAutoStartStartus(RecordInfo.HomeLink);
			txtEmbeddedLink.Text = ctrlLink.GetEmbeddedLinkWithAutoStartStatus(RecordInfo.HomeEmbeddedLink);
		}
	}
}
