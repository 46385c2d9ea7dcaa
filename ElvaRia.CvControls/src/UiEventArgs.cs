using System;

namespace ElvaRia.CvControls
{
	/// <summary>
	/// Describes one change that UiUtilBase makes on a control: a property (PropertyName or Member) set
	/// to Value, a method (MethodName) called on that property's object with Value, or a method
	/// (MethodName or Action) called on the control itself.
	/// </summary>
	public class UiEventArgs : EventArgs
	{
		public UiEventArgs()
		{
			Wait = true;
		}

		public UiEventArgs(string propertyName, string methodName, object value)
			: this(propertyName, methodName, value, true)
		{
		}

		/// <param name="wait">True: a caller off the UI thread waits until the change is made (Invoke);
		/// false: the change is queued and the caller goes on (BeginInvoke).</param>
		public UiEventArgs(string propertyName, string methodName, object value, bool wait)
		{
			PropertyName = propertyName;
			MethodName = methodName;
			Value = value;
			Wait = wait;
		}

		public string PropertyName { get; set; }

		/// <summary>Name of the member to set when PropertyName is not given.</summary>
		public string Member { get; set; }

		public string MethodName { get; set; }

		/// <summary>Name of a method called on the control itself when MethodName is not given.</summary>
		public string Action { get; set; }

		public object Value { get; set; }

		internal bool Wait { get; }
	}
}
