using System;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;

namespace ElvaRia.CvControls
{
	public delegate object PerformControlActionDelegate(Control control, UiEventArgs e);

	/// <summary>
	/// Thread-safe WinForms helpers: each change runs on the thread that owns the control. Members are
	/// named by string and found by reflection when the change runs.
	/// </summary>
	public class UiUtilBase
	{
		/// <summary>
		/// Makes the change that e describes on target (a Control, a ToolStripItem, or any object).
		/// Off the UI thread it waits (Invoke) or only queues the change (BeginInvoke), as e asks.
		/// Failures are written to the console, not thrown.
		/// </summary>
		public static void UpdateControlContent(object target, UiEventArgs e)
		{
			try
			{
				if (!ValidParameter(target, typeof(object)) || !ValidParameter(e, typeof(UiEventArgs)))
					return;
				Control owner = target as Control ?? (target as ToolStripItem)?.Owner;
				if (owner != null && owner.InvokeRequired)
				{
					Action update = () => UpdateControlContent(target, e);
					if (e.Wait)
						owner.Invoke(update);
					else
						owner.BeginInvoke(update);
					return;
				}
				Perform(target, e);
			}
			catch (ThreadAbortException)
			{
				throw;
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.ToString());
			}
		}

		/// <summary>
		/// Makes the change that e describes on the control's thread, waits for it, and returns the
		/// called method's result (null for a property set). Failures are thrown to the caller.
		/// </summary>
		public static object PerformControlAction(Control control, UiEventArgs e)
		{
			if (control.InvokeRequired)
				return control.Invoke(new PerformControlActionDelegate(PerformControlAction), control, e);
			return Perform(control, e);
		}

		public static object GetControlProperty(Control target, string propertyName)
		{
			if (target.InvokeRequired)
				return target.Invoke(new Func<Control, string, object>(GetControlProperty), target, propertyName);
			return FindProperty(target.GetType(), propertyName).GetValue(target, null);
		}

		public static T GetControlProperty<T>(Control target, string propertyName)
		{
			object value = GetControlProperty(target, propertyName);
			return value == null ? default(T) : (T)value;
		}

		/// <summary>
		/// Shows the message box on the thread of the owner (when the owner is a control) and returns
		/// the button the user chose.
		/// </summary>
		public static DialogResult ShowMessageBox(UiMsgBoxEventArgs e)
		{
			if (e.OwnerForm is Control owner && owner.InvokeRequired)
				return (DialogResult)owner.Invoke(new Func<UiMsgBoxEventArgs, DialogResult>(ShowMessageBox), e);
			return MessageBox.Show(e.OwnerForm, e.Text, e.Caption, e.Buttons, e.Icon, e.DefaultButton);
		}

		protected static bool ValidParameter(object value, Type type)
		{
			return value != null && type.IsInstanceOfType(value);
		}

		private static object Perform(object target, UiEventArgs e)
		{
			string propertyName = e.PropertyName ?? e.Member;
			string methodName = e.MethodName ?? e.Action;
			try
			{
				if (string.IsNullOrEmpty(propertyName))
					return string.IsNullOrEmpty(methodName) ? null : CallMethod(target, methodName, e.Value);
				PropertyInfo property = FindProperty(target.GetType(), propertyName);
				if (string.IsNullOrEmpty(e.MethodName))
				{
					property.SetValue(target, e.Value, null);
					return null;
				}
				return CallMethod(property.GetValue(target, null), e.MethodName, e.Value);
			}
			catch (TargetInvocationException ex) when (ex.InnerException != null)
			{
				ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
				throw;
			}
		}

		/// <summary>Calls the public method with that name; Value is its one argument, or it takes none when Value is null.</summary>
		private static object CallMethod(object target, string methodName, object value)
		{
			Type[] argTypes = value == null ? Type.EmptyTypes : new[] { value.GetType() };
			MethodInfo method = target.GetType().GetMethod(methodName, BindingFlags.Public | BindingFlags.Instance, null, argTypes, null);
			if (method == null)
				throw new MissingMethodException(target.GetType().FullName, methodName);
			return method.Invoke(target, value == null ? null : new[] { value });
		}

		/// <summary>The most derived public property with that name (a hiding property wins).</summary>
		private static PropertyInfo FindProperty(Type type, string name)
		{
			for (Type t = type; t != null; t = t.BaseType)
			{
				PropertyInfo property = t.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
				if (property != null)
					return property;
			}
			throw new MissingMemberException(type.FullName, name);
		}
	}
}
