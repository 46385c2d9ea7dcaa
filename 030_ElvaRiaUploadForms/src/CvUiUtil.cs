/*
 * Wraps WinForms control updates and creation. Most public methods pack a property name, an
 * optional action name and a value into UiEventArgs and pass it to the base class's
 * UpdateControlContent or PerformControlAction. CreateControl packs a Type, optionally with
 * constructor arguments. The private overload then switches to the control's thread if needed and
 * builds the instance by reflection. GetShortenedTitleText cuts a string that would wrap within a
 * fraction of a control's width.
 */
using ElvaRia.CvControls;
using ElvaRiaPackageUtil.Log;
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace ElvaRia.Upload.Forms
{
	internal class CvUiUtil : UiUtilBase
	{
		/// <summary>
		/// Height of the measuring box; it is large so that width, not height, limits how much text
		/// fits.
		/// </summary>
		private const int MAX_TEXT_HEIGHT = 1024;
		/// <summary>
		/// A 500-pixel-wide control gives a measuring width of 309 pixels after the cast to int.
		/// </summary>
		private const double MAX_TEXT_WIDTH_RATIO = 0.618;

		/// <summary>
		/// Each setter below names the property in the first UiEventArgs argument and passes the
		/// new value last, leaving the middle argument null.
		/// </summary>
		public static void UpdateControlText(Control lpHdlCtrl, string lpStrText)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Text", null, lpStrText));
		}

		public static void UpdateControlEnableStatus(Control lpHdlCtrl, bool blEnabled)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Enabled", null, blEnabled));
		}

		public static void UpdateControlAnchor(Control lpHdlCtrl, AnchorStyles intAnchorStyles)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Anchor", null, intAnchorStyles));
		}

		public static void UpdateControlLocation(Control lpHdlCtrl, Point stcNewLocation)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Location", null, stcNewLocation));
		}

		public static void UpdateControlSize(Control lpHdlCtrl, Size stcNewSize)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Size", null, stcNewSize));
		}

		public static void UpdateControlValue(Control lpHdlCtrl, int intValue)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Value", null, intValue));
		}

		public static void UpdateControlImage(Control lpHdlCtrl, Image lpHdlImage)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Image", null, lpHdlImage));
		}

		public static void UpdateProgressBarStyle(ProgressBar lpHdlPrgBar, ProgressBarStyle intStyle)
		{
			UpdateControlContent(lpHdlPrgBar, new UiEventArgs("Style", null, intStyle));
		}

		public static void UpdateControlVisibleStatus(Control lpHdlCtrl, bool blVisible)
		{
			UpdateControlContent(lpHdlCtrl, new UiEventArgs("Visible", null, blVisible));
		}

		/// <summary>
		/// The child is added only when the parent's Controls does not already contain it, so
		/// repeated calls add it once. Exceptions, including a Contains result that cannot be cast
		/// to bool, are written to the console.
		/// </summary>
		public static void AddControl(Control lpHdlParentCtrl, Control lpHdlChildCtrl)
		{
			try
			{
				if (!((bool)PerformControlAction(lpHdlParentCtrl, new UiEventArgs("Controls", "Contains", lpHdlChildCtrl))))
					UpdateControlContent(lpHdlParentCtrl, new UiEventArgs("Controls", "Add", lpHdlChildCtrl));
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.ToString());
			}
		}

		/// <summary>
		/// The child is removed only when the Contains check reports it present, and both steps go
		/// through PerformControlAction.
		/// </summary>
		public static void RemoveControl(Control lpHdlParentCtrl, Control lpHdlChildCtrl)
		{
			try
			{
				if ((bool)PerformControlAction(lpHdlParentCtrl, new UiEventArgs("Controls", "Contains", lpHdlChildCtrl)))
					PerformControlAction(lpHdlParentCtrl, new UiEventArgs("Controls", "Remove", lpHdlChildCtrl));
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.ToString());
			}
		}

		public static void DisposeControl(Control lpHdlTargetCtrl)
		{
			PerformControlAction(lpHdlTargetCtrl, new UiEventArgs(null, "Dispose", null));
		}

		/// <summary>
		/// Only the Type is passed as the value, and the private overload treats that as a call to
		/// the parameterless constructor.
		/// </summary>
		public static Control CreateControl(Control parentControl, Type controlType)
		{
			object createdControl = CreateControl(parentControl, new UiEventArgs(null, null, controlType));
			return createdControl != null ? (Control)createdControl : null;
		}

		/// <summary>
		/// The Type and arguments travel as a two-item array that the private overload unpacks. An
		/// empty args array falls into the "too many arguments" branch, so the result is null.
		/// </summary>
		public static Control CreateControl(Control parentControl, Type controlType, params object[] args)
		{
			object createdControl = CreateControl(parentControl, new UiEventArgs(null, null, new object[] { controlType, args }));
			return createdControl != null ? (Control)createdControl : null;
		}
		
        /// <summary>
        /// The settings are copied into UiMsgBoxEventArgs and handed to the base class's
        /// ShowMessageBox, whose result is returned.
        /// </summary>
        public static DialogResult ShowMessageBox(MessageBoxButtons buttons, 
            MessageBoxDefaultButton defaultButton, string caption,
            MessageBoxIcon icon, IWin32Window ownerForm, string text)
        {
            return ShowMessageBox(new UiMsgBoxEventArgs
            {
                Buttons = buttons,
                DefaultButton = defaultButton,
                Caption = caption,
                Icon = icon,
                OwnerForm = ownerForm,
                Text = text
            });
		}

		/// <summary>
		/// Only the action name is set; the property name and value stay unset.
		/// </summary>
		public static object PerformAction(Control lpHdlParentCtrl, string lpStrActionName)
		{
			return PerformControlAction(lpHdlParentCtrl, new UiEventArgs { Action = lpStrActionName });
		}

		/// <summary>
		/// Returns null for an invalid control or argument object. Off the control's thread, it
		/// re-runs itself through Invoke and returns that result. Otherwise it picks a constructor
		/// call by argument count, from 0 to 9. Any failure, including more than nine arguments, is
		/// logged and returns null, while ThreadAbortException is rethrown.
		/// </summary>
		private static object CreateControl(Control ctrl, UiEventArgs e)
		{
			try
			{
				if (!ValidParameter(ctrl, typeof (Control)))
					return null;
				if (!ValidParameter(e, typeof(UiEventArgs)))
					return null;
				if (ctrl.InvokeRequired)
					return
						ctrl.Invoke(new PerformControlActionDelegate(CreateControl), new object[] {ctrl, e});
				// Get the parameter
				Type hdlType = null;
				object[] arrParams = null;
				// An array value is the type-and-arguments pair built by the params overload; any
				// other value must be a Type.
				if (e.Value is Array)
				{
					var arrStateInfo = (object[]) e.Value;
					hdlType = (Type) arrStateInfo[0];
					arrParams = (object[]) arrStateInfo[1];
				}
				else 
				{
					hdlType = (Type) e.Value;
				}
				// Create the control
				object ctrlObj;
				if (arrParams == null) // no more parameter
				{
					// Call default constructor
					ctrlObj = Activator.CreateInstance(hdlType);
				}
				else if (arrParams.Length == 1)
				{
					// Call the constructor with only one extra parameter
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0] });
				}
				else if (arrParams.Length == 2)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1] });
				}
				else if (arrParams.Length == 3)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2] });
				}
				else if (arrParams.Length == 4)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3] });
				}
				else if (arrParams.Length == 5)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3], arrParams[4] });
				}
				else if (arrParams.Length == 6)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3], arrParams[4], arrParams[5] });
				}
				else if (arrParams.Length == 7)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3], arrParams[4], arrParams[5], arrParams[6] });
				}
				else if (arrParams.Length == 8)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3], arrParams[4], arrParams[5], arrParams[6], arrParams[7] });
				}
				else if (arrParams.Length == 9)
				{
					ctrlObj = Activator.CreateInstance(hdlType, new[] { arrParams[0], arrParams[1], arrParams[2], arrParams[3], arrParams[4], arrParams[5], arrParams[6], arrParams[7], arrParams[8] });
				}
				else
				{
					// Caught below, so the caller receives null.
					throw new Exception("too many arguments.");
				}

				// Return object as result
				return ctrlObj;
			}
			catch (ThreadAbortException)
			{
				throw;
			}
			catch (Exception exc)
			{
				CvLog.RecordMessage(exc, null, "{AC88748B-BD70-493f-9686-C9536ACA5057}");
				return null;
			}
		}
		
		/// <summary>
		/// Measures the text in a box 0.618 of the control's width and 1024 pixels high. Text that
		/// fills at most one line comes back unchanged. Otherwise the fitted character count is
		/// divided by the line count, and the text is cut to that length plus "...". For example,
		/// 120 characters over 3 lines keeps 40. On any exception the original text is returned.
		/// </summary>
		public static string GetShortenedTitleText(Control lpCtrlTarget, string lpStrContent)
		{
			string objResult = null;
			try
			{
				// Get the control handle
				var maxWidth = (int)(lpCtrlTarget.Width * MAX_TEXT_WIDTH_RATIO);
				int charactersFitted = 0;
				int linesFilled = 0;
				var targStringFormat = new StringFormat();
				// Reading Handle creates the control's window handle if it does not exist yet, and
				// the Graphics measures with that window's device context.
				using (var graph = Graphics.FromHwnd(lpCtrlTarget.Handle))
				{
					graph.MeasureString(lpStrContent, lpCtrlTarget.Font, new Size(maxWidth, MAX_TEXT_HEIGHT),
						targStringFormat, out charactersFitted, out linesFilled);
					if (linesFilled <= 1)
						objResult = lpStrContent;
					else
					{
						var newLength = charactersFitted / linesFilled;
						objResult = $"{lpStrContent.Substring(0, newLength)}...";
					}
				}
				return objResult;
			}
			catch (Exception exc)
			{
				CvLog.RecordMessage(exc, null, "{7A1CA6BA-E129-4bad-8346-55AF5802A949}");
				return lpStrContent;
			}
		}
	}
}
