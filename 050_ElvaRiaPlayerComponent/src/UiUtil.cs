/*
 * Thin static helpers that each set one named property on a target. Every setter packs the
 * property name, a null second field and the new value into a UiEventArgs and hands it with the
 * target to UiUtilBase.UpdateControlContent, which applies it. ShowMessageBox gathers its
 * arguments into a UiMsgBoxEventArgs the same way and returns the result of
 * UiUtilBase.ShowMessageBox.
 */
using System.Windows.Forms;
using ElvaRia.CvControls;
namespace ElvaRia.PlayerComponent {
    class UiUtil : UiUtilBase {
        /// <summary>
        /// The string passed first is the property name; a value of a matching type must go with
        /// it, here an int for Value.
        /// </summary>
        internal static void UpdateValue(Control lpHdlCtrlTarget, int intValue) {
            UiUtilBase.UpdateControlContent(lpHdlCtrlTarget, new UiEventArgs("Value", null, intValue));
        }
        internal static void UpdateEnableStatus(Control lpHdlCtrlTarget, bool blEnabled) {
            UiUtilBase.UpdateControlContent(lpHdlCtrlTarget, new UiEventArgs("Enabled", null, blEnabled));
        }
        internal static void UpdateText(Control lpHdlCtrlTarget, string lpStrText) {
            UiUtilBase.UpdateControlContent(lpHdlCtrlTarget, new UiEventArgs("Text", null, lpStrText));
        }
        /// <summary>
        /// Unlike the Control-typed helpers, this one and the next two accept any object as the
        /// target.
        /// </summary>
        internal static void UpdateImage(object sender, System.Drawing.Image image) {
            UiUtilBase.UpdateControlContent(sender, new UiEventArgs("Image", null, image));
        }
        internal static void UpdateImageIndex(object sender, int index) {
            UiUtilBase.UpdateControlContent(sender, new UiEventArgs("ImageIndex", null, index));
        }
        internal static void UpdateLeftPosition(object sender, int left) {
            UiUtilBase.UpdateControlContent(sender, new UiEventArgs("Left", null, left));
        }
        internal static void UpdateHeight(Control lpHdlCtrlTarget, int intNewHeight) {
            UiUtilBase.UpdateControlContent(lpHdlCtrlTarget, new UiEventArgs("Height", null, intNewHeight));
        }
        /// <summary>
        /// The parent window becomes OwnerForm; the DialogResult comes straight from the base
        /// helper.
        /// </summary>
        internal static DialogResult ShowMessageBox(IWin32Window parent, string lpStrTitle, string lpStrPrompt, MessageBoxButtons intButtons, MessageBoxIcon intIcon) {
            return UiUtilBase.ShowMessageBox(new UiMsgBoxEventArgs() { OwnerForm = parent, Caption = lpStrTitle, Text = lpStrPrompt, Buttons = intButtons, Icon = intIcon });
        }
    }
}
