using System;
using System.Windows.Forms;

namespace ElvaRia.CvControls
{
	/// <summary>
	/// Settings of one message box shown by UiUtilBase.ShowMessageBox on the owner's thread.
	/// </summary>
	public class UiMsgBoxEventArgs : EventArgs
	{
		public MessageBoxButtons Buttons { get; set; }
		public MessageBoxDefaultButton DefaultButton { get; set; }
		public string Caption { get; set; }
		public MessageBoxIcon Icon { get; set; }
		public IWin32Window OwnerForm { get; set; }
		public string Text { get; set; }
	}
}
