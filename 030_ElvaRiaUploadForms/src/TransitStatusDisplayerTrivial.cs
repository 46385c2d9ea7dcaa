/*
 * ITransitStatusDisplayer that only keeps the progress, message and status it is given in
 * auto-properties; nothing is drawn or passed on anywhere.
 */
using System;
using System.Windows.Forms;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Models;

namespace ElvaRia.Upload.Forms
{
	class TransitStatusDisplayerTrivial : ITransitStatusDisplayer
	{
		#region IProgressDisplayer Members

		public double Progress { get; set; }
		#endregion
		#region IDisplayer Members

		public string Message { get; set; }
		#endregion
		#region ITransitStatusDisplayer Members

		public TransitStatus Status { get; set; }

		#endregion
	}
}
